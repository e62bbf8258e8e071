' Adapts a core ILogger to the public ILog interface. Each level-named method passes its message
' and optional exception to the core Log with the matching CLevel. Each IsXxxEnabled property asks
' the core IsEnabledFor for that level. The wrapper holds no state besides the logger it was built
' with, and CLogManager creates and caches one per core logger. Every call passes this class's own
' type as the caller stack boundary argument of Log.
Imports System.Runtime.InteropServices
Namespace Logging.Core

    ''' <summary>
    ''' Implementation of wrapper interface for <see cref="CLoggerImpl"/>.
    ''' </summary>

    <ComVisible(False)>
    Friend Class CLoggerImplWrapper
        Implements ILog

        ''' <summary>
        ''' Shared, so the same Type instance is passed on every Log call.
        ''' </summary>
        Private Shared ReadOnly ThisDeclaringType As Type = GetType(CLoggerImplWrapper)

        Public Sub New(ByVal aLogger As ILogger)
            ' A null logger is rejected here, which lets every method below use m_Logger without a
            ' null check.
            If aLogger Is Nothing Then
                Throw New ArgumentNullException("aLogger", "Parameter aLogger is nothing")
            End If
            m_Logger = aLogger
        End Sub

        Private ReadOnly m_Logger As ILogger

#Region " performance "

        ''' <summary>
        ''' Performance messages use CLevel.Performance, valued 20000, which ranks below Debug at
        ''' 30000 and above only All.
        ''' </summary>
        Sub Perf(ByVal aMessage As String) Implements ILog.Perf
            m_Logger.Log(ThisDeclaringType, CLevel.Performance, aMessage, Nothing)
        End Sub

        ''' <summary>
        ''' The exception overloads hand the exception to the core as its own argument instead of
        ''' folding it into the message text.
        ''' </summary>
        Sub Perf(ByVal aMessage As String, ByVal aException As Exception) Implements ILog.Perf
            m_Logger.Log(ThisDeclaringType, CLevel.Performance, aMessage, aException)
        End Sub

#End Region

#Region " debug "

        Sub Debug(ByVal aMessage As String) Implements ILog.Debug
            m_Logger.Log(ThisDeclaringType, CLevel.Debug, aMessage, Nothing)
        End Sub

        Sub Debug(ByVal aMessage As String, ByVal aException As Exception) Implements ILog.Debug
            m_Logger.Log(ThisDeclaringType, CLevel.Debug, aMessage, aException)
        End Sub

#End Region

#Region " error "

        ''' <summary>
        ''' Error is bracketed because it is a Visual Basic keyword.
        ''' </summary>
        Sub [Error](ByVal aMessage As String) Implements ILog.Error
            m_Logger.Log(ThisDeclaringType, CLevel.Error, aMessage, Nothing)
        End Sub

        Sub [Error](ByVal aMessage As String, ByVal aException As Exception) Implements ILog.Error
            m_Logger.Log(ThisDeclaringType, CLevel.Error, aMessage, aException)
        End Sub

#End Region

#Region " fatal "

        Sub Fatal(ByVal aMessage As String) Implements ILog.Fatal
            m_Logger.Log(ThisDeclaringType, CLevel.Fatal, aMessage, Nothing)
        End Sub

        Sub Fatal(ByVal aMessage As String, ByVal aException As Exception) Implements ILog.Fatal
            m_Logger.Log(ThisDeclaringType, CLevel.Fatal, aMessage, aException)
        End Sub

#End Region

#Region " info "

        Sub Info(ByVal aMessage As String) Implements ILog.Info
            m_Logger.Log(ThisDeclaringType, CLevel.Info, aMessage, Nothing)
        End Sub

        Sub Info(ByVal aMessage As String, ByVal aException As Exception) Implements ILog.Info
            m_Logger.Log(ThisDeclaringType, CLevel.Info, aMessage, aException)
        End Sub

#End Region

#Region " is xxx enabled "

        ''' <summary>
        ''' Callers can check these properties before building a costly message. Each one asks the
        ''' core at the time of the call, so it follows the configuration current at that moment.
        ''' </summary>
        ReadOnly Property IsPerfEnabled() As Boolean Implements ILog.IsPerfEnabled
            Get
                Return m_Logger.IsEnabledFor(CLevel.Performance)
            End Get
        End Property

        ReadOnly Property IsDebugEnabled() As Boolean Implements ILog.IsDebugEnabled
            Get
                Return m_Logger.IsEnabledFor(CLevel.Debug)
            End Get
        End Property

        ReadOnly Property IsErrorEnabled() As Boolean Implements ILog.IsErrorEnabled
            Get
                Return m_Logger.IsEnabledFor(CLevel.Error)
            End Get
        End Property

        ReadOnly Property IsFatalEnabled() As Boolean Implements ILog.IsFatalEnabled
            Get
                Return m_Logger.IsEnabledFor(CLevel.Fatal)
            End Get
        End Property

        ReadOnly Property IsInfoEnabled() As Boolean Implements ILog.IsInfoEnabled
            Get
                Return m_Logger.IsEnabledFor(CLevel.Info)
            End Get
        End Property

        ReadOnly Property IsWarnEnabled() As Boolean Implements ILog.IsWarnEnabled
            Get
                Return m_Logger.IsEnabledFor(CLevel.Warn)
            End Get
        End Property

#End Region

#Region " warn "

        ''' <summary>
        ''' Warn logs at CLevel.Warn, valued 50000, which sits between Info at 40000 and Error at
        ''' 60000.
        ''' </summary>
        Sub Warn(ByVal aMessage As String) Implements ILog.Warn
            m_Logger.Log(ThisDeclaringType, CLevel.Warn, aMessage, Nothing)
        End Sub

        Sub Warn(ByVal aMessage As String, ByVal aException As Exception) Implements ILog.Warn
            m_Logger.Log(ThisDeclaringType, CLevel.Warn, aMessage, aException)
        End Sub

#End Region

    End Class

End Namespace
