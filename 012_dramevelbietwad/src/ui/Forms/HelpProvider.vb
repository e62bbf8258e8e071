' Wraps the standard HelpProvider in this namespace without adding any behaviour.
Option Strict On

Namespace ui.Forms

	Public Class HelpProvider
		Inherits System.Windows.Forms.HelpProvider

		Public Sub New()
			MyBase.New()
		End Sub

	End Class

End Namespace
