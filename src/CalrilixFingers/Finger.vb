Imports Calrilix.MFCore
Public Class Finger
    Private m_fingerNumber As Integer
    Private m_fingerTemplate As String
    Private m_fingerType As m_fingerTypes
    Private m_algorithmType As Integer

    Public Enum m_fingerTypes
        Invalid = 0
        Valid = 1
        Threatened = 3
    End Enum

    Public Sub New()
        m_fingerNumber = 0
        m_fingerTemplate = ""
        m_fingerType = m_fingerTypes.Invalid
        m_algorithmType = 0
    End Sub

    Public Function GetAlgorithmType() As Integer
        Return m_algorithmType
    End Function

    Public Function GetFingerNumber() As Integer
        Return m_fingerNumber
    End Function

    Public Function GetFingerTemplate() As String
        Return m_fingerTemplate
    End Function

    Public Function GetFingerType() As m_fingerTypes
        Return m_fingerType
    End Function

    Public Sub SetAlgorithmType(ByVal algorithmType As Integer)
        m_algorithmType = algorithmType
    End Sub

    Public Sub SetFingerNumber(ByVal fingerNumber As Integer)
        m_fingerNumber = fingerNumber
    End Sub

    Public Sub SetFingerTemplate(ByVal fingerTemplate As String)
        m_fingerTemplate = fingerTemplate
    End Sub

    Public Sub SetFingerType(ByVal fingerType As m_fingerTypes)
        m_fingerType = fingerType
    End Sub
End Class
