Imports System.Runtime.InteropServices
Namespace Logging.Core

    ''' <summary>
    ''' The fields of a logging event. CLoggingEvent fills the Nothing ones lazily when they are read.
    ''' </summary>
    <ComVisible(False)>
    Public Class CLoggingEventData
        Public LoggerName As String
        Public Level As CLevel
        Public TimeStamp As DateTime
        Public LocationInfo As CLocationInfo
        Public ThreadName As String
        Public UserName As String
        Public Identity As String
        Public HostName As String
        Public Domain As String
    End Class

End Namespace
