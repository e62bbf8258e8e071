Option Strict On

Namespace ui.Forms

	''' <summary>
	''' Extends ColorDialog. It is a CommonDialog, not a Control, so no info handlers are attached.
	''' </summary>
	Public Class ColorDialog
		Inherits System.Windows.Forms.ColorDialog
	End Class

End Namespace
