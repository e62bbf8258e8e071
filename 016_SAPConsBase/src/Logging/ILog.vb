' Public logging contract handed out by CLogManager. Each of six levels (performance, debug, info,
' warn, error and fatal) has a message-only overload and a message-plus-exception overload. Each
' level also has an IsXxxEnabled property, so callers can skip building a message when its level
' is off.
Imports System.Runtime.InteropServices
Namespace Logging

    <ComVisible(False)>
    Public Interface ILog

#Region " performance "

        Sub Perf(ByVal aMessage As String)
        Sub Perf(ByVal aMessage As String, ByVal aException As Exception)

#End Region

#Region " debug "

        Sub Debug(ByVal aMessage As String)
        Sub Debug(ByVal aMessage As String, ByVal aException As Exception)

        ReadOnly Property IsDebugEnabled() As Boolean

#End Region

#Region " info "

        Sub Info(ByVal aMessage As String)
        Sub Info(ByVal aMessage As String, ByVal aException As Exception)

        ReadOnly Property IsInfoEnabled() As Boolean

#End Region

#Region " warn "

        Sub Warn(ByVal aMessage As String)
        Sub Warn(ByVal aMessage As String, ByVal aException As Exception)

        ReadOnly Property IsWarnEnabled() As Boolean

#End Region

#Region " error "

        Sub [Error](ByVal aMessage As String)
        Sub [Error](ByVal aMessage As String, ByVal aException As Exception)

        ReadOnly Property IsErrorEnabled() As Boolean

#End Region

#Region " fatal "

        Sub Fatal(ByVal aMessage As String)
        Sub Fatal(ByVal aMessage As String, ByVal aException As Exception)

        ReadOnly Property IsFatalEnabled() As Boolean

#End Region

        ''' <summary>
        ''' IsPerfEnabled is declared outside the performance region but belongs to that level.
        ''' </summary>
        ReadOnly Property IsPerfEnabled() As Boolean

    End Interface

End Namespace
