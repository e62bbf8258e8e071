Option Strict On
Imports dramevel.bi.et.wad.ui.navigator

Namespace ui.Forms

	''' <summary>
	''' Extends ToolBarButton
	''' </summary>
	''' <remarks></remarks>
	Public Class ToolBarButton
		Inherits System.Windows.Forms.ToolBarButton

		''' <summary>
		''' ToolBarButton is a Component, not a Control, so it has no MouseDown or KeyDown to hook
		''' and carries no info handlers of its own.
		''' </summary>
		Public Sub New()
			MyBase.New()
		End Sub
	End Class

	''' <summary>
	''' Extends ToolBar and add NavigateMouseDown method
	''' </summary>
	''' <remarks>Add the NavigateMouseDown Method to display the ObjectInformation on right-click</remarks>
	Public Class ToolBar
		Inherits System.Windows.Forms.ToolBar
		''' <summary>
		''' Tool Tip Id
		''' </summary>
		''' <remarks>Id of the tooltip entry in the help directory.</remarks>
        Dim mID As String = ""

		''' <summary>
		''' NavigateMouseDown
		''' </summary>
		''' <param name="iSender">Parameter not used</param>
		''' <param name="iMouseEvents">MouseEventArgs</param>
		''' <remarks>Method used to show objectInformation. Ignore iSender.</remarks>
        Private Sub NavigateMouseDown(ByVal iSender As Object, ByVal iMouseEvents As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
            ' Any mouse button is forwarded; MouseEventArgs has no Handled flag, so the ToolBar's
            ' own button clicks still happen.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

        ''' <summary>
        ''' Event Key Down developped for the Control+Tab special case and navigation
        ''' </summary>
        ''' <param name="sender">Parameter not used</param>
        ''' <param name="iKeyEvents">KeyEventArgs</param>
        ''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ' Key presses are forwarded without setting Handled, so the bar's own key processing
            ' is unaffected.
            ObjectInformator.ShowObjectInfo(Me, iKeyEvents, mID)
        End Sub

		''' <summary>
		''' Constructor
		''' </summary>
		''' <remarks>On a Right click, display a tooltip help window</remarks>
		Public Sub New()
			MyBase.New()
		End Sub

	End Class

	''' <summary>
	''' Extends System.Windows.Forms.MenuItem
	''' </summary>
	''' <remarks></remarks>
	Public Class MenuItem
		Inherits System.Windows.Forms.MenuItem
		''' <summary>
		''' MenuItem and MainMenu are Components, not Controls; they have no MouseDown or KeyDown,
		''' so no info window is wired for menus.
		''' </summary>
		Public Sub New()
			MyBase.New()
		End Sub
	End Class

	''' <summary>
	''' Extends System.Windows.Forms.MainMenu
	''' </summary>
	''' <remarks></remarks>
	Public Class MainMenu
		Inherits System.Windows.Forms.MainMenu
		Public Sub New()
			MyBase.New()
		End Sub
	End Class
End Namespace
