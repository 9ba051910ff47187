' Runs a fingerprint enrollment on the form's HomMatricula component. Load starts the component
' with Iniciar, and the FinMatricula event then reads the results. The results are the standard
' template and the captured finger list, plus, for two of those fingers, the best-take order,
' finger name, ISO code and Base64 image. Some results are kept in the form fields and the rest in
' locals.
Imports HomRuntHuNeuro

Public Class frmMatHuella
    Private _HuellasTomada As Boolean = False

    Private _HuellasTemplateB64 As String = String.Empty
    Private _HuellasVecDedos() As Byte = New Byte() {}
    Private _HuellasVecOrden() As Byte = New Byte() {}
    Private _HuellasDedo1B64 As String = String.Empty
    Private _HuellasDedo2B64 As String = String.Empty
    Private _HuellasDedo1Img As Image = Nothing
    Private _HuellasDedo2Img As Image = Nothing

    Private Sub HomMatricula_FinMatricula() Handles HomMatricula.FinMatricula
        Try
            _HuellasTemplateB64 = HomMatricula.getTemplateEstandar
            _HuellasVecDedos = HomMatricula.getDedosCapturados
            ' Finger codes are read from positions 1 and 2, so the captured list needs at least
            ' three entries. A shorter list raises an exception that the Catch shows as a critical
            ' message.
            _HuellasVecOrden = HomMatricula.getOrdenMejorToma(_HuellasVecDedos(1))
            Dim strNombreDedo As String = HomMatricula.getNombreDedo(_HuellasVecDedos(1))
            Dim strDedo1ISO As String = HomMatricula.getDedoISO(strNombreDedo)
            Dim strDedo1B64 As String = CStr(HomMatricula.getImagen(_HuellasVecDedos(1), _HuellasVecOrden(0), HomMatricula.enumFormatos.B64))
            ' _HuellasVecOrden is reused here, so after the handler it holds the order for the
            ' second finger only.
            _HuellasVecOrden = HomMatricula.getOrdenMejorToma(_HuellasVecDedos(2))
            strNombreDedo = HomMatricula.getNombreDedo(_HuellasVecDedos(2))
            Dim strDedo2ISO As String = HomMatricula.getDedoISO(strNombreDedo)
            Dim strDedo2B64 As String = CStr(HomMatricula.getImagen(_HuellasVecDedos(2), _HuellasVecOrden(0), HomMatricula.enumFormatos.B64))

            MsgBox("Fin Matricula")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub frmMatHuella_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Either failure, Iniciar returning False or throwing, ends in a message box and
            ' leaves the form open.
            If Not HomMatricula.Iniciar("") Then
                MsgBox("Error iniciando")
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
