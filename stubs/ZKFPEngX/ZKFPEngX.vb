' Stand-in for the ZK fingerprint engine's ActiveX control (AxZKFPEngXControl.AxZKFPEngX) and its
' COM class (ZKFPEngXControl.ZKFPEngX), a device SDK. Mono cannot show an AxHost, so the control
' derives from Control and keeps the OcxState member. It reads finger images from files: a template
' is computed from the image (one bit per cell of a 16 x 16 grid, set where the cell is darker than
' the image; a tag, then the bits), and carried as base64 text. Engine version 9 templates are
' padded to the length set with SetTemplateLen.
Imports System.IO
Imports System.Text

Namespace AxZKFPEngXControl

    Public Class AxZKFPEngX
        Inherits Control
        Implements ComponentModel.ISupportInitialize

        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        End Sub

        Public Property OcxState As AxHost.State
        Public Property SensorIndex As Integer
        Public Property FPEngineVersion As String = "10"

        Public Function CreateFPCacheDB() As Integer
            Return 1
        End Function

        Public Function InitEngine() As Integer
            Return 0
        End Function

        ''' <summary>True when the file holds a finger image (an image with ridges to read).</summary>
        Public Function AddImageFile(ByVal fileName As String, ByVal dpi As Integer) As Boolean
            Dim gray As Byte() = ZKFPEngXControl.ZKFPEngX.ReadGray(fileName, Nothing, Nothing)
            Return gray IsNot Nothing AndAlso ZKFPEngXControl.ZKFPEngX.Contrast(gray) >= 10
        End Function

        Public Function GenRegTemplateAsStringFromFile(ByVal fileName As String, ByVal dpi As Integer, ByRef template As String) As Boolean
            Dim width, height As Integer
            Dim gray As Byte() = ZKFPEngXControl.ZKFPEngX.ReadGray(fileName, width, height)
            If gray Is Nothing Then Return False
            template = Convert.ToBase64String(ZKFPEngXControl.ZKFPEngX.Code(gray, width, height))
            Return True
        End Function

        Public Sub DecodeTemplate(ByVal template As String, ByRef bytes As Byte())
            bytes = Convert.FromBase64String(template)
        End Sub

        Public Sub SetTemplateLen(ByRef bytes As Byte(), ByVal length As Integer)
            Array.Resize(bytes, length)
        End Sub

        Public Sub EncodeTemplate(ByVal bytes As Byte(), ByRef template As String)
            template = Convert.ToBase64String(bytes)
        End Sub
    End Class

End Namespace

Namespace ZKFPEngXControl

    Public Class ZKFPEngX
        Private Shared ReadOnly Tag As Byte() = Encoding.ASCII.GetBytes("ZKT1")

        Friend Shared Function ReadGray(ByVal fileName As String, ByRef width As Integer, ByRef height As Integer) As Byte()
            If Not File.Exists(fileName) Then Return Nothing
            Try
                Using bmp As New Bitmap(New MemoryStream(File.ReadAllBytes(fileName)))
                    width = bmp.Width
                    height = bmp.Height
                    Dim gray(bmp.Width * bmp.Height - 1) As Byte
                    For y As Integer = 0 To bmp.Height - 1
                        For x As Integer = 0 To bmp.Width - 1
                            Dim c As Color = bmp.GetPixel(x, y)
                            gray(y * bmp.Width + x) = CByte((c.R * 299 + c.G * 587 + c.B * 114) \ 1000)
                        Next
                    Next
                    Return gray
                End Using
            Catch ex As ArgumentException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The template of a finger image file, or Nothing when it holds no finger: what the control's
        ''' AddImageFile and GenRegTemplateAsStringFromFile give, without a control (and a display).
        ''' </summary>
        Public Shared Function TemplateOf(ByVal fileName As String) As String
            Dim width, height As Integer
            Dim gray As Byte() = ReadGray(fileName, width, height)
            If gray Is Nothing OrElse Contrast(gray) < 10 Then Return Nothing
            Return Convert.ToBase64String(Code(gray, width, height))
        End Function

        Friend Shared Function Contrast(ByVal gray As Byte()) As Double
            Dim mean As Double = gray.Average(Function(b) CDbl(b))
            Return Math.Sqrt(gray.Average(Function(b) (b - mean) * (b - mean)))
        End Function

        Friend Shared Function Code(ByVal gray As Byte(), ByVal width As Integer, ByVal height As Integer) As Byte()
            Dim mean As Double = gray.Average(Function(b) CDbl(b))
            Dim result(Tag.Length + 31) As Byte
            Tag.CopyTo(result, 0)
            Dim w As Integer = Math.Max(1, width \ 16), h As Integer = Math.Max(1, height \ 16)
            For cell As Integer = 0 To 255
                Dim cx As Integer = cell Mod 16, cy As Integer = cell \ 16
                Dim sum As Double = 0, n As Integer = 0
                For y As Integer = cy * h To Math.Min(height, (cy + 1) * h) - 1
                    For x As Integer = cx * w To Math.Min(width, (cx + 1) * w) - 1
                        sum += gray(y * width + x)
                        n += 1
                    Next
                Next
                If n > 0 AndAlso sum / n < mean Then result(Tag.Length + cell \ 8) = result(Tag.Length + cell \ 8) Or CByte(1 << (cell Mod 8))
            Next
            Return result
        End Function

        ''' <summary>
        ''' The share of differing bits of two templates (0 the same finger image, 1 when either is
        ''' not a template), for the servers that match them.
        ''' </summary>
        Public Shared Function Distance(ByVal template1 As String, ByVal template2 As String) As Double
            Dim a, b As Byte()
            Try
                a = Convert.FromBase64String(template1)
                b = Convert.FromBase64String(template2)
            Catch ex As FormatException
                Return 1
            End Try
            If a.Length < Tag.Length + 32 OrElse b.Length < Tag.Length + 32 Then Return 1
            Dim differing As Integer = 0
            For i As Integer = Tag.Length To Tag.Length + 31
                Dim x As Integer = a(i) Xor b(i)
                While x <> 0
                    differing += x And 1
                    x >>= 1
                End While
            Next
            Return differing / 256.0
        End Function
    End Class

End Namespace
