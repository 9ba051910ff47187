''' <summary>
''' Carries a fingerprint template in string form, byte form or both, along with the ErrorCode of
''' the step that produced it. Constructors store the given forms as passed, and the parameterless
''' one sets the string to empty. No constructor sets ErrorCode, so it starts at 0, SUCCEED.
''' </summary>
Public Class TemplateContainer

    Private m_ErrorCode As ErrorCode
    Private m_TemplateAsByte() As Byte
    Private m_TemplateAsString As String


    Public Sub New()
        m_TemplateAsString = ""
    End Sub

    Public Sub New(ByRef stringForm As String)
        m_TemplateAsString = stringForm
    End Sub

    ''' <summary>
    ''' Keeps the caller's array itself, not a copy.
    ''' </summary>
    Public Sub New(ByRef byteForm() As Byte)
        m_TemplateAsByte = byteForm
    End Sub

    Public Sub New(ByRef stringForm As String, ByRef byteForm() As Byte)
        m_TemplateAsString = stringForm
        m_TemplateAsByte = byteForm
    End Sub

    Public Property ErrorCode() As ErrorCode
        Get
            Return m_ErrorCode
        End Get
        Set(ByVal Value As ErrorCode)
            m_ErrorCode = Value
        End Set
    End Property

    ''' <summary>
    ''' True only when the array is set and holds at least one byte.
    ''' </summary>
    Public Function HasByteForm() As Boolean
        Dim hasBytes As Boolean = False
        If m_TemplateAsByte IsNot Nothing AndAlso m_TemplateAsByte.Length > 0 Then
            hasBytes = True
        End If
        Return hasBytes
    End Function

    ''' <summary>
    ''' An empty or Nothing string gives False, as after the parameterless constructor.
    ''' </summary>
    Public Function HasStringForm() As Boolean
        Dim hasString As Boolean = False
        If m_TemplateAsString IsNot Nothing AndAlso m_TemplateAsString.Length > 0 Then
            hasString = True
        End If
        Return hasString
    End Function


    Public Property ByteForm() As Byte()
        Get
            Return m_TemplateAsByte
        End Get
        Set(ByVal Value() As Byte)
            m_TemplateAsByte = Value
        End Set
    End Property

    Public Property StringForm() As String
        Get
            Return m_TemplateAsString
        End Get
        Set(ByVal Value As String)
            m_TemplateAsString = Value
        End Set
    End Property

End Class
