' Defines a common device contract for enrolling, identifying, updating and deleting users, plus
' three implementations of it. A form-driven device looks up a user id in the formusers table from
' what is typed into its text boxes. A card device probes ports for an RFID_SL500 reader, returns
' a card serial on enroll and writes user, device and group values plus an XOR check value into
' purse blocks on update. A terminal device queues ReaderRequest jobs for every enabled reader
' and, on enroll, polls the request state once per second, using TimeOut and the optional callback
' to decide how long to wait. All subclasses share the base's data proxy and timeout settings.
Imports Calrilix.MFCore
Imports Calrilix.Reader.User
Imports Calrilix.Fingers
Imports Calrilix.Utils.Enums
Imports Calrilix.Utils
Imports System
Imports RFID_SL500B
Imports Calrilix.ExceptionManager
Imports Calrilix.DataAccess.DbStructure
Imports Calrilix.ReaderRequest
Imports Calrilix.Logger
Imports Calrilix.gui.utils.GuiHelper
Imports System.Windows.Forms
Imports System.Drawing



Public MustInherit Class BiometryDevice

    ''' <summary>
    ''' Asked by MFTerminalDevice.Enroll once its wait reaches TimeOut; returning True restarts the
    ''' countdown, returning False stops waiting.
    ''' </summary>
    Public Delegate Function CallbackDefinition() As Boolean

    Protected m_dataProxy As DataProxy
    Protected m_TheCallback As CallbackDefinition = Nothing
    ''' <summary>
    ''' Counts polling passes, not milliseconds; MFTerminalDevice sleeps 1000 ms per pass, so the
    ''' default of 30 is roughly thirty seconds before the callback is consulted.
    ''' </summary>
    Protected m_TimeOut As Integer = 30
    ''' <summary>
    ''' When False, the terminal enroll stops at the timeout without calling the callback, even if
    ''' one has been set.
    ''' </summary>
    Protected m_useCallback As Boolean = True

    Public Sub New()
        m_dataProxy = DataProxy.GetInstance
    End Sub

    Public WriteOnly Property TimeOutCallback() As CallbackDefinition
        Set(value As CallbackDefinition)
            m_TheCallback = value
        End Set
    End Property

    Public Property TimeOut() As Integer
        Set(value As Integer)
            Me.m_TimeOut = value
        End Set
        Get
            Return (m_TimeOut)
        End Get
    End Property

    Public Property UseCallback() As Boolean
        Set(value As Boolean)
            Me.m_useCallback = value
        End Set
        Get
            Return (m_useCallback)
        End Get
    End Property

    ''' <summary>
    ''' Implementations report success or failure through the returned container's ErrorCode and
    ''' StringForm rather than by throwing.
    ''' </summary>
    Public MustOverride Function Enroll(ByRef theImage As Image, ByVal position As Integer, ByRef type As Finger.FingerTypes, Optional ByVal deviceId As Integer = 0, Optional ByVal userId As Integer = 0) As TemplateContainer

    Public MustOverride Sub Update(ByVal userId As Integer, ByVal deviceId As Integer, ByVal groupId As Integer)

    Public MustOverride Sub Delete(ByVal userId As Integer)

    Public MustOverride Function Identify(ByRef theImage As Image) As Integer

End Class

''' <summary>
''' Takes its identity from values typed into its own window instead of reading any hardware.
''' </summary>
Public Class DummyDevice
    Inherits BiometryDevice
    ''' <summary>
    ''' Value returned by Identify: 0 at start, -11 for a blank first box, -10 when no row matches,
    ''' the USE_NID found otherwise, and 0 again if the query throws.
    ''' </summary>
    Private value As Integer
    Private m_cel As String
    Private m_name As String
    Private m_last As String
    Private form As Form
    Private text1 As TextBox
    Private text2 As TextBox
    Private text3 As TextBox
    Dim WithEvents btn As Button
    Private m_dbproxy As DataProxy

    ''' <summary>
    ''' Construction has visible side effects: it shows a form with three text boxes stacked above a
    ''' button in a one-column table, then a message box.
    ''' </summary>
    Public Sub New()
        form = New Form
        text1 = New TextBox
        text2 = New TextBox
        text3 = New TextBox
        btn = New Button

        m_dbproxy = DataProxy.GetInstance

        Dim table As New TableLayoutPanel
        table.ColumnCount = 1
        table.RowCount = 4
        table.Controls.Add(text1, 0, 0)
        table.Controls.Add(text2, 0, 1)
        table.Controls.Add(text3, 0, 2)
        table.Controls.Add(btn, 0, 3)
        form.Controls.Add(table)
        form.Show()

        value = 0
        MsgBox("Creating")
    End Sub

    Public Overrides Function Enroll(ByRef theImage As Image, ByVal position As Integer, ByRef type As Finger.FingerTypes, Optional ByVal deviceId As Integer = 0, Optional ByVal userId As Integer = 0) As TemplateContainer

        ' Ignores all arguments and joins the captured texts in the order first box, third box,
        ' second box; before any click the fields are Nothing, which & treats as empty, so the
        ' template string is ";;".
        Return New TemplateContainer(m_cel & ";" & m_last & ";" & m_name)
    End Function

    Public Overrides Sub Update(ByVal userId As Integer, ByVal deviceId As Integer, ByVal groupId As Integer)

    End Sub

    Public Overrides Sub Delete(ByVal userId As Integer)

    End Sub

    Public Overrides Function Identify(ByRef theImage As Image) As Integer
        Return value
    End Function


    Public Sub btn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn.Click
        Dim tables As New List(Of String)
        Dim columns As New List(Of String)
        Dim where As WhereExpression
        where = New WhereExpression

        ' The texts are captured before validation, so Enroll sees them even when the lookup below
        ' is skipped.
        m_cel = text1.Text
        m_name = text2.Text
        m_last = text3.Text

        ' Whitespace-only input such as "   " trims to empty and sets -11 without querying the
        ' database.
        If m_cel.Trim = "" Then
            value = -11
            Return
        End If

        tables.Add("formusers")
        columns.Add("USE_NID")
        columns.Add("TEXT7")
        columns.Add("TEXT18")

        where.AddConnector(ExpressionConnector.AND_1)
        ' Filters formusers on TEXT25 equal to the first box's text.
        where.AddWhere(New SingularWhere("TEXT25", SingularConnector.EQUALS, m_cel, True))
        where.AddConnector(ExpressionConnector.END_1)

        Dim sel As Table
        Try
            sel = m_dbproxy.SelectFrom(tables, columns, where, 0, 0, New List(Of String), True)
            If sel.GetRowCount > 0 Then
                ' Takes the first column of the first row, USE_NID, converting it implicitly to
                ' Integer; any further matching rows are ignored.
                value = sel.GetElement(0, 0)
            Else
                value = -10
            End If
        Catch
            ' Any exception from the query leaves value at 0, the same value it held before the
            ' first click.
            value = 0
        End Try
    End Sub

End Class

''' <summary>
''' Uses an RFID_SL500 card reader, where the card serial serves as the enrolled template.
''' </summary>
Public Class MFCardReaderDevice
    Inherits BiometryDevice

    Private m_device As RFID_SL500
    Private m_exceptionMan As ExceptionManager.ExceptionManager
    Private m_translate As Translator

    ''' <summary>
    ''' Tries ports 0 through 30 at 19200 baud and keeps the first one whose connect returns
    ''' RESPONSE_OK; if none answers, m_device is left holding the port 30 attempt and the exception
    ''' manager is told.
    ''' </summary>
    Public Sub New()
        m_translate = Translator.getInstance(Nothing)
        m_exceptionMan = ExceptionManager.ExceptionManager.GetInstance("MF2", "0", True, True)
        Dim port As Integer = 0
        Const BAUD As Integer = 19200
        Dim exChecking As String
        For port = 0 To 30
            m_device = New RFID_SL500(port, BAUD)
            exChecking = m_device.connect
            If exChecking = m_device.RESPONSE_OK Then
                Exit For
            End If
        Next
        ' The loop always runs at least once, so exChecking holds the last connect result here.
        If Not exChecking = m_device.RESPONSE_OK Then
            m_exceptionMan.ExceptionGenerated(m_translate.getText("text712"), Nothing, "MFCardReaderDevice", "")
        End If
    End Sub

    Public Overrides Function Enroll(ByRef theImage As Image, ByVal position As Integer, ByRef type As Finger.FingerTypes, Optional ByVal deviceId As Integer = 0, Optional ByVal userId As Integer = 0) As TemplateContainer
        Dim code As String
        Dim cardSerial As String = ""
        Dim retorno As New TemplateContainer
        ' selectCardInverted fills cardSerial through its ByRef argument; on success that serial
        ' becomes StringForm.
        code = m_device.selectCardInverted(cardSerial)
        If code = m_device.RESPONSE_OK Then
            retorno.StringForm = cardSerial
            retorno.ErrorCode = ErrorCode.SUCCEED
            Return retorno
        Else
            retorno.ErrorCode = ErrorCode.DEVICE_ERROR
            ' Known reader codes are replaced by translated text, with collision and
            ' authentication failure sharing one message; any other code is passed through
            ' unchanged in StringForm.
            If code = m_device.RESPONSE_NO_TAG Then
                code = m_translate.getText("text713")
            ElseIf code = m_device.RESPONSE_COLL_ERR Then
                code = m_translate.getText("text714")
            ElseIf code = m_device.RESPONSE_AUTH_FAIL Then
                code = m_translate.getText("text714")
            End If
            retorno.StringForm = code
            ' The return value is not used here; ErrorCode has already been set to DEVICE_ERROR.
            check_response(code, "EnRoll", "")
            Return retorno
        End If

    End Function

    ''' <summary>
    ''' A card must be selected first; with no card present nothing is written.
    ''' </summary>
    Public Overrides Sub Update(ByVal userId As Integer, ByVal deviceId As Integer, ByVal groupId As Integer)
        Dim tarjeta As String = ""
        Dim ex As Exception

        If Not check_response(m_device.selectCard(tarjeta), "Update", "") Then
            Exit Sub

        End If
        ' Any negative argument skips all writes; zero is allowed.
        If userId > -1 And deviceId > -1 And groupId > -1 Then
            Try
                ' Each purse write happens only after the previous one succeeded: 12 gets userId,
                ' 13 deviceId, 14 groupId and 16 their XOR, e.g. 5 Xor 3 Xor 1 = 7.
                If check_response(m_device.initPurse(12, userId), "Update", "") Then
                    If check_response(m_device.initPurse(13, deviceId), "Update", "") Then
                        If check_response(m_device.initPurse(14, groupId), "Update", "") Then
                            If check_response(m_device.initPurse(16, userId Xor deviceId Xor groupId), "Update", "") Then

                            End If
                        End If
                    End If
                End If
            Catch ex

            End Try

        End If
    End Sub

    Public Overrides Sub Delete(ByVal userId As Integer)
        ' Rewrites the card with device and group 0, so purse 16 ends up equal to userId, e.g. 5
        ' Xor 0 Xor 0 = 5.
        Me.Update(userId, 0, 0)
    End Sub

    Public Overrides Function Identify(ByRef theImage As Image) As Integer

    End Function

    Private Function check_response(ByVal ret As String, ByVal func As String, ByVal msg As String) As Boolean

        ' True only when the reader returned RESPONSE_OK; every other code counts as failure.
        If ret = m_device.RESPONSE_OK Then
            Return True
        Else
            Return False
        End If

    End Function
End Class

''' <summary>
''' Works through queued ReaderRequest jobs rather than talking to a reader directly.
''' </summary>
Public Class MFTerminalDevice
    Inherits BiometryDevice
    ''' <summary>
    ''' Number of polling passes since the last reset; reset on each Enroll call and whenever the
    ''' callback asks to keep waiting.
    ''' </summary>
    Private m_counter As Integer = 0
    Private m_CurrentRequest As New ReaderRequest.ReaderRequest
    Private m_requestId As Integer = 0
    ''' <summary>
    ''' Latest state returned by getRequestState, checked for the PROCESSING and ERROR keys.
    ''' </summary>
    Private m_requestState As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Queues one high-priority DeleteUser request for each reader whose RDR_ENABLED is 1; with no
    ''' enabled readers nothing is queued, and a negative userId does nothing.
    ''' </summary>
    Public Overrides Sub Delete(ByVal userId As Integer)
        If userId > -1 Then
            Dim tables As List(Of String)
            Dim columns As List(Of String)
            Dim where As WhereExpression
            Dim index As Integer
            Dim limit As Integer
            tables = New List(Of String)
            columns = New List(Of String)
            Dim process As Table
            where = New WhereExpression

            tables.Add("TBL_READER")
            columns.Add("RDR_NID")
            where.AddConnector(ExpressionConnector.AND_1)
            where.AddWhere(New SingularWhere("RDR_ENABLED", SingularConnector.EQUALS, "1", False))
            where.AddConnector(ExpressionConnector.END_1)
            process = m_dataProxy.SelectFrom(tables, columns, where, 0, 0, New List(Of String), True)

            limit = process.GetRowCount

            For index = 0 To limit - 1
                m_CurrentRequest.createRequest(ReaderRequest.ReaderRequest.requestType.DeleteUser, ReaderRequest.ReaderRequest.requestPriority.PRIORITY_HIGH, userId, process.GetElement(index, 0), ApplicationUser.GetInstance("", "", "", 0, 0, 1, "").GetSessionId, 0)
            Next
        End If
    End Sub

    Public Overrides Function Enroll(ByRef theImage As Image, ByVal position As Integer, ByRef type As Finger.FingerTypes, Optional ByVal deviceId As Integer = 0, Optional ByVal userId As Integer = 0) As TemplateContainer
        Dim response As String
        Dim rdr As ReaderState

        Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Entra a enroll terminal", LogLevel.FLOW)
        Dim retorno As New TemplateContainer
        m_counter = 0
        m_requestState.Clear()
        m_requestId = 0
        ' A fresh ReaderRequest and cleared counters on each call keep one enroll's polling apart
        ' from the previous one.
        m_CurrentRequest = New ReaderRequest.ReaderRequest
        ' Negative ids are treated as a new user and become 0, so the next check only rejects
        ' deviceId values of 0 or less, which return INVALID_USER.
        If userId < 0 Then
            'se esta enrolando, el usuario es nuevo.
            userId = 0
            Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Usuario es nuevo", LogLevel.FLOW)
        End If
        If userId > -1 And deviceId > 0 Then
            Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Enviando request", LogLevel.FLOW)
            m_requestId = m_CurrentRequest.createRequest(ReaderRequest.ReaderRequest.requestType.UserEnrroll, ReaderRequest.ReaderRequest.requestPriority.PRIORITY_MEDIUM, userId, deviceId, 0, 0)
            Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Obteniendo estado", LogLevel.FLOW)
            m_requestState = m_CurrentRequest.getRequestState(m_requestId)
            ' Polls until the request reaches PROCESSING or ERROR, or until the timeout ends the
            ' wait.
            While m_requestState.ContainsKey(ReaderRequest.ReaderRequest.requestState.PROCESSING) = False And m_requestState.ContainsKey(ReaderRequest.ReaderRequest.requestState.ERROR) = False
                m_counter += 1
                Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Esperando", LogLevel.FLOW)
                Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Contador: " & m_counter, LogLevel.FLOW)
                Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Tiempo fuera: " & m_TimeOut, LogLevel.FLOW)
                ' The counter grows before this check, so with TimeOut 30 the check fires on the
                ' 30th pass, after 29 one-second sleeps.
                If m_counter >= m_TimeOut Then
                    If (m_useCallback = True) And (Not m_TheCallback Is Nothing) Then
                        If m_TheCallback() = True Then
                            m_counter = 0
                            Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Usuario indica esperar", LogLevel.FLOW)
                        Else
                            Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Usuario indica no esperar", LogLevel.FLOW)
                            Exit While
                        End If
                    Else
                        Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "No hay callback saliendo de while", LogLevel.FLOW)
                        Exit While
                    End If
                End If
                Threading.Thread.Sleep(1000)
                Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Esperando", LogLevel.FLOW)
                m_requestState = m_CurrentRequest.getRequestState(m_requestId)
            End While

            ' Reaching PROCESSING counts as success, and the request's result string becomes the
            ' template.
            If m_requestState.ContainsKey(ReaderRequest.ReaderRequest.requestState.PROCESSING) Then
                response = m_CurrentRequest.getRequestResult(m_requestId)
                retorno = New TemplateContainer(response)
                retorno.ErrorCode = ErrorCode.SUCCEED
                Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Exito", LogLevel.FLOW)
            Else
                ' An ERROR state reported by the request maps to FAILED and nothing else is
                ' cleaned up.
                If m_requestState.ContainsKey(ReaderRequest.ReaderRequest.requestState.ERROR) Then
                    Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Reporta fallo", LogLevel.FLOW)
                    retorno.ErrorCode = ErrorCode.FAILED
                Else
                    ' Reached only when the wait ended by timeout: the request is reported as
                    ' finished with ERROR for this device and the reader is set back to idle.
                    Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Error", LogLevel.FLOW)
                    retorno.ErrorCode = ErrorCode.DEVICE_ERROR
                    m_CurrentRequest.requestFinished(deviceId, ReaderRequest.ReaderRequest.requestState.ERROR)
                    rdr = New ReaderState
                    rdr.SetReaderIdle(deviceId)
                End If
            End If
        Else
            retorno.ErrorCode = ErrorCode.INVALID_USER
            Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Usuario invalido", LogLevel.FLOW)
        End If
        Logger.Logger.GetInstance("MFEnterprise").WriteLog("Calrilix.Biometry", "Termina", LogLevel.FLOW)
        Return retorno
    End Function

    Public Overrides Function Identify(ByRef theImage As Image) As Integer
        ' Identification is not done through terminals; this always returns -1.
        Return -1
    End Function

    ''' <summary>
    ''' Queues one high-priority ModifyUser request per enabled reader; groupId is only validated
    ''' and is not passed on to the request.
    ''' </summary>
    Public Overrides Sub Update(ByVal userId As Integer, ByVal deviceId As Integer, ByVal groupId As Integer)
        If userId > -1 And deviceId > -1 And groupId > -1 Then
            Dim tables As List(Of String)
            Dim columns As List(Of String)
            Dim where As WhereExpression
            Dim index As Integer
            Dim limit As Integer

            tables = New List(Of String)
            columns = New List(Of String)
            Dim process As Table
            where = New WhereExpression

            tables.Add("TBL_READER")
            columns.Add("RDR_NID")
            where.AddConnector(ExpressionConnector.AND_1)
            where.AddWhere(New SingularWhere("RDR_ENABLED", SingularConnector.EQUALS, "1", False))
            where.AddConnector(ExpressionConnector.END_1)

            process = m_dataProxy.SelectFrom(tables, columns, where, 0, 0, New List(Of String), True)

            limit = process.GetRowCount
            For index = 0 To limit - 1
                m_CurrentRequest.createRequest(ReaderRequest.ReaderRequest.requestType.ModifyUser, ReaderRequest.ReaderRequest.requestPriority.PRIORITY_HIGH, userId, process.GetElement(index, 0), 0, 0)
            Next
        End If
    End Sub


End Class
