Imports Calrilix.MFCore
''' <summary>
''' Holds one fingerprint record in memory: its finger number, template text, type and algorithm
''' identifier. Each value is read and written through a plain Get/Set pair with no checks.
''' FingerUser fills these objects from table rows and reads them back when inserting, matching
''' FTY_NID, FIU_NUMBER, FIU_TEMPLATE and RAL_NID.
''' </summary>
Public Class Finger
    Private m_fingerNumber As Integer
    Private m_fingerTemplate As String
    Private m_fingerType As FingerTypes
    Private m_algorithmType As Integer

    ''' <summary>
    ''' FingerUser writes these numbers as they are to FTY_NID and casts them back when reading, so
    ''' renumbering a member changes what stored rows mean.
    ''' </summary>
    Public Enum FingerTypes
        Invalid = 0
        Valid = 1
        Threatened = 3
    End Enum

    Public Sub New()
        m_fingerNumber = 0
        m_fingerTemplate = ""
        m_fingerType = FingerTypes.Invalid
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

    Public Function GetFingerType() As FingerTypes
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

    Public Sub SetFingerType(ByVal fingerType As FingerTypes)
        m_fingerType = fingerType
    End Sub
End Class
