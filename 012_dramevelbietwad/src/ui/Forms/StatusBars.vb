Option Strict On
Imports dramevel.bi.et.wad.ui.navigator

Namespace ui.Forms

	''' <summary>
	''' Extends StatusBar by a NavigateMouseDown method.
	''' </summary>
	''' <remarks></remarks>
	Public Class StatusBar
		Inherits System.Windows.Forms.StatusBar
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
            ' Any mouse button is forwarded, together with the single mID of the whole bar.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

		''' <summary>
		''' Event Key Down developped for the Control+Tab special case and navigation
		''' </summary>
		''' <param name="sender">Parameter not used</param>
		''' <param name="iKeyEvents">KeyEventArgs</param>
		''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ' Key presses reach here only while the bar has focus; Handled is left unchanged.
            ObjectInformator.ShowObjectInfo(Me, iKeyEvents, mID)
        End Sub

		''' <summary>
		''' Constructor
		''' </summary>
		''' <remarks>On a Right click, display a tooltip help window</remarks>
		Public Sub New()
			MyBase.New()
		End Sub 'New

	End Class

    ''' <summary>
    ''' Extended StatusBarPanel.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class StatusBarPanel
        Inherits System.Windows.Forms.StatusBarPanel

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' StatusBarPanel is a Component, not a Control, so it has no mouse or key events and
            ' shows no info window itself.
            MyBase.New()
        End Sub 'New
    End Class

End Namespace
