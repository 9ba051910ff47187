Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports TorvaVan
Imports Xunit

''' <summary>
''' Drives the TorvaVan windows on device folders under the directory BIOMETRIZE_DEVICES points at,
''' one D1 subfolder per device kind, where files such as a signature image, a consent answer, scan
''' XML or finger images provide the device input. Tests click buttons, let a timer record and close
''' the modal windows those clicks open, and wait for labels, grid cells and text boxes while
''' pumping messages.
''' </summary>
Public Class ScreenTests
    Implements IDisposable

    Private ReadOnly m_devices As String = Path.Combine(Path.GetTempPath(), "runt" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(m_devices)
        Environment.SetEnvironmentVariable("BIOMETRIZE_DEVICES", m_devices)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The open forms are copied to a list first, because closing one changes
        ' Application.OpenForms during the loop; this also removes windows left by a failed wait.
        For Each open As Form In Application.OpenForms.Cast(Of Form)().ToList()
            open.Close()
        Next
        Directory.Delete(m_devices, True)
    End Sub

    Private Function Device(ByVal kind As String) As String
        ' The folder name D1 is the name the pad screen reports for the connected pad.
        Dim dir As String = Path.Combine(m_devices, kind, "D1")
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Private Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        ' Controls.Find also searches nested containers; a missing name fails with an index error
        ' on (0).
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ' Runs the action; the modal windows it opens (message boxes, test screens) are recorded by their
    ' text and closed.
    Private Shared Function Dialogs(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        ' A Windows Forms timer ticks on the UI thread, and a modal window runs its own message
        ' loop, so ticks still come while action is blocked inside that window.
        Dim closer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    For Each open As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                        ' Modal forms with a private msgbox_text field give that
                                        ' text; any other modal form gives its type name, which is
                                        ' how the test screens are recognised.
                                        Dim field As FieldInfo = open.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                                        texts.Add(If(field Is Nothing, open.GetType().Name, CStr(field.GetValue(open))))
                                        open.Close()
                                    Next
                                End Sub
        closer.Start()
        Try
            action()
        Finally
            ' Stopping in Finally keeps the timer from closing windows of a later step.
            closer.Stop()
        End Try
        Return texts
    End Function

    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim until As DateTime = DateTime.Now.AddSeconds(10)
        While Not condition() AndAlso DateTime.Now < until
            ' DoEvents lets results posted to the UI thread be applied while polling; after ten
            ' seconds the last check fails the test.
            Application.DoEvents()
            Thread.Sleep(50)
        End While
        Assert.True(condition())
    End Sub

    <Fact>
    Public Sub MainWindow_OpensEachTestScreen()
        Dim main As New frmPrincipal
        main.Show()
        Assert.Equal("Prueba de Componente RUNT", main.Text)
        Dim opened As New List(Of String)
        For Each button As String In {"cmdPad", "cmdEscanerBi", "cmdHuellero"}
            ' Keeping only names starting with frm drops message texts, and Distinct leaves one
            ' entry per screen.
            opened.AddRange(Dialogs(Sub() Find(Of Button)(main, button).PerformClick()).Where(Function(t) t.StartsWith("frm")).Distinct())
        Next
        Assert.Equal({"frmPad", "frmEscanerBi", "frmMatHuella"}, opened)
    End Sub

    <Fact>
    Public Sub PadScreen_SignsListsPadsAsksConsentAndCancels()
        Dim pad As String = Device("runtpad")
        Using signature As New Bitmap(40, 20)
            signature.Save(Path.Combine(pad, "firma.png"), Imaging.ImageFormat.Png)
        End Using
        ' The answer SI in respuesta.txt leads to the "Usuario acepto" label after cmdATDP.
        File.WriteAllText(Path.Combine(pad, "respuesta.txt"), "SI")
        Dim screen As New frmPad
        screen.Show()
        Dim label As Label = Find(Of Label)(screen, "lblMsg")
        Find(Of Button)(screen, "cmdGetFirma").PerformClick()
        WaitFor(Function() label.Text = "Firma capturada" AndAlso Find(Of PictureBox)(screen, "picFirma").Image IsNot Nothing)
        Assert.Equal({"Pads conectados: 1 (D1)"}, Dialogs(Sub() Find(Of Button)(screen, "cmdPadsCx").PerformClick()))
        Find(Of Button)(screen, "cmdATDP").PerformClick()
        WaitFor(Function() label.Text = "Usuario acepto")
        Find(Of Button)(screen, "cmdCancelar").PerformClick()
        WaitFor(Function() label.Text = "operacion cancelada")
    End Sub

    <Fact>
    Public Sub ScannerScreen_FillsTheDataFromAScan_AndSaysWhyItCannotStart()
        Dim screen As New frmEscanerBi
        screen.Show()
        ' No scannerbi folder exists yet, so starting fails with the scanner-not-found message.
        Assert.Equal({"No se pudo iniciar el escanner bi No se encontró el escáner conectado"},
                     Dialogs(Sub() Find(Of Button)(screen, "cmdIniciarPistola").PerformClick()))
        File.WriteAllText(Path.Combine(Device("scannerbi"), "lectura.xml"),
            "<Documento><Cedula>1020304050</Cedula><Nombre1>ANA</Nombre1><Nombre2>MARIA</Nombre2><Apellido1>RUIZ</Apellido1>" &
            "<Apellido2>PAZ</Apellido2><GrupoSanguineo>O+</GrupoSanguineo><Sexo>F</Sexo><FechaNacimiento>1990-02-03</FechaNacimiento></Documento>")
        Find(Of Button)(screen, "cmdIniciarPistola").PerformClick()
        Assert.Equal("Escaner iniciado", Find(Of Label)(screen, "lblEstado").Text)
        Dim grid As DataGridView = Find(Of DataGridView)(screen, "dgvDatos")
        ' Waits for row 7, the birth date, before reading all eight rows in XML element order.
        WaitFor(Function() Equals(grid.Rows(7).Cells(1).Value, "1990-02-03"))
        Assert.Equal({"1020304050", "ANA", "MARIA", "RUIZ", "PAZ", "O+", "F", "1990-02-03"},
                     Enumerable.Range(0, 8).Select(Function(r) CStr(grid.Rows(r).Cells(1).Value)))
        Assert.Equal("1020304050|ANA|MARIA|RUIZ|PAZ|O+|F|1990-02-03", Find(Of TextBox)(screen, "txtDatosCed").Text)
        Assert.Contains("<Cedula>1020304050</Cedula>", Find(Of TextBox)(screen, "txtRaw").Text)
        Find(Of Button)(screen, "cmdConf").PerformClick()
        Find(Of Button)(screen, "cmdParar").PerformClick()
        Assert.Equal("Escaner detenido", Find(Of Label)(screen, "lblEstado").Text)
    End Sub

    <Fact>
    Public Sub FingerprintScreen_EndsTheEnrolmentAfterReadingTwoFingers()
        Dim station As String = Path.Combine(m_devices, "matricula", "D1")
        Directory.CreateDirectory(station)
        For Each finger As Integer In {2, 7}
            Using image As New Bitmap(64, 80)
                For y As Integer = 0 To 79
                    For x As Integer = 0 To 63
                        ' Stripes come from ((x * finger + y) \ 4) Mod 2: for finger 2 and y = 0,
                        ' x = 1 gives 0 and a dark 30 while x = 2 gives 1 and a light 220, so the
                        ' two fingers get differently slanted patterns.
                        Dim v As Integer = If(((x * finger + y) \ 4) Mod 2 = 0, 30, 220)
                        image.SetPixel(x, y, Color.FromArgb(v, v, v))
                    Next
                Next
                image.Save(Path.Combine(station, "dedo" & finger & ".png"), Imaging.ImageFormat.Png)
            End Using
        Next
        Dim screen As New frmMatHuella
        Dim texts As List(Of String) = Dialogs(Sub()
                                                   screen.Show()
                                                   ' Pumps messages for about two seconds (40 x 50 ms)
                                                   ' so the screen can process both images and the
                                                   ' timer can close the message it shows.
                                                   For i As Integer = 1 To 40
                                                       Application.DoEvents()
                                                       Thread.Sleep(50)
                                                   Next
                                               End Sub)
        ' The screen is opened with Show, not modally, so the timer leaves it alone and only the
        ' enrolment message is recorded.
        Assert.Equal({"Fin Matricula"}, texts)
    End Sub
End Class
