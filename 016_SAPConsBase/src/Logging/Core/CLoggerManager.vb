Imports System.Runtime.InteropServices
Namespace Logging.Core

    ''' <summary>
    ''' Holds the named loggers, the root appenders and the level threshold of the whole repository.
    ''' </summary>
    <ComVisible(False)>
    Friend NotInheritable Class CLoggerManager

        ''' <summary>
        ''' The one shared instance; the private constructor prevents any other instance.
        ''' </summary>
        Private Shared ReadOnly s_Instance As New CLoggerManager

        ''' <summary>
        ''' Ordinal comparison makes "App" and "app" two separate loggers.
        ''' </summary>
        Private ReadOnly m_Loggers As New Dictionary(Of String, CLoggerImpl)(StringComparer.Ordinal)
        Private ReadOnly m_RootAppenders As New List(Of IAppender)
        ''' <summary>
        ''' Written by Configure and ResetConfiguration without a lock, and read by every
        ''' IsEnabledFor call.
        ''' </summary>
        Private m_Threshold As CLevel = CLevel.Debug

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Instance() As CLoggerManager
            Get
                Return s_Instance
            End Get
        End Property

        ''' <summary>
        ''' Events below this level are dropped.
        ''' </summary>
        Public ReadOnly Property Threshold() As CLevel
            Get
                Return m_Threshold
            End Get
        End Property

        ''' <summary>
        ''' Unlike GetLogger, this only checks for a logger and never creates one.
        ''' </summary>
        Public Function Exists(ByVal aName As String) As Boolean
            SyncLock m_Loggers
                Return m_Loggers.ContainsKey(aName)
            End SyncLock
        End Function

        Public Function GetLogger(ByVal aName As String) As ILogger
            If aName Is Nothing Then
                Throw New ArgumentNullException("aName")
            End If
            SyncLock m_Loggers
                Dim result As CLoggerImpl = Nothing
                ' Creation happens under the lock, so concurrent calls with one name all receive
                ' the same CLoggerImpl.
                If Not m_Loggers.TryGetValue(aName, result) Then
                    result = New CLoggerImpl(aName, Me)
                    m_Loggers.Add(aName, result)
                End If
                Return result
            End SyncLock
        End Function

        ''' <summary>
        ''' Closes and drops every appender and sets the threshold back to Debug.
        ''' </summary>
        Public Sub ResetConfiguration()
            ' The loggers' appenders and then the root appenders are cleared under their own
            ' locks, one after the other and never both together.
            SyncLock m_Loggers
                For Each logger As CLoggerImpl In m_Loggers.Values
                    logger.RemoveAllAppenders()
                Next
            End SyncLock
            SyncLock m_RootAppenders
                For Each appender As IAppender In m_RootAppenders
                    appender.Close()
                Next
                m_RootAppenders.Clear()
            End SyncLock
            m_Threshold = CLevel.Debug
        End Sub

        ''' <summary>
        ''' Takes the level and the log file of the section; a log file adds a CFileAppender at root.
        ''' </summary>
        Public Sub Configure(ByVal aConfigSection As Configuration.CLoggerConfigSection)
            ' Earlier appenders stay in place. A second call with a log file adds another
            ' CFileAppender, which is a new instance and so passes the Contains check, and each
            ' event would then be written twice unless ResetConfiguration runs first.
            m_Threshold = LevelFromName(aConfigSection.Level.Value)
            If Not String.IsNullOrEmpty(aConfigSection.LogFile.Value) Then
                ' Environment variables in the path are expanded, e.g. "%TEMP%\x.log" becomes a
                ' path under the temp folder.
                AddRootAppender(New CFileAppender(Environment.ExpandEnvironmentVariables(aConfigSection.LogFile.Value)))
            End If
        End Sub

        Private Shared Function LevelFromName(ByVal aName As String) As CLevel
            ' A missing or empty level means Debug, the same as the default.
            If String.IsNullOrEmpty(aName) Then
                Return CLevel.Debug
            End If
            For Each level As CLevel In {CLevel.Off, CLevel.Fatal, CLevel.Error, CLevel.Warn, CLevel.Info, CLevel.Debug, CLevel.Performance, CLevel.All}
                ' Matching is case-insensitive, so "warn", "Warn" and "WARN" all select Warn.
                If String.Equals(level.Name, aName, StringComparison.OrdinalIgnoreCase) Then
                    Return level
                End If
            Next
            ' Because this throws before anything is assigned, an unknown name leaves Configure
            ' with the threshold unchanged and no appender added.
            Throw New System.Configuration.ConfigurationErrorsException("Unknown logging level '" & aName & "'.")
        End Function

        Public Sub AddRootAppender(ByVal aAppender As IAppender)
            SyncLock m_RootAppenders
                If Not m_RootAppenders.Contains(aAppender) Then
                    m_RootAppenders.Add(aAppender)
                End If
            End SyncLock
        End Sub

        Public Sub RemoveRootAppender(ByVal aAppender As IAppender)
            SyncLock m_RootAppenders
                m_RootAppenders.Remove(aAppender)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Every logger calls this after its own appenders; the lock stays held across each
        ''' DoAppend, so root appenders run one event at a time.
        ''' </summary>
        Friend Sub AppendToRoot(ByVal aLogEvent As CLoggingEvent)
            SyncLock m_RootAppenders
                For Each appender As IAppender In m_RootAppenders
                    appender.DoAppend(aLogEvent)
                Next
            End SyncLock
        End Sub

    End Class

End Namespace
