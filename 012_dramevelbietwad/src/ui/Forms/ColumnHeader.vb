Option Strict On

Namespace ui.Forms

	''' <summary>
	''' Extends ColumnHeader
	''' </summary>
	''' <remarks></remarks>
    Public Class ColumnHeader
        Inherits System.Windows.Forms.ColumnHeader

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' ColumnHeader is a Component; it raises no mouse or key events of its own.
            MyBase.New()
        End Sub

    End Class
End Namespace
