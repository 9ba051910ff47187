' Drives a signature pad through a clsPrincipal object that Load creates and that is held
' WithEvents. Buttons start a signature capture or a consent question, check the connection, or
' cancel. Results arrive through callbacks: FinObtenerImgFirma is wired by Handles, while
' FinObtenerRespuesta is passed as a delegate. Both callbacks change controls through BeginInvoke,
' so the changes run on the UI thread. Closing the form cancels any operation and releases the
' object.
Imports HomRuntPad
Imports HomRuntInt

Public Class frmPad
    Private WithEvents objPad As clsPrincipal

    Private Sub cmdGetFirma_Click(sender As Object, e As EventArgs) Handles cmdGetFirma.Click
        ' This only starts the capture. False means it could not start, and the image arrives
        ' later through objPad_FinObtenerImgFirma.
        If Not objPad.ObtenerImgFirma(picFirma) Then
            MsgBox("Error lanzando proceso de firmado")
            Exit Sub
        End If
        lblMsg.Text = "Esperando Firma del Usuario..."

    End Sub

    Private Sub cmdPadsCx_Click(sender As Object, e As EventArgs) Handles cmdPadsCx.Click
        MsgBox(objPad.EstaConectado)
    End Sub

    Private Sub cmdATDP_Click(sender As Object, e As EventArgs) Handles cmdATDP.Click
        Try
            ' The answer comes back through the delegate given here, and the text is passed as the
            ' question.
            If Not objPad.ObtenerRespuesta(picFirma, AddressOf objPad_FinObtenerRespuesta, "Autorizo a RUNT para recolectar, almacenar y usar mis datos personales conforme a la Ley 1581 de 2012 y demas normas aplicables para la proteccion de datos Colombiana") Then
                MsgBox("Error lanzando proceso de ATDP")
                Exit Sub
            End If
            lblMsg.Text = "Esperando Respuesta del Usuario..."
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub objPad_FinObtenerImgFirma(ImagenB64 As String) Handles objPad.FinObtenerImgFirma
        Try

            ' An empty string means no signature was captured. A Nothing value would throw on
            ' Equals and land in the Catch.
            If ImagenB64.Equals("") Then
                lblMsg.BeginInvoke(Sub()
                                       lblMsg.Text = "Firma NO capturada"
                                   End Sub)
            Else
                lblMsg.BeginInvoke(Sub()
                                       lblMsg.Text = "Firma capturada"
                                   End Sub)

                ' Malformed Base64 throws here, which the Catch reports, and CancelarOperacion is
                ' then skipped.
                Dim bytes As Byte() = Convert.FromBase64String(ImagenB64)

                picFirma.BeginInvoke(Sub()
                                         lblMsg.Text = "Firma capturada"
                                     End Sub)

                ' The image keeps its stream, and is shown on the control's UI thread.
                Dim firma As Image = Image.FromStream(New IO.MemoryStream(bytes))
                picFirma.BeginInvoke(Sub()
                                         picFirma.Image = firma
                                     End Sub)
            End If
            ' Reached after both the empty and the captured case, ending the pad operation once
            ' the result is handled.
            objPad.CancelarOperacion()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' There is no Handles clause, so this runs only because cmdATDP_Click passes it to
    ''' ObtenerRespuesta. False covers both a refusal and a cancelled process.
    ''' </summary>
    Private Sub objPad_FinObtenerRespuesta(UsuarioAcepto As Boolean)
        Try
            If UsuarioAcepto Then
                lblMsg.BeginInvoke(Sub()
                                       lblMsg.Text = "Usuario acepto"
                                   End Sub)
            Else
                lblMsg.BeginInvoke(Sub()
                                       lblMsg.Text = "Usuario NO acepto o proceso cancelado"
                                   End Sub)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub frmPad_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Assigning the WithEvents field connects the Handles handler. Until Load runs, objPad is
        ' Nothing.
        objPad = New HomRuntPad.clsPrincipal
    End Sub

    Private Sub cmdCancelar_Click(sender As Object, e As EventArgs) Handles cmdCancelar.Click
        Try
            objPad.CancelarOperacion()
            lblMsg.BeginInvoke(Sub()
                                   lblMsg.Text = "operacion cancelada"
                               End Sub)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub frmPad_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ' Setting the WithEvents field to Nothing also detaches its handler. Errors here are
            ' swallowed so closing goes on.
            objPad.CancelarOperacion()
            objPad = Nothing
        Catch ex As Exception

        End Try
    End Sub

End Class
