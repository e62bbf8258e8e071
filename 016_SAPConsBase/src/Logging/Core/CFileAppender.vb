Imports System.Runtime.InteropServices
Imports System.Globalization
Namespace Logging.Core

    ''' <summary>
    ''' Appends one line per event to a text file: time, level, thread, logger, message, then the
    ''' exception if there is one.
    ''' </summary>
    <ComVisible(False)>
    Public Class CFileAppender
        Implements IAppender

        ''' <summary>
        ''' The path is used as given by the constructor; each append opens, writes and closes the
        ''' file, and File.AppendAllText creates the file if it is missing.
        ''' </summary>
        Private ReadOnly m_FileName As String

        Public Sub New(ByVal aFileName As String)
            ' An empty string is rejected too, with the same ArgumentNullException as Nothing.
            If String.IsNullOrEmpty(aFileName) Then
                Throw New ArgumentNullException("aFileName", "Parameter aFileName is nothing")
            End If
            m_FileName = aFileName
        End Sub

        Public ReadOnly Property FileName() As String
            Get
                Return m_FileName
            End Get
        End Property

        Public Sub DoAppend(ByVal aLoggingEvent As CLoggingEvent) Implements IAppender.DoAppend
            ' The time stamp uses the invariant culture with milliseconds, so the format is the
            ' same whatever the thread's culture is.
            Dim line As String = String.Concat(aLoggingEvent.TimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture), " ", _
                aLoggingEvent.Level.Name, " [", aLoggingEvent.ThreadName, "] ", aLoggingEvent.LoggerName, " - ", aLoggingEvent.MessageObject, Environment.NewLine)
            If aLoggingEvent.ExceptionObject IsNot Nothing Then
                ' The exception's full ToString text, usually multi-line with its stack trace,
                ' follows the message line.
                line &= aLoggingEvent.ExceptionObject.ToString() & Environment.NewLine
            End If
            ' The lock on the instance keeps lines from threads that share this appender from
            ' interleaving in the file.
            SyncLock Me
                IO.File.AppendAllText(m_FileName, line)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Nothing is held open between events, so there is nothing to release.
        ''' </summary>
        Public Sub Close() Implements IAppender.Close
        End Sub

    End Class

End Namespace
