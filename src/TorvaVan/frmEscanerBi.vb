''' <summary>
''' Shows the data read by a QuadeRelScannerBi.HomScannerBi component in a Windows form and lets the
''' user start, stop and configure it. Load creates the component and adds eight labelled grid rows.
''' When the component raises DatosRecibidos, the handler copies the raw XML and data text into text
''' boxes and writes each parsed field into column 1 of the grid, using the FilaDatos values as row
''' indexes. Errors raised by the component, and exceptions in any handler, are shown in message
''' boxes.
''' </summary>
Public Class frmEscanerBi

#Region "Declaraciones"

    ''' <summary>
    ''' WithEvents lets the Handles clauses bind DatosRecibidos and OcurrioError. The object is only
    ''' created in Load, so the button handlers depend on Load having run first.
    ''' </summary>
    Private WithEvents objPistola As QuadeRelScannerBi.HomScannerBi

    ''' <summary>
    ''' Each value is the index of a grid row and must match the order of the Rows.Add calls in
    ''' Load. For example, Sexo = 6 is the seventh row added. Reordering either side puts values
    ''' next to the wrong labels.
    ''' </summary>
    Public Enum FilaDatos As Byte
        Cedula = 0
        PN = 1
        SN = 2
        PA = 3
        SA = 4
        RH = 5
        Sexo = 6
        FechaNAc = 7
    End Enum

#End Region

#Region "Eventos"

    ''' <summary>Se ejecuta para iniciar el scanner</summary>
    Private Sub cmdIniciarPistola_Click(sender As Object, e As EventArgs) Handles cmdIniciarPistola.Click
        Try

            ' On failure, the component's last error text is shown and the status label keeps its
            ' previous text.
            If (Not objPistola.IniciarScanner()) Then
                MsgBox("No se pudo iniciar el escanner bi " + objPistola.UltimoMensajeError)
                Exit Sub
            End If

            lblEstado.Text = "Escaner iniciado"

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>Se ejecuta cuando inicia el form</summary>
    Private Sub frmEscanerBi_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            ' Turns off cross-thread checks so the scanner event handlers can set control values
            ' if the component raises its events from another thread.
            CheckForIllegalCrossThreadCalls = False

            objPistola = New QuadeRelScannerBi.HomScannerBi

            'Agregar las filas en blanco del datagridview
            dgvDatos.Rows.Add("Cedula")
            dgvDatos.Rows.Add("Primer Nombre")
            dgvDatos.Rows.Add("Segundo Nombre")
            dgvDatos.Rows.Add("Primer Apellido")
            dgvDatos.Rows.Add("Segundo Apellido")
            dgvDatos.Rows.Add("RH")
            dgvDatos.Rows.Add("Sexo")
            dgvDatos.Rows.Add("Fecha Nacimiento")

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>Se ejecuta para parar el escaner bi</summary>
    Private Sub cmdParar_Click(sender As Object, e As EventArgs) Handles cmdParar.Click
        Try

            If (Not objPistola.DetenerScanner()) Then
                MsgBox("No se pudo detener el escanner bi " + objPistola.UltimoMensajeError)
                Exit Sub
            End If

            lblEstado.Text = "Escaner detenido"

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>Se ejecuta para configurar el escanner bi</summary>
    Private Sub cmdConf_Click(sender As Object, e As EventArgs) Handles cmdConf.Click
        Try
            objPistola.Configurar()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>Se ejecuta cuando el escanner tiene algun dato en buffer</summary>
    Private Sub objPistola_DatosRecibidos(Xml As String, Datos As String) Handles objPistola.DatosRecibidos
        Try

            txtRaw.Text = Xml
            txtDatosCed.Text = Datos

            ' Rows are addressed through FilaDatos, so the eight rows added in Load must already
            ' exist.
            dgvDatos.Rows(FilaDatos.Cedula).Cells(1).Value = objPistola.Cedula
            dgvDatos.Rows(FilaDatos.PN).Cells(1).Value = objPistola.Nombre1
            dgvDatos.Rows(FilaDatos.SN).Cells(1).Value = objPistola.Nombre2
            dgvDatos.Rows(FilaDatos.PA).Cells(1).Value = objPistola.Apellido1
            dgvDatos.Rows(FilaDatos.SA).Cells(1).Value = objPistola.Apellido2
            dgvDatos.Rows(FilaDatos.RH).Cells(1).Value = objPistola.GrupoSanguineo
            dgvDatos.Rows(FilaDatos.Sexo).Cells(1).Value = objPistola.Sexo
            dgvDatos.Rows(FilaDatos.FechaNAc).Cells(1).Value = objPistola.FechaNacimiento

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>Se ejecuta cuando ocurre una novedad con el scanner Bi</summary>
    Private Sub objPistola_OcurrioError(Mensaje As String) Handles objPistola.OcurrioError
        Try
            MsgBox("objPistola_OcurrioError" + Mensaje)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
