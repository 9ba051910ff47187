Imports Calrilix.Biometry
Imports Calrilix.DataAccess.DbStructure
Imports Calrilix.Fingers
Imports Xunit

Public Class DummyDeviceTests
    Public Sub New()
        MFTestDatabase.Reset()
    End Sub

    ' DummyDevice shows its form and a message box; this closes the message box when it is up.
    Private Shared Function NewDummyDevice() As DummyDevice
        ' The constructor shows a message box whose modal loop still runs this timer, so each 200
        ' ms tick closes any modal form until the constructor returns and the timer stops.
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    For Each open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        If open.Modal Then open.Close()
                                    Next
                                End Sub
        closer.Start()
        Dim device As New DummyDevice
        closer.Stop()
        Return device
    End Function

    Private Shared Sub Fill(ByVal phone As String, ByVal name As String, ByVal lastName As String)
        ' The device's form is taken as the last open one; its first container holds the phone,
        ' name and last-name boxes in that order and a single submit button.
        Dim form As Form = Application.OpenForms.Cast(Of Form)().Last()
        Dim boxes As List(Of TextBox) = form.Controls(0).Controls.OfType(Of TextBox)().ToList()
        boxes(0).Text = phone
        boxes(1).Text = name
        boxes(2).Text = lastName
        form.Controls(0).Controls.OfType(Of Button)().Single().PerformClick()
    End Sub

    <Fact>
    Public Sub TheUserIsLookedUpByThePhoneTypedInTheForm()
        DataProxy.GetInstance().Insert("formusers", New List(Of String) From {"USE_NID", "TEXT7", "TEXT18", "TEXT25"}, New List(Of String) From {"33", "'ANA'", "'RUIZ'", "'3001234567'"})
        Dim device As DummyDevice = NewDummyDevice()
        Dim type As Finger.FingerTypes = Finger.FingerTypes.Valid
        Fill("3001234567", "ANA", "RUIZ")
        Assert.Equal(33, device.Identify(Nothing))
        ' Enrolment returns phone;last name;name, the reverse of the form's name order; an unknown
        ' phone gives -10, and a blank one, even a single space, gives -11.
        Assert.Equal("3001234567;RUIZ;ANA", device.Enroll(Nothing, 0, type).StringForm)
        Fill("3009999999", "X", "Y")
        Assert.Equal(-10, device.Identify(Nothing))
        Fill(" ", "", "")
        Assert.Equal(-11, device.Identify(Nothing))
    End Sub
End Class
