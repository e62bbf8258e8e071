Imports System.Runtime.InteropServices
Namespace Logging.Core

    ''' <summary>
    ''' A named logger. Events at or above the repository threshold go to its own appenders and to
    ''' the root appenders of the CLoggerManager.
    ''' </summary>
    <ComVisible(False)>
    Friend NotInheritable Class CLoggerImpl
        Implements ILogger

        Private ReadOnly m_Name As String
        Private ReadOnly m_Manager As CLoggerManager
        ''' <summary>
        ''' This logger's own appenders; the list itself serves as the lock for every read and
        ''' change.
        ''' </summary>
        Private ReadOnly m_Appenders As New List(Of IAppender)

        Public Sub New(ByVal aName As String, ByVal aManager As CLoggerManager)
            m_Name = aName
            m_Manager = aManager
        End Sub

        Public ReadOnly Property Name() As String Implements ILogger.Name
            Get
                Return m_Name
            End Get
        End Property

        ''' <summary>
        ''' The threshold check comes first, so a filtered level never constructs a CLoggingEvent.
        ''' </summary>
        Public Sub Log(ByVal aCallerStackBoundaryDeclaringType As Type, ByVal aLevel As CLevel, ByVal aMessage As String, ByVal aException As Exception) Implements ILogger.Log
            If IsEnabledFor(aLevel) Then
                Log(New CLoggingEvent(aCallerStackBoundaryDeclaringType, m_Name, aLevel, aMessage, aException))
            End If
        End Sub

        ''' <summary>
        ''' This overload does not check the level. It sends the event to this logger's appenders
        ''' and then to the root appenders, so an appender registered in both places receives the
        ''' event twice. The lock is held while appenders run, so a slow appender blocks AddAppender
        ''' and RemoveAppender on this logger.
        ''' </summary>
        Public Sub Log(ByVal aLogEvent As CLoggingEvent) Implements ILogger.Log
            SyncLock m_Appenders
                For Each appender As IAppender In m_Appenders
                    appender.DoAppend(aLogEvent)
                Next
            End SyncLock
            m_Manager.AppendToRoot(aLogEvent)
        End Sub

        Public Function IsEnabledFor(ByVal aLevel As CLevel) As Boolean Implements ILogger.IsEnabledFor
            ' The threshold belongs to the manager, not to this logger, so changing it affects
            ' every logger at once.
            Return aLevel >= m_Manager.Threshold
        End Function

        Public Sub AddAppender(ByVal aNewAppender As IAppender) Implements ILogger.AddAppender
            SyncLock m_Appenders
                ' Contains uses the appender's Equals, so adding the same instance again has no
                ' effect.
                If Not m_Appenders.Contains(aNewAppender) Then
                    m_Appenders.Add(aNewAppender)
                End If
            End SyncLock
        End Sub

        Public Sub RemoveAllAppenders() Implements ILogger.RemoveAllAppenders
            SyncLock m_Appenders
                For Each appender As IAppender In m_Appenders
                    ' Each appender is closed before the list is cleared. RemoveAppender below
                    ' only unlinks an appender and does not close it.
                    appender.Close()
                Next
                m_Appenders.Clear()
            End SyncLock
        End Sub

        Public Sub RemoveAppender(ByVal aAppender As IAppender) Implements ILogger.RemoveAppender
            SyncLock m_Appenders
                m_Appenders.Remove(aAppender)
            End SyncLock
        End Sub

    End Class

End Namespace
