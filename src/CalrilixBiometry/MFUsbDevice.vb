' Implements a BiometryDevice that turns a fingerprint image into a template string with the
' ZKFPEngX ActiveX engine. The constructor places the engine control on an in-memory Form, selects
' sensor 0 and opens a fingerprint cache, so it runs before Enroll uses the control. Enroll writes
' the image to a randomly named BMP file and re-saves it at 8-bit colour depth after conversion.
' It then feeds the file to the engine and, if the engine accepts it, returns the engine's
' registration template in a TemplateContainer. The temporary file is deleted before Enroll
' returns.
Imports Calrilix.Logger
Imports Calrilix.Utils
Imports Calrilix.MFCore
Imports Calrilix.Fingers.Finger


Public Class MFUsbDevice
    Inherits BiometryDevice


    Private WithEvents m_biokeyAx As AxZKFPEngXControl.AxZKFPEngX
    Private m_biokey As ZKFPEngXControl.ZKFPEngX
    ''' <summary>
    ''' Cache handle returned by CreateFPCacheDB in the constructor.
    ''' </summary>
    Private m_handle As Integer
    ''' <summary>
    ''' Set to 0 by the constructor and again at the start of each Enroll that gets an image.
    ''' </summary>
    Private m_Counter As Integer
    Private m_FakeFrame As Form


    Public Sub New()
        Dim theLogger As Logger.Logger

        theLogger = Logger.Logger.GetInstance("MFEnterprise")
        theLogger.WriteLog("Calrilix.Biometry", "Inicia USB Device", LogLevel.DEBUG)

        ' The ActiveX control is added to this Form so that it has a container to be created in.
        m_FakeFrame = New Form

        m_biokeyAx = New AxZKFPEngXControl.AxZKFPEngX
        ' BeginInit and EndInit bracket the property setup so the control is initialized once,
        ' with all settings, including OcxState, in place.
        CType(m_biokeyAx, System.ComponentModel.ISupportInitialize).BeginInit()
        m_FakeFrame.SuspendLayout()
        'm_biokeyAx
        m_biokeyAx.Enabled = True
        m_biokeyAx.Location = New System.Drawing.Point(0, 0)
        m_biokeyAx.Name = "m_biokeyAx"
        m_biokeyAx.OcxState = CType(m_biokeyAx.OcxState, System.Windows.Forms.AxHost.State)
        m_biokeyAx.Size = New System.Drawing.Size(24, 24)
        m_biokeyAx.TabIndex = 1
        m_FakeFrame.Controls.Add(Me.m_biokeyAx)
        CType(m_biokeyAx, System.ComponentModel.ISupportInitialize).EndInit()
        m_FakeFrame.ResumeLayout(False)

        m_biokey = New ZKFPEngXControl.ZKFPEngX

        ' Selects the first sensor, then opens the engine's fingerprint cache and keeps its
        ' handle.
        m_biokeyAx.SensorIndex = 0
        m_handle = m_biokeyAx.CreateFPCacheDB()
        m_Counter = 0


    End Sub

    Public Overrides Sub Delete(ByVal userId As Integer)

    End Sub

    Public Overrides Function Enroll(ByRef theImage As Image, ByVal position As Integer, ByRef type As FingerTypes, Optional ByVal deviceId As Integer = 0, Optional ByVal userId As Integer = 0) As TemplateContainer
        Dim theLogger As Logger.Logger
        Dim thePreferences As Preferences

        theLogger = Logger.Logger.GetInstance("MFEnterprise")
        theLogger.WriteLog("Calrilix.Biometry", "Inicia USB Enroll", LogLevel.DEBUG)

        Dim theContainer As New TemplateContainer

        Dim result As Integer
        Dim imageName As String
        Dim templateString As String

        ' A Nothing image skips all engine work, and the container is returned with FAILED.
        If Not theImage Is Nothing Then
            m_Counter = 0
            thePreferences = Calrilix.MFCore.Preferences.GetInstance()
            ' The engine version comes from the EnableBioSDK preference; later, the value "9"
            ' decides whether the template is re-encoded.
            m_biokeyAx.FPEngineVersion = thePreferences.GetPreferenceValue("EnableBioSDK")

            ' A random 10-character base name gives each call its own temporary file, which is
            ' deleted at the end.
            imageName = Utils.GetRandomString(10) & ".bmp"
            result = m_biokeyAx.InitEngine
            templateString = ""
            theImage.Save(imageName)
            ' If the image file was not written, no engine step runs and ErrorCode keeps its
            ' default 0, SUCCEED, with an empty StringForm.
            If FileExists(imageName) Then
                Dim gotFinger As Boolean = False
                Dim theImgForBio As Image = Nothing
                Dim params As System.Drawing.Imaging.EncoderParameters = New System.Drawing.Imaging.EncoderParameters(1)
                Dim BMPImgRecodifier As System.Drawing.Imaging.ImageCodecInfo = Nothing

                ' Picks the first installed encoder whose MIME type is image/bmp; if there is
                ' none, BMPImgRecodifier stays Nothing.
                Dim codec As System.Drawing.Imaging.ImageCodecInfo() = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
                For index As Integer = 0 To codec.Length - 1
                    If codec(index).MimeType = "image/bmp" Then
                        BMPImgRecodifier = codec(index)
                        Exit For
                    End If
                Next
                ' Asks for 8 bits per pixel when the converted image is saved below.
                params.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.ColorDepth, 8L)
                ' The image is read back from the file, converted, and written again under the
                ' same name as an 8-bit BMP, so the engine reads the converted form.
                theImgForBio = Image.FromFile(imageName)
                theImgForBio = gui.utils.ImageUtils.GetImageConvert(theImgForBio)
                If FileExists("temp.bmp") Then
                    DeleteFile("temp.bmp")
                End If
                theImgForBio.Save(imageName, BMPImgRecodifier, params)
                theImgForBio.Dispose()

                ' AddImageFile reports whether the engine accepted the file; on False,
                ' templateString stays empty, and Enroll ends with FAILED when position and type
                ' are valid.
                gotFinger = m_biokeyAx.AddImageFile(imageName, 250)

                If gotFinger Then
                    ' The template text comes back through the ByRef templateString argument.
                    m_biokeyAx.GenRegTemplateAsStringFromFile(imageName, 500, templateString)
                    ' For engine version 9, the template is decoded to bytes, its length is set
                    ' with SetTemplateLen, and it is encoded back into the same string.
                    If m_biokeyAx.FPEngineVersion = "9" Then
                        Dim theByteTemplate As Byte()
                        theByteTemplate = New Byte() {}
                        m_biokeyAx.DecodeTemplate(templateString, theByteTemplate)
                        m_biokeyAx.SetTemplateLen(theByteTemplate, 602)
                        m_biokeyAx.EncodeTemplate(theByteTemplate, templateString)
                    End If
                End If

                ' Only a non-negative position and type lead to an ErrorCode being set here;
                ' otherwise the container keeps its default, 0 or SUCCEED, and HasStringForm is
                ' False.
                If position > -1 And type > -1 Then
                    If Not templateString Is Nothing Then
                        If templateString.Length > 0 Then
                            theContainer.ErrorCode = Calrilix.Biometry.ErrorCode.SUCCEED
                            theContainer.StringForm = templateString
                        Else
                            theLogger = Logger.Logger.GetInstance("MFEnterprise")
                            theLogger.WriteLog("Calrilix.Biometry", "Fail in template size", LogLevel.DEBUG)

                            theContainer.ErrorCode = ErrorCode.FAILED
                        End If
                    Else
                        theLogger = Logger.Logger.GetInstance("MFEnterprise")
                        theLogger.WriteLog("Calrilix.Biometry", "Template is Nothing", LogLevel.DEBUG)

                        theContainer.ErrorCode = ErrorCode.FAILED
                    End If
                End If
            End If


            ' Deletes the temporary BMP on every path that reached the save.
            If FileExists(imageName) Then
                DeleteFile(imageName)
            End If
        Else
            theLogger = Logger.Logger.GetInstance("MFEnterprise")
            theLogger.WriteLog("Calrilix.Biometry", "Image is Nothing", LogLevel.DEBUG)

            theContainer.ErrorCode = ErrorCode.FAILED
        End If
        theLogger = Logger.Logger.GetInstance("MFEnterprise")
        ' The enum is concatenated as its number, for example 1 for FAILED.
        theLogger.WriteLog("Calrilix.Biometry", "Finaliza USB Enroll : " & theContainer.ErrorCode, LogLevel.DEBUG)


        Return theContainer
    End Function

    Public Overrides Function Identify(ByRef theImage As Image) As Integer
    End Function

    Public Overrides Sub Update(ByVal userId As Integer, ByVal deviceId As Integer, ByVal groupId As Integer)
    End Sub


End Class
