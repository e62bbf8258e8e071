' Static entry point to the logging core. Lookup, configuration and root-appender calls go
' straight to the CLoggerManager singleton, and each core logger handed back is wrapped in an
' ILog. Each core logger gets one wrapper, kept in a shared dictionary behind a reader-writer
' lock, so repeated GetLogger calls that reach the same core logger return the same wrapper.
' ResetConfiguration clears both the core configuration and that cache.
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace Logging

    <ComVisible(False)>
    Public NotInheritable Class CLogManager

        ''' <summary>
        ''' Cache keyed by the core logger instance; it is read and written only while m_RwLock is
        ''' held.
        ''' </summary>
        Private Shared ReadOnly m_LoggerWrappers As New Dictionary(Of Core.ILogger, ILog)
        Private Shared ReadOnly m_RwLock As New ReaderWriterLockSlim

        ''' <summary>
        ''' Private constructor, since the class offers only shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function Exists(ByVal aName As String) As Boolean
            Return Core.CLoggerManager.Instance.Exists(aName)
        End Function

        Public Shared Function GetLogger(ByVal aName As String) As ILog
            Return WrapLogger(Core.CLoggerManager.Instance.GetLogger(aName))
        End Function

        Public Shared Function GetLogger(ByVal aType As Type) As ILog
            ' A type's logger is named by its full name, so GetLogger(GetType(X)) and GetLogger
            ' with the full name of X resolve to the same logger.
            Return GetLogger(aType.FullName)
        End Function

        ''' <summary>
        ''' Configures the logging system based on the configuration settings in the 
        ''' SAPSection element
        ''' </summary>
        ''' <param name="aConfigSection">The CLoggerConfigSection to use to configure the logger.</param>
        ''' <remarks>
        ''' <para>
        ''' Loads the logger configuration defined in the [loggerConfig]
        ''' SAPSection.
        ''' </para>
        ''' </remarks>
        Public Shared Sub ConfigureInteractiveExcel(ByVal aConfigSection As Configuration.CLoggerConfigSection)
            If aConfigSection Is Nothing Then
                Throw New ArgumentNullException("aConfigSection", "Parameter aConfigSection is nothing")
            End If

            ' Reset
            Core.CLoggerManager.Instance.ResetConfiguration()
            ' Configure
            Core.CLoggerManager.Instance.Configure(aConfigSection)
        End Sub

        ''' <summary>
        ''' Configures the logging system based on the configuration settings in the 
        ''' SAPSection element
        ''' </summary>
        Public Shared Sub ConfigureInteractiveExcel()
            ConfigureInteractiveExcel(Configuration.CSettings.LoadLoggerConfig)
        End Sub

        ''' <summary>
        ''' reset configuration
        ''' </summary>
        Public Shared Sub ResetConfiguration()
            ' The core is reset first and the wrapper cache is emptied afterwards under the write
            ' lock, so the cache keeps no wrappers for loggers from before the reset.
            Core.CLoggerManager.Instance.ResetConfiguration()
            m_RwLock.EnterWriteLock()
            Try
                m_LoggerWrappers.Clear()
            Finally
                m_RwLock.ExitWriteLock()
            End Try
        End Sub

        Public Shared Sub AddRootAppender(ByVal aAppender As Core.IAppender)
            Core.CLoggerManager.Instance.AddRootAppender(aAppender)
        End Sub

        Public Shared Sub RemoveRootAppender(ByVal aAppender As Core.IAppender)
            Core.CLoggerManager.Instance.RemoveRootAppender(aAppender)
        End Sub

        ''' <summary>
        ''' A null core logger yields Nothing instead of a wrapper.
        ''' </summary>
        Private Shared Function WrapLogger(ByVal aLogger As Core.ILogger) As ILog
            If aLogger Is Nothing Then
                Return Nothing
            End If

            Dim result As ILog = Nothing
            ' Only one thread at a time can hold the upgradeable lock. Two callers that miss on
            ' the same logger are therefore serialized, and the second finds the wrapper the first
            ' one stored.
            m_RwLock.EnterUpgradeableReadLock()
            Try
                If (Not m_LoggerWrappers.TryGetValue(aLogger, result)) Then
                    result = New Core.CLoggerImplWrapper(aLogger)
                    ' The wrapper is built before upgrading, so the exclusive write section only
                    ' covers the dictionary insert.
                    m_RwLock.EnterWriteLock()
                    Try
                        m_LoggerWrappers(aLogger) = result
                    Finally
                        m_RwLock.ExitWriteLock()
                    End Try
                End If
            Finally
                m_RwLock.ExitUpgradeableReadLock()
            End Try
            Return result
        End Function

    End Class

End Namespace
