Imports System.Runtime.InteropServices
Namespace Logging.Core

    ''' <summary>
    ''' The class and method that called the logger: the first stack frame above the frames of the
    ''' caller stack boundary type.
    ''' </summary>
    <ComVisible(False)>
    Public Class CLocationInfo

        ''' <summary>
        ''' Used for both names whenever the caller cannot be found.
        ''' </summary>
        Private Const NA As String = "?"

        Public Sub New(ByVal aCallerStackBoundaryDeclaringType As Type)
            m_ClassName = NA
            m_MethodName = NA
            ' Without a boundary type there is nothing to search for, so both names stay "?".
            If aCallerStackBoundaryDeclaringType Is Nothing Then
                Return
            End If
            ' StackTrace(False) skips file and line info; frame 0 is this constructor, and higher
            ' indexes are further out toward the caller.
            Dim frames() As StackFrame = New StackTrace(False).GetFrames()
            If frames Is Nothing Then
                Return
            End If
            ' Skip up to the boundary type, then past its own frames.
            Dim i As Integer = 0
            ' The first loop stops at the first frame of the boundary type and the second skips
            ' all its consecutive frames. For example, frames [New, B.Info, B.Log, App.Run] with
            ' boundary B give i = 3, App.Run. If B never appears, i reaches Length and the names
            ' stay "?".
            Do While i < frames.Length AndAlso frames(i).GetMethod().DeclaringType IsNot aCallerStackBoundaryDeclaringType
                i += 1
            Loop
            Do While i < frames.Length AndAlso frames(i).GetMethod().DeclaringType Is aCallerStackBoundaryDeclaringType
                i += 1
            Loop
            If i < frames.Length Then
                Dim method As Reflection.MethodBase = frames(i).GetMethod()
                ' A method with no declaring type leaves the class name at "?" while the method
                ' name is still taken.
                If method.DeclaringType IsNot Nothing Then
                    m_ClassName = method.DeclaringType.FullName
                End If
                m_MethodName = method.Name
            End If
        End Sub

        Public ReadOnly Property ClassName() As String
            Get
                Return m_ClassName
            End Get
        End Property

        Public ReadOnly Property MethodName() As String
            Get
                Return m_MethodName
            End Get
        End Property

        Private ReadOnly m_ClassName As String
        Private ReadOnly m_MethodName As String

    End Class

End Namespace
