Imports System.Configuration
Imports System.IO

Namespace MFCore

    ''' <summary>
    ''' The program's MF settings, from its App.config appSettings: StationIP (this station's
    ''' address, sent with SecureID requests), EnableBioSDK (the ZK engine version, 9 or 10) and
    ''' MFDatabase (the database file). A missing setting has its default.
    ''' </summary>
    Public Class Preferences
        Private Shared m_instance As Preferences

        Public Shared Function GetInstance() As Preferences
            If m_instance Is Nothing Then m_instance = New Preferences
            Return m_instance
        End Function

        Public Function GetPreferenceValue(ByVal name As String) As String
            Dim value As String = ConfigurationManager.AppSettings(name)
            If Not String.IsNullOrEmpty(value) Then Return value
            Select Case name
                Case "StationIP" : Return "localhost"
                Case "EnableBioSDK" : Return "10"
                Case "MFDatabase" : Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MFEnterprise.db")
                Case Else : Return ""
            End Select
        End Function
    End Class

    ''' <summary>The user of this session: made by the first GetInstance, returned by the later ones.</summary>
    Public Class ApplicationUser
        Private Shared m_instance As ApplicationUser
        Private ReadOnly m_login As String
        Private ReadOnly m_name As String
        Private ReadOnly m_userId As Integer
        Private ReadOnly m_sessionId As Integer

        Private Sub New(ByVal login As String, ByVal name As String, ByVal userId As Integer, ByVal sessionId As Integer)
            m_login = login
            m_name = name
            m_userId = userId
            m_sessionId = sessionId
        End Sub

        Public Shared Function GetInstance(ByVal login As String, ByVal password As String, ByVal name As String, ByVal userId As Integer, ByVal profileId As Integer, ByVal sessionId As Integer, ByVal station As String) As ApplicationUser
            If m_instance Is Nothing Then m_instance = New ApplicationUser(login, name, userId, sessionId)
            Return m_instance
        End Function

        Public Function GetSessionId() As Integer
            Return m_sessionId
        End Function
    End Class

    ''' <summary>The program's texts by key, from Texts.txt (key=text lines).</summary>
    Public Class Translator
        Private Shared m_instance As Translator
        Private ReadOnly m_texts As New Dictionary(Of String, String)

        Private Sub New()
            Using reader As New StreamReader(GetType(Translator).Assembly.GetManifestResourceStream("Calrilix.Texts.txt"))
                Dim line As String = reader.ReadLine()
                While line IsNot Nothing
                    Dim equals As Integer = line.IndexOf("="c)
                    If equals > 0 Then m_texts(line.Substring(0, equals).Trim()) = line.Substring(equals + 1).Trim()
                    line = reader.ReadLine()
                End While
            End Using
        End Sub

        Public Shared Function getInstance(ByVal language As Object) As Translator
            If m_instance Is Nothing Then m_instance = New Translator
            Return m_instance
        End Function

        ''' <summary>The text of the key; the key itself when there is none.</summary>
        Public Function getText(ByVal key As String) As String
            Dim text As String = Nothing
            Return If(m_texts.TryGetValue(key, text), text, key)
        End Function
    End Class

End Namespace
