Imports System.IO
Imports Calrilix.Biometry
Imports Calrilix.DataAccess.DbStructure
Imports Calrilix.Fingers
Imports Xunit

' The MF servers as the README starts them: "mono MFServers.exe" beside the program, with the
' program's settings, and no display.
Public Class MFServersProcess
    Implements IDisposable

    ''' <summary>
    ''' A new GUID-named folder under the temp path for each fixture, so separate runs never share
    ''' device files; the server process and this process both read it as BIOMETRIZE_DEVICES.
    ''' </summary>
    Public ReadOnly Devices As String = Path.Combine(Path.GetTempPath(), "mf" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_process As Process

    Public Sub New()
        MFTestDatabase.Reset()
        Directory.CreateDirectory(Devices)
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        ' The server takes its MFDatabase setting from its own configuration file, so copying this
        ' host's configuration there, over any earlier copy, makes both processes use the same
        ' database.
        File.Copy(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, Path.Combine(here, "MFServers.exe.config"), True)
        Dim start As New ProcessStartInfo("mono", "MFServers.exe") With {.WorkingDirectory = here, .UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables.Remove("DISPLAY")
        start.EnvironmentVariables("BIOMETRIZE_DEVICES") = Devices
        m_process = Process.Start(start)
        ' Main prints one line before it starts serving, so this read blocks until the server is
        ' running and the timeouts below do not include its start-up.
        m_process.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Serve never returns, so the process has to be killed; waiting for the exit before
        ' deleting the folder keeps the server from reading files while they are removed.
        If Not m_process.HasExited Then m_process.Kill()
        m_process.WaitForExit()
        Directory.Delete(Devices, True)
    End Sub
End Class

Public Class DeviceTests
    Implements IClassFixture(Of MFServersProcess)

    Private ReadOnly m_devices As String

    ''' <summary>
    ''' xUnit hands the same fixture to every test of the class; setting the variable here points
    ''' the device code running in this process at the folder the server watches.
    ''' </summary>
    Public Sub New(ByVal servers As MFServersProcess)
        m_devices = servers.Devices
        Environment.SetEnvironmentVariable("BIOMETRIZE_DEVICES", m_devices)
    End Sub

    ' Ridges as stripes; the finger number sets their direction and spacing.
    Private Shared Function FingerImage(ByVal finger As Integer) As Bitmap
        ' Pixel values of 128 ± 110 stay within 18..238, and the stripes give a contrast near
        ' 110/√2 ≈ 78, far above the engine's threshold of 10; finger 1 gives an angle of 0.9 rad
        ' and a period of 5, and finger 3 a period of 4, so different numbers draw different
        ' stripe patterns.
        Dim bmp As New Bitmap(160, 200)
        Dim angle As Double = finger * 0.9, period As Double = 4 + finger Mod 3
        For y As Integer = 0 To 199
            For x As Integer = 0 To 159
                Dim v As Integer = CInt(128 + 110 * Math.Sin((x * Math.Cos(angle) + y * Math.Sin(angle) + x * y / 300.0) / period))
                bmp.SetPixel(x, y, Color.FromArgb(v, v, v))
            Next
        Next
        Return bmp
    End Function

    Private Shared Function AddReader(ByVal id As Integer) As Integer
        DataProxy.GetInstance().Insert("TBL_READER", New List(Of String) From {"RDR_NID", "RDR_NAME"}, New List(Of String) From {id.ToString(), "'Terminal " & id & "'"})
        Return id
    End Function

    Private Shared Function RequestsOf(ByVal userId As Integer) As Table
        Dim where As New WhereExpression
        where.AddWhere(New SingularWhere("USE_NID", SingularConnector.Equal, userId, False))
        ' Columns come back as type, reader and state, so elements 0 and 1 of a row give the
        ' "type/reader" strings checked below; requests are listed whatever their state.
        Return DataProxy.GetInstance().SelectFrom(New List(Of String) From {"TBL_READER_REQUEST"}, New List(Of String) From {"RRQ_TYPE", "RDR_NID", "RRQ_STATE"}, where, 0, 0, New List(Of String) From {"RRQ_NID"}, True)
    End Function

    <Fact>
    Public Sub MFUsbDevice_EnrollsATemplateFromTheImage()
        Dim device As New MFUsbDevice
        Dim type As Finger.FingerTypes = Finger.FingerTypes.Valid
        Dim image As Image = FingerImage(1)
        Dim first As TemplateContainer = device.Enroll(image, 2, type)
        Assert.Equal(ErrorCode.SUCCEED, first.ErrorCode)
        Dim again As TemplateContainer = device.Enroll(image, 2, type)
        Assert.Equal(first.StringForm, again.StringForm)
        image = FingerImage(2)
        Assert.NotEqual(first.StringForm, device.Enroll(image, 2, type).StringForm)
        ' A new Bitmap has all pixels zero, so its gray values have contrast 0, below 10, and no
        ' template can be made from it.
        Dim blank As Image = New Bitmap(160, 200)
        Assert.Equal(ErrorCode.FAILED, device.Enroll(blank, 2, type).ErrorCode)
        Assert.Equal(ErrorCode.FAILED, device.Enroll(Nothing, 2, type).ErrorCode)
    End Sub

    <Fact>
    Public Sub MFCardReaderDevice_ReadsTheCardAndWritesUserDeviceAndGroup()
        Dim card As String = Path.Combine(m_devices, "rfid", "3", "card.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(card))
        Dim device As New MFCardReaderDevice
        Dim type As Finger.FingerTypes = Finger.FingerTypes.Valid
        Dim result As TemplateContainer = device.Enroll(Nothing, 0, type)
        Assert.Equal(ErrorCode.DEVICE_ERROR, result.ErrorCode)
        Assert.Equal("No se detectó ninguna tarjeta en el lector", result.StringForm)

        File.WriteAllText(card, "serial 0A1B2C3D" & vbLf)
        result = device.Enroll(Nothing, 0, type)
        Assert.Equal(ErrorCode.SUCCEED, result.ErrorCode)
        ' The serial comes back byte-reversed: the bytes 0A 1B 2C 3D read as 3D 2C 1B 0A.
        Assert.Equal("3D2C1B0A", result.StringForm)

        ' Update(5, 6, 3) must leave 5, 6 and 3 in purse blocks 12, 13 and 14 and their Xor in
        ' block 16; 5 Xor 6 = 3 and 3 Xor 3 = 0, so block 16 holds 0, and Delete later clears
        ' block 14.
        device.Update(5, 6, 3)
        Dim reader As New RFID_SL500B.RFID_SL500(3, 19200)
        reader.connect()
        reader.selectCard("")
        Dim values As New List(Of Integer)
        For Each block As Integer In {12, 13, 14, 16}
            Dim value As Integer
            reader.balancePurse(block, value)
            values.Add(value)
        Next
        Assert.Equal({5, 6, 3, 5 Xor 6 Xor 3}, values)
        device.Delete(5)
        Dim group As Integer
        reader.balancePurse(14, group)
        Assert.Equal(0, group)
    End Sub

    <Fact>
    Public Sub MFTerminalDevice_EnrollsThroughTheTerminalQueue_OrFailsWhenNoFingerComes()
        Dim terminal As Integer = AddReader(41)
        Dim device As New MFTerminalDevice With {.TimeOut = 3, .UseCallback = False}
        Dim type As Finger.FingerTypes = Finger.FingerTypes.Valid
        ' With no folder for terminal 41 the server leaves the enrolment PENDING, so once the
        ' timeout of 3 runs out the device gives DEVICE_ERROR; a 0 in place of the terminal gives
        ' INVALID_USER instead.
        Assert.Equal(ErrorCode.DEVICE_ERROR, device.Enroll(Nothing, 1, type, terminal, 51).ErrorCode)
        Assert.Equal(ErrorCode.INVALID_USER, device.Enroll(Nothing, 1, type, 0, 51).ErrorCode)

        Dim folder As String = Path.Combine(m_devices, "terminal", terminal.ToString())
        Directory.CreateDirectory(folder)
        ' Once finger.png is there, the server's next pass, every 500 ms, turns the request
        ' PROCESSING with the image's template; the longer timeout leaves room for that pass.
        FingerImage(3).Save(Path.Combine(folder, "finger.png"), Imaging.ImageFormat.Png)
        device.TimeOut = 10
        Dim result As TemplateContainer = device.Enroll(Nothing, 1, type, terminal, 51)
        Assert.Equal(ErrorCode.SUCCEED, result.ErrorCode)
        Assert.True(result.HasStringForm())
    End Sub

    <Fact>
    Public Sub MFTerminalDevice_SendsUpdatesAndDeletionsToEveryEnabledTerminal()
        AddReader(61)
        AddReader(62)
        Dim device As New MFTerminalDevice
        ' Each call queues one request per enabled terminal, so both request types appear for both
        ' readers 61 and 62, even after the server has marked them FINISHED.
        device.Update(71, 1, 1)
        device.Delete(71)
        Dim requests As Table = RequestsOf(71)
        Dim seen As New List(Of String)
        For row As Integer = 0 To requests.GetRowCount() - 1
            seen.Add(requests.GetElement(row, 0).ToString() & "/" & requests.GetElement(row, 1).ToString())
        Next
        Assert.Contains("2/61", seen)
        Assert.Contains("2/62", seen)
        Assert.Contains("3/61", seen)
        Assert.Contains("3/62", seen)
    End Sub

    <Fact>
    Public Sub SecureIdDevice_EnrollsUpdatesAndIdentifies()
        Dim device As New SecureIdDevice With {.TimeOut = 10, .UseCallback = False}
        Dim type As Finger.FingerTypes = Finger.FingerTypes.Valid
        Dim image As Image = FingerImage(4)
        Dim enrolled As TemplateContainer = device.Enroll(image, 2, type, 0, 0)
        Assert.Equal(ErrorCode.SUCCEED, enrolled.ErrorCode)
        Assert.True(enrolled.HasStringForm())
        device.Update(88, 0, 0)
        Assert.Equal(1, New FingerUser().getUserFingersSecureID(88))

        ' For identification the server first disables the probe's own row, so it cannot match
        ' itself, then picks the enabled user below a distance of 0.25; the same image gives
        ' distance 0 and user 88, while finger 5's stripes must stay at or above 0.25, giving 0.
        Assert.Equal(88, device.Identify(image))
        device.TimeOut = 2
        Dim other As Image = FingerImage(5)
        Assert.Equal(0, device.Identify(other))
    End Sub
End Class
