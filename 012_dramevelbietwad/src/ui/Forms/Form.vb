Option Strict On
Imports dramevel.bi.et.wad.ui.navigator

Namespace ui.Forms

	''' <summary>
	''' Extends Form. The designer's dialogs derive from it.
	''' </summary>
	Public Class Form
		Inherits System.Windows.Forms.Form
	End Class

	''' <summary>
	''' Extends Panel by the object information on right click.
	''' </summary>
	Public Class Panel
		Inherits System.Windows.Forms.Panel
		Private mID As String = ""

		Private Sub NavigateMouseDown(ByVal iSender As Object, ByVal iMouseEvents As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
			ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
		End Sub
	End Class

	''' <summary>
	''' The designer's button (a themed button) with the object information on right click and Shift+F1.
	''' </summary>
	Public Class Button
		Inherits Syncfusion.Windows.Forms.ButtonAdv
		Private mID As String = ""

		Private Sub NavigateMouseDown(ByVal iSender As Object, ByVal iMouseEvents As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
			ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
		End Sub

		Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
			ObjectInformator.ShowObjectInfo(Me, iKeyEvents, mID)
		End Sub

		''' <summary>
		''' The Click handlers run before the button's dialog result closes its form (Mono closes a modal form as
		''' soon as its DialogResult is set, before the handlers would run).
		''' </summary>
		Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
			Dim lResult As System.Windows.Forms.DialogResult = DialogResult
			Dim lForm As System.Windows.Forms.Form = FindForm()
			If lResult = System.Windows.Forms.DialogResult.None OrElse lForm Is Nothing Then
				MyBase.OnClick(e)
				Return
			End If
			DialogResult = System.Windows.Forms.DialogResult.None
			Try
				MyBase.OnClick(e)
			Finally
				DialogResult = lResult
			End Try
			lForm.DialogResult = lResult
		End Sub
	End Class

End Namespace
