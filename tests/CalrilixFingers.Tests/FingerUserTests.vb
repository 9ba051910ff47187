Imports Calrilix.DataAccess.DbStructure
Imports Calrilix.Fingers
Imports Xunit

Public Class FingerUserTests
    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts from a reset database.
        MFTestDatabase.Reset()
    End Sub

    Private Shared Function NewFinger(ByVal number As Integer, ByVal template As String, ByVal algorithm As Integer) As Finger
        Dim f As New Finger
        f.SetFingerNumber(number)
        f.SetFingerTemplate(template)
        f.SetFingerType(Finger.FingerTypes.Valid)
        f.SetAlgorithmType(algorithm)
        Return f
    End Function

    <Fact>
    Public Sub UserFingers_AreStoredAndRead_ByAlgorithm_AndANewSetReplacesTheOld()
        Dim users As New FingerUser
        ' The quote in AAA'1 checks that a template holding a quote is stored and read back
        ' unchanged; the algorithm filter of getUserFingers(7, 2) then leaves only BBB.
        users.setUserFingers(7, New List(Of Finger) From {NewFinger(2, "AAA'1", 1), NewFinger(7, "BBB", 2)})
        Dim fingers As List(Of Finger) = users.getUserFingers(7)
        Assert.Equal(2, fingers.Count)
        Assert.Equal(2, fingers(0).GetFingerNumber())
        Assert.Equal("AAA'1", fingers(0).GetFingerTemplate())
        Assert.Equal(Finger.FingerTypes.Valid, fingers(0).GetFingerType())
        Assert.Equal(2, fingers(1).GetAlgorithmType())
        Assert.Equal("BBB", Assert.Single(users.getUserFingers(7, 2)).GetFingerTemplate())

        ' A second setUserFingers for user 7 replaces both earlier fingers instead of adding to
        ' them, and a user with no fingers gets an empty list.
        users.setUserFingers(7, New List(Of Finger) From {NewFinger(3, "CCC", 1)})
        Assert.Equal(3, Assert.Single(users.getUserFingers(7)).GetFingerNumber())
        Assert.Empty(users.getUserFingers(8))
    End Sub

    <Fact>
    Public Sub SecureIdFingers_AreCountedForTheUser()
        Dim proxy As DataProxy = DataProxy.GetInstance()
        ' Three rows for user 21, one of them disabled, so only enabled rows count and the result
        ' is 2; user 22 has no rows, giving 0.
        For Each enabled As String In {"1", "1", "0"}
            proxy.Insert("TBL_SECUREID_FINGER", New List(Of String) From {"USE_NID", "SFP_RANDOM_ID", "SFP_ENABLED"}, New List(Of String) From {"21", "5", enabled})
        Next
        Assert.Equal(2, New FingerUser().getUserFingersSecureID(21))
        Assert.Equal(0, New FingerUser().getUserFingersSecureID(22))
    End Sub
End Class
