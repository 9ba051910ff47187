Imports System.IO
Imports System.Linq
Imports Calrilix.Hardware
Imports Xunit

''' <summary>
''' Checks that GetHardware reports the processor vendor from /proc/cpuinfo and, where present, the
''' DMI board vendor as "Manufacturer:" lines, lists a Motherboard device, leaves out date
''' properties and gives identical text on repeated calls.
''' </summary>
Public Class HardwareInfoTests
    <Fact>
    Public Sub GetHardware_JoinsThisMachinesBoardAndProcessor()
        Dim text As String = New HardwareInfo().GetHardware()
        ' Takes the trimmed text after the first colon of the first vendor_id line, or Nothing
        ' when there is none.
        Dim vendor As String = File.ReadAllLines("/proc/cpuinfo").
            Where(Function(l) l.StartsWith("vendor_id")).Select(Function(l) l.Substring(l.IndexOf(":"c) + 1).Trim()).FirstOrDefault()
        If vendor IsNot Nothing Then Assert.Contains("Manufacturer: " & vendor, text)
        If File.Exists("/sys/class/dmi/id/board_vendor") Then
            Assert.Contains("Manufacturer: " & File.ReadAllText("/sys/class/dmi/id/board_vendor").Trim(), text)
        End If
        Assert.Contains("DeviceID: Motherboard", text)
        ' Properties whose name holds "Date" are filtered out.
        Assert.DoesNotContain("ReleaseDate", text)
        Assert.Equal(text, New HardwareInfo().GetHardware())
    End Sub
End Class
