''' <summary>
''' Acts as a launcher: each button opens one other form modally through its default instance, so
''' this form stays blocked until that form closes.
''' </summary>
Public Class frmPrincipal
    Private Sub cmdPad_Click(sender As Object, e As EventArgs) Handles cmdPad.Click
        frmPad.ShowDialog()
    End Sub

    Private Sub cmdEscanerBi_Click(sender As Object, e As EventArgs) Handles cmdEscanerBi.Click
        frmEscanerBi.ShowDialog()
    End Sub

    Private Sub cmdHuellero_Click(sender As Object, e As EventArgs) Handles cmdHuellero.Click
        frmMatHuella.ShowDialog()
    End Sub
End Class
