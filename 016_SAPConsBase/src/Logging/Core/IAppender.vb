' Contract for sinks that receive each logging event and can be closed.
Imports System.Runtime.InteropServices
Namespace Logging.Core

    <ComVisible(False)>
    Public Interface IAppender

        Sub DoAppend(ByVal aLoggingEvent As CLoggingEvent)

        Sub Close()

    End Interface

End Namespace
