Imports System.IO

Namespace Logger

    Public Enum LogLevel
        FLOW
        DEBUG
        [ERROR]
    End Enum

    ''' <summary>A named log: lines appended to &lt;name&gt;.log beside the program.</summary>
    Public Class Logger
        ''' <summary>
        ''' Keeps one logger per name for the process. GetInstance locks this dictionary, so
        ''' concurrent first calls for a name share one Logger.
        ''' </summary>
        Private Shared ReadOnly m_loggers As New Dictionary(Of String, Logger)
        Private ReadOnly m_file As String

        Private Sub New(ByVal name As String)
            m_file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name & ".log")
        End Sub

        Public Shared Function GetInstance(ByVal name As String) As Logger
            SyncLock m_loggers
                If Not m_loggers.ContainsKey(name) Then m_loggers(name) = New Logger(name)
                Return m_loggers(name)
            End SyncLock
        End Function

        Public Sub WriteLog(ByVal source As String, ByVal message As String, ByVal level As LogLevel)
            SyncLock Me
                ' Each call appends the timestamp to the millisecond, the level name, the source
                ' in brackets and the message, ending with a newline. The lock serialises writes
                ' through one Logger, and AppendAllText creates the file when it is missing.
                File.AppendAllText(m_file, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} [{2}] {3}{4}", DateTime.Now, level, source, message, Environment.NewLine))
            End SyncLock
        End Sub
    End Class

End Namespace

Namespace ExceptionManager

    ''' <summary>Reports the application's errors to its log.</summary>
    Public Class ExceptionManager
        Private Shared m_instance As ExceptionManager
        Private ReadOnly m_application As String

        Private Sub New(ByVal application As String)
            m_application = application
        End Sub

        Public Shared Function GetInstance(ByVal application As String, ByVal version As String, ByVal logErrors As Boolean, ByVal showErrors As Boolean) As ExceptionManager
            ' Only the first call builds the instance, so its application name decides which log
            ' every later caller writes to.
            If m_instance Is Nothing Then m_instance = New ExceptionManager(application)
            Return m_instance
        End Function

        Public Sub ExceptionGenerated(ByVal message As String, ByVal exception As Exception, ByVal source As String, ByVal detail As String)
            ' The exception's ToString and any non-empty detail are appended to the message, each
            ' after a space. The text is then logged at ERROR in the log named after the
            ' application.
            Dim text As String = message & If(exception Is Nothing, "", " " & exception.ToString()) & If(String.IsNullOrEmpty(detail), "", " " & detail)
            Calrilix.Logger.Logger.GetInstance(m_application).WriteLog(source, text, Calrilix.Logger.LogLevel.ERROR)
        End Sub
    End Class

End Namespace
