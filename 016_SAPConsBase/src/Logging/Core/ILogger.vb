' Internal contract for core loggers. Each one takes a message with its level and exception, or a
' prebuilt event, reports whether a level is enabled, and keeps a list of appenders that can be
' added or removed.
Imports System.Runtime.InteropServices
Namespace Logging.Core

    <ComVisible(False)>
    Friend Interface ILogger

        ReadOnly Property Name() As String

        Sub Log(ByVal aCallerStackBoundaryDeclaringType As Type, ByVal aLevel As CLevel, ByVal aMessage As String, ByVal aException As Exception)

        Sub Log(ByVal aLogEvent As CLoggingEvent)

        Function IsEnabledFor(ByVal aLevel As CLevel) As Boolean

        Sub AddAppender(ByVal aNewAppender As IAppender)

        Sub RemoveAllAppenders()

        Sub RemoveAppender(ByVal aAppender As IAppender)

    End Interface

End Namespace
