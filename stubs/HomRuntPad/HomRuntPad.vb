' Stand-in for the HomRuntPad signature pad component (a device). A pad is a folder
' $BIOMETRIZE_DEVICES/runtpad/<name>/: the image file firma.* in it is the signature the user signs,
' and respuesta.txt ("SI" or "NO") the user's answer to a consent text. A signature or an answer
' that has not come within 10 seconds gives "" or a refusal.
Imports System.IO
Imports System.Threading

Namespace HomRuntInt
    ''' <summary>What the consent screen calls back with: whether the user accepted.</summary>
    Public Delegate Sub FinObtenerRespuestaDelegate(UsuarioAcepto As Boolean)
End Namespace

Namespace HomRuntPad
    Public Class clsPrincipal
        Private Const Espera As Integer = 10000
        Private m_cancelado As Boolean

        Public Event FinObtenerImgFirma(ImagenB64 As String)

        Private Shared Function Pads() As String()
            Dim root As String = Path.Combine(If(Environment.GetEnvironmentVariable("BIOMETRIZE_DEVICES"), ""), "runtpad")
            Return If(Directory.Exists(root), Directory.GetDirectories(root).OrderBy(Function(d) d, StringComparer.Ordinal).ToArray(), New String() {})
        End Function

        ''' <summary>The first file of the pad whose name starts so, once it is there; Nothing after the wait or a cancel.</summary>
        Private Function Esperar(ByVal prefijo As String) As String
            Dim fin As DateTime = DateTime.Now.AddMilliseconds(Espera)
            While Not m_cancelado AndAlso DateTime.Now < fin
                Dim pad As String = Pads().FirstOrDefault()
                Dim archivo As String = If(pad Is Nothing, Nothing, Directory.GetFiles(pad, prefijo & "*").FirstOrDefault())
                If archivo IsNot Nothing Then Return archivo
                Thread.Sleep(100)
            End While
            Return Nothing
        End Function

        Public ReadOnly Property EstaConectado As String
            Get
                Dim nombres As String() = Pads().Select(Function(p) Path.GetFileName(p)).ToArray()
                Return If(nombres.Length = 0, "No hay pads conectados", "Pads conectados: " & nombres.Length & " (" & String.Join(", ", nombres) & ")")
            End Get
        End Property

        Public Function ObtenerImgFirma(ByVal imagen As PictureBox) As Boolean
            If Pads().Length = 0 Then Return False
            m_cancelado = False
            Dim hilo As New Thread(Sub()
                                       Dim archivo As String = Esperar("firma")
                                       If m_cancelado Then Return
                                       RaiseEvent FinObtenerImgFirma(If(archivo Is Nothing, "", Convert.ToBase64String(File.ReadAllBytes(archivo))))
                                   End Sub) With {.IsBackground = True}
            hilo.Start()
            Return True
        End Function

        Public Function ObtenerRespuesta(ByVal imagen As PictureBox, ByVal respuesta As HomRuntInt.FinObtenerRespuestaDelegate, ByVal texto As String) As Boolean
            If Pads().Length = 0 OrElse String.IsNullOrEmpty(texto) Then Return False
            m_cancelado = False
            Dim hilo As New Thread(Sub()
                                       Dim archivo As String = Esperar("respuesta")
                                       respuesta(archivo IsNot Nothing AndAlso File.ReadAllText(archivo).Trim().ToUpperInvariant() = "SI")
                                   End Sub) With {.IsBackground = True}
            hilo.Start()
            Return True
        End Function

        Public Sub CancelarOperacion()
            m_cancelado = True
        End Sub
    End Class
End Namespace
