' Stand-in for the HomRuntHuNeuro fingerprint enrolment control (a device). An enrolment station is
' a folder $BIOMETRIZE_DEVICES/matricula/<name>/; the image files dedo<N>.* in it are the fingers
' N (1 right thumb ... 10 left little finger) the person gives. Iniciar enrols them and then raises
' FinMatricula; the standard template joins the ZK engine stand-in's template of each finger.
Imports System.IO
Imports AxZKFPEngXControl

Namespace HomRuntHuNeuro
    Public Class HomMatricula
        Inherits UserControl

        Public Enum enumFormatos
            B64 = 0
            Bytes = 1
        End Enum

        Private Shared ReadOnly Nombres As String() = {"", "Pulgar derecho", "Indice derecho", "Medio derecho", "Anular derecho", "Menique derecho",
                                                         "Pulgar izquierdo", "Indice izquierdo", "Medio izquierdo", "Anular izquierdo", "Menique izquierdo"}
        Private ReadOnly m_dedos As New SortedDictionary(Of Byte, String)
        Private m_template As String = ""

        Public Property HabilitarNovedades As Boolean
        Public Property TextoInicialToma As String

        Public Event FinMatricula()

        Public Function Iniciar(ByVal parametros As String) As Boolean
            Dim root As String = Path.Combine(If(Environment.GetEnvironmentVariable("BIOMETRIZE_DEVICES"), ""), "matricula")
            Dim estacion As String = If(Directory.Exists(root), Directory.GetDirectories(root).OrderBy(Function(d) d, StringComparer.Ordinal).FirstOrDefault(), Nothing)
            If estacion Is Nothing Then Return False
            m_dedos.Clear()
            Dim motor As New AxZKFPEngX
            Dim templates As New List(Of String)
            For Each archivo As String In Directory.GetFiles(estacion, "dedo*").OrderBy(Function(f) f, StringComparer.Ordinal)
                Dim numero As Byte
                If Not Byte.TryParse(Path.GetFileNameWithoutExtension(archivo).Substring(4), numero) OrElse numero < 1 OrElse numero > 10 Then Continue For
                Dim template As String = ""
                If Not motor.AddImageFile(archivo, 500) Then Continue For
                motor.GenRegTemplateAsStringFromFile(archivo, 500, template)
                m_dedos(numero) = archivo
                templates.Add(template)
            Next
            m_template = String.Join(";", templates)
            ' The enrolment ends once the fingers are taken, after the control has shown.
            Dim fin As New Timer With {.Interval = 300}
            AddHandler fin.Tick, Sub()
                                     fin.Stop()
                                     RaiseEvent FinMatricula()
                                 End Sub
            fin.Start()
            Return True
        End Function

        Public Function getTemplateEstandar() As String
            Return m_template
        End Function

        ''' <summary>The number of fingers taken, then each finger's number.</summary>
        Public Function getDedosCapturados() As Byte()
            Return New Byte() {CByte(m_dedos.Count)}.Concat(m_dedos.Keys).ToArray()
        End Function

        ''' <summary>The takes of the finger, best first: one take a finger here.</summary>
        Public Function getOrdenMejorToma(ByVal dedo As Byte) As Byte()
            Return If(m_dedos.ContainsKey(dedo), New Byte() {0}, New Byte() {})
        End Function

        Public Function getNombreDedo(ByVal dedo As Byte) As String
            Return If(dedo >= 1 AndAlso dedo <= 10, Nombres(dedo), "")
        End Function

        ''' <summary>The finger's ISO/IEC 19794-4 position code (1 right thumb ... 10 left little finger).</summary>
        Public Function getDedoISO(ByVal nombre As String) As String
            Dim posicion As Integer = Array.IndexOf(Nombres, nombre)
            Return If(posicion > 0, posicion.ToString(), "0")
        End Function

        Public Function getImagen(ByVal dedo As Byte, ByVal toma As Byte, ByVal formato As enumFormatos) As Object
            If Not m_dedos.ContainsKey(dedo) OrElse toma <> 0 Then Return Nothing
            Dim bytes As Byte() = File.ReadAllBytes(m_dedos(dedo))
            Return If(formato = enumFormatos.B64, CObj(Convert.ToBase64String(bytes)), bytes)
        End Function
    End Class
End Namespace
