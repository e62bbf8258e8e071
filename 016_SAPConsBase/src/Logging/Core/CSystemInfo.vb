' Resolves the machine's host name and the application's name once per process and keeps them in
' shared fields. Each property tries its sources in a fixed order and swallows the errors those
' sources may raise. When no source gives a value, it falls back to "NOT AVAILABLE", so callers
' never get Nothing or an empty string.
Imports System.Runtime.InteropServices
Namespace Logging.Core

    <ComVisible(False)>
    Public Class CSystemInfo

        Private Const DEFAULT_NULL_TEXT As String = "(null)"
        Private Const DEFAULT_NOT_AVAILABLE_TEXT As String = "NOT AVAILABLE"

#Region " properties "

        Public Shared ReadOnly Property HostName() As String
            Get
                ' The first reader does the lookup. The result, including the fallback text, is
                ' stored, so later reads return it without a new lookup.
                If s_HostName Is Nothing Then
                    Try
                        ' Get the DNS host name of the current machine
                        s_HostName = System.Net.Dns.GetHostName()
                    Catch e As Net.Sockets.SocketException
                        ' We may get a security exception looking up the hostname.
                    Catch e As Security.SecurityException
                    End Try

                    ' Get the NETBIOS machine name of the current machine
                    If (String.IsNullOrEmpty(s_HostName) = True) Then
                        ' The NetBIOS machine name is used only when the DNS lookup returned
                        ' nothing or threw.
                        Try
                            s_HostName = Environment.MachineName
                        Catch ex As InvalidOperationException
                            ' This will be thrown on Win98
                        Catch ex As Security.SecurityException
                            ' Thrown in a Partial Trust situation
                        End Try
                    End If

                    ' Couldn't find a value
                    If (String.IsNullOrEmpty(s_HostName) = True) Then
                        s_HostName = DEFAULT_NOT_AVAILABLE_TEXT
                    End If
                End If

                Return s_HostName
            End Get
        End Property

        Public Shared ReadOnly Property ApplicationFriendlyName() As String
            Get
                If s_AppFriendlyName Is Nothing Then
                    Try
                        ' The app domain's friendly name is preferred, and the entry assembly's
                        ' file name is the second choice.
                        s_AppFriendlyName = System.AppDomain.CurrentDomain.FriendlyName()
                    Catch e As Security.SecurityException
                    End Try
                    If String.IsNullOrEmpty(s_AppFriendlyName) Then
                        Try
                            ' Only the file name of the assembly's location is kept, without its
                            ' directory.
                            s_AppFriendlyName = IO.Path.GetFileName(Reflection.Assembly.GetEntryAssembly().Location)
                        Catch e As Security.SecurityException
                        End Try
                    End If
                    If String.IsNullOrEmpty(s_AppFriendlyName) Then
                        s_AppFriendlyName = DEFAULT_NOT_AVAILABLE_TEXT
                    End If
                End If
                Return s_AppFriendlyName
            End Get
        End Property

#End Region

        Private Shared s_AppFriendlyName As String
        Private Shared s_HostName As String

    End Class

End Namespace
