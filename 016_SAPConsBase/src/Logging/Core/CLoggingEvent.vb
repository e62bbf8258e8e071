' Holds one log entry. The message, exception and caller stack boundary type are kept in the event
' itself. Level, logger name, time stamp and context values live in a CLoggingEventData. Thread
' name, location, user, identity, host and domain are filled in on first read and stored in that
' data, so later reads return the stored value. Because the thread-based lookups use the current
' thread, they describe whichever thread reads them first. Events built from existing data keep
' any values already set there.
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Threading

Namespace Logging.Core

    ''' <summary>
    ''' The internal representation of logging event.
    ''' </summary>

    <ComVisible(False)>
    Public Class CLoggingEvent

        ''' <summary>
        ''' The local time is taken at construction, so the time stamp marks when the event was
        ''' created, not when an appender handles it.
        ''' </summary>
        Public Sub New(ByVal aCallerStackBoundaryDeclaringType As Type, ByVal aLoggerName As String, ByVal aLevel As CLevel, ByVal aMessage As String, ByVal aException As Exception)
            m_CallerStackBoundaryDeclaringType = aCallerStackBoundaryDeclaringType
            m_Message = aMessage
            m_ThrownException = aException

            m_Data = New CLoggingEventData()
            m_Data.LoggerName = aLoggerName
            m_Data.Level = aLevel
            m_Data.TimeStamp = DateTime.Now
        End Sub

        ''' <summary>
        ''' The data is taken as given. Message and exception stay Nothing for events built this
        ''' way, since this constructor does not set them.
        ''' </summary>
        Public Sub New(ByVal aCallerStackBoundaryDeclaringType As Type, ByVal aData As CLoggingEventData)
            m_CallerStackBoundaryDeclaringType = aCallerStackBoundaryDeclaringType
            m_Data = aData
        End Sub

        Public Sub New(ByVal aData As CLoggingEventData)
            ' No stack boundary type is given, so any location info built later from this event
            ' receives Nothing as its type.
            Me.New(Nothing, aData)
        End Sub

        Public ReadOnly Property Level() As CLevel
            Get
                Return m_Data.Level
            End Get
        End Property

        Public ReadOnly Property TimeStamp() As DateTime
            Get
                Return m_Data.TimeStamp
            End Get
        End Property

        Public ReadOnly Property LoggerName() As String
            Get
                Return m_Data.LoggerName
            End Get
        End Property

        Public ReadOnly Property LocationInformation() As CLocationInfo
            Get
                ' Location info is built only on first request and is then kept in the data.
                If m_Data.LocationInfo Is Nothing Then
                    m_Data.LocationInfo = New CLocationInfo(m_CallerStackBoundaryDeclaringType)
                End If

                Return m_Data.LocationInfo
            End Get
        End Property

        Public ReadOnly Property MessageObject() As String
            Get
                Return m_Message
            End Get
        End Property

        Public ReadOnly Property ExceptionObject() As Exception
            Get
                Return m_ThrownException
            End Get
        End Property

        Public ReadOnly Property ThreadName() As String
            Get
                If m_Data.ThreadName Is Nothing Then
                    ' The name is resolved in order: first the thread's name, then its managed
                    ' thread id, then the thread object's hash code if reading the id throws a
                    ' security exception. For example, an unnamed thread with id 7 is recorded as
                    ' "7". Invariant formatting keeps culture-specific characters out of the
                    ' digits.
                    m_Data.ThreadName = Thread.CurrentThread.Name
                    If (String.IsNullOrEmpty(m_Data.ThreadName) = True) Then
                        Try
                            m_Data.ThreadName = Thread.CurrentThread.ManagedThreadId.ToString(NumberFormatInfo.InvariantInfo)
                        Catch ex As Security.SecurityException
                            m_Data.ThreadName = Thread.CurrentThread.GetHashCode.ToString(CultureInfo.InvariantCulture) ' fallback
                        End Try
                    End If
                End If

                Return m_Data.ThreadName
            End Get
        End Property

        Public ReadOnly Property UserName() As String
            Get
                If m_Data.UserName Is Nothing Then
                    ' A security exception leaves an empty user name. It is stored like a real
                    ' one, so the lookup is not tried again for this event.
                    Try
                        Dim ident As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
                        If Not (ident Is Nothing) And Not (ident.Name Is Nothing) Then
                            m_Data.UserName = ident.Name
                        Else
                            m_Data.UserName = String.Empty
                        End If
                    Catch ex As Security.SecurityException
                        ' User does not have permission to perform this action. 
                        m_Data.UserName = String.Empty
                    End Try
                End If
                Return m_Data.UserName
            End Get
        End Property

        Public ReadOnly Property Identity() As String
            Get
                If m_Data.Identity Is Nothing Then
                    Try
                        ' current thread principal not thread identity
                        If Not (Thread.CurrentPrincipal Is Nothing) AndAlso Not (Thread.CurrentPrincipal.Identity Is Nothing) AndAlso Not (Thread.CurrentPrincipal.Identity.Name Is Nothing) Then
                            m_Data.Identity = Thread.CurrentPrincipal.Identity.Name
                        Else
                            m_Data.Identity = String.Empty
                        End If
                    Catch ex As Security.SecurityException
                        ' User does not have permission to perform this action. 
                        m_Data.Identity = String.Empty
                    End Try
                End If

                Return m_Data.Identity
            End Get
        End Property

        Public ReadOnly Property HostName() As String
            Get
                If m_Data.HostName Is Nothing Then
                    ' Host and domain come from CSystemInfo, which keeps them in shared fields, so
                    ' every event in the process reports the same values.
                    m_Data.HostName = CSystemInfo.HostName
                End If

                Return m_Data.HostName
            End Get
        End Property

        Public ReadOnly Property Domain() As String
            Get
                If m_Data.Domain Is Nothing Then
                    m_Data.Domain = CSystemInfo.ApplicationFriendlyName
                End If

                Return m_Data.Domain
            End Get
        End Property

        ''' <summary>
        ''' Only the reference is ReadOnly; the lazy properties above write into the object it
        ''' points to.
        ''' </summary>
        Private ReadOnly m_Data As CLoggingEventData
        Private ReadOnly m_CallerStackBoundaryDeclaringType As Type
        Private ReadOnly m_Message As String
        Private ReadOnly m_ThrownException As Exception

    End Class

End Namespace
