Option Strict On
Imports System.Windows.Forms
Imports dramevel.bi.et.wad.ui.navigator

Namespace ui.Forms

	''' <summary>
	''' Extends TabControl and add NavigateMouseDown method
	''' </summary>
	''' <remarks></remarks>
	Public Class TabControl
		Inherits System.Windows.Forms.TabControl

		''' <summary>
		''' Tool Tip Id
		''' </summary>
		''' <remarks>Id of the tooltip entry in the tooltip help directory.</remarks>
        Dim mID As String = ""

		''' <summary>
		''' NavigateMouseDown
		''' </summary>
		''' <param name="iSender">Parameter not used</param>
		''' <param name="iMouseEvents">MouseEventArgs</param>
		''' <remarks>Method used to show objectInformation. Ignore iSender.</remarks>
        Private Sub NavigateMouseDown(ByVal iSender As Object, ByVal iMouseEvents As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub


		''' <summary>
		''' Event Key Down developped for the Control+Tab special case and navigation
		''' </summary>
		''' <param name="sender">Parameter not used</param>
		''' <param name="iKeyEvent">KeyEventArgs</param>
		''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Overloads Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvent As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            'only Ctrl+Tab has to be handled here
            If (Control.ModifierKeys And Keys.Control) = Keys.Control AndAlso iKeyEvent.KeyCode = Keys.Tab AndAlso Not iKeyEvent.Shift AndAlso Not iKeyEvent.Handled AndAlso Me.Controls.Count > 0 Then
                ' Moves to the next page and wraps, e.g. 3 pages at index 2 gives (2 + 1) Mod 3 =
                ' 0. Controls.Count is the page count; with no pages it is 0 and the move is
                ' skipped. A key the base control has already handled, and Ctrl+Shift+Tab, are
                ' left to it; Handled keeps the base from moving again. Control.ModifierKeys
                ' reads the live keyboard state, not iKeyEvent.
                Me.SelectedIndex = (Me.SelectedIndex + 1) Mod Me.Controls.Count
                iKeyEvent.Handled = True
            End If

            ' The info call still runs for every key, Ctrl+Tab included, after any page change.
            ObjectInformator.ShowObjectInfo(Me, iKeyEvent, mID)
        End Sub

		''' <summary>
		''' Constructor
		''' </summary>
		''' <remarks>On a Right click, display a tooltip help window</remarks>
		Public Sub New()
			MyBase.New()
        End Sub 'New

    End Class

End Namespace
