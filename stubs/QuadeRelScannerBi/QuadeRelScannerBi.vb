' Stand-in for the QuadeRelScannerBi 2D ID scanner component (a device). A scanner is a folder
' $BIOMETRIZE_DEVICES/scannerbi/<name>/; when the scanner is started, the file lectura.xml in it is
' the document it reads: an XML whose elements Cedula, Nombre1, Nombre2, Apellido1, Apellido2,
' GrupoSanguineo, Sexo and FechaNacimiento give the fields; it is read, and DatosRecibidos raised,
' as the scanner starts.
Imports System.IO
Imports System.Xml.Linq

Namespace QuadeRelScannerBi
    Public Class HomScannerBi
        Private Shared ReadOnly Campos As String() = {"Cedula", "Nombre1", "Nombre2", "Apellido1", "Apellido2", "GrupoSanguineo", "Sexo", "FechaNacimiento"}
        Private m_iniciado As Boolean

        Public Cedula, Nombre1, Nombre2, Apellido1, Apellido2, GrupoSanguineo, Sexo, FechaNacimiento As String
        Public Property UltimoMensajeError As String = ""

        Public Event DatosRecibidos(Xml As String, Datos As String)
        Public Event OcurrioError(Mensaje As String)

        Private Shared Function Escaner() As String
            Dim root As String = Path.Combine(If(Environment.GetEnvironmentVariable("BIOMETRIZE_DEVICES"), ""), "scannerbi")
            Return If(Directory.Exists(root), Directory.GetDirectories(root).OrderBy(Function(d) d, StringComparer.Ordinal).FirstOrDefault(), Nothing)
        End Function

        Public Function IniciarScanner() As Boolean
            Dim carpeta As String = Escaner()
            If carpeta Is Nothing Then
                UltimoMensajeError = "No se encontró el escáner conectado"
                Return False
            End If
            m_iniciado = True
            Dim lectura As String = Path.Combine(carpeta, "lectura.xml")
            If File.Exists(lectura) Then Leer(File.ReadAllText(lectura))
            Return True
        End Function

        Private Sub Leer(ByVal xml As String)
            Try
                Dim documento As XElement = XElement.Parse(xml)
                Dim valores As New List(Of String)
                For Each campo As String In Campos
                    Dim valor As String = If(documento.Element(campo)?.Value, "")
                    Me.GetType().GetField(campo).SetValue(Me, valor)
                    valores.Add(valor)
                Next
                RaiseEvent DatosRecibidos(xml, String.Join("|", valores))
            Catch ex As Exception
                UltimoMensajeError = "Lectura no valida: " & ex.Message
                RaiseEvent OcurrioError(UltimoMensajeError)
            End Try
        End Sub

        Public Function DetenerScanner() As Boolean
            If Not m_iniciado Then
                UltimoMensajeError = "El escáner no está iniciado"
                Return False
            End If
            m_iniciado = False
            Return True
        End Function

        ''' <summary>Looks for the scanner again, as its configuration does.</summary>
        Public Sub Configurar()
            If Escaner() Is Nothing Then UltimoMensajeError = "No se encontró el escáner conectado"
        End Sub
    End Class
End Namespace
