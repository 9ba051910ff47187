Imports System.IO

' Test helper: the tests' MF database (the MFDatabase setting of the test's App.config) starts empty
' once per run.
Public Module MFTestDatabase
    Private m_reset As Boolean

    Public Sub Reset()
        If m_reset Then Return
        Dim file As String = Calrilix.MFCore.Preferences.GetInstance().GetPreferenceValue("MFDatabase")
        If IO.File.Exists(file) Then IO.File.Delete(file)
        m_reset = True
    End Sub
End Module
