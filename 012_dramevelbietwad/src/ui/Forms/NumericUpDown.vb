Option Strict On
Imports dramevel.bi.et.wad.ui.navigator

Namespace ui.Forms

	''' <summary>
	''' Extends NumericUpDown.
	''' </summary>
	''' <remarks>1/ Adds a NavigateMouseDown method.
	''' <para>2/ Put property Text in this namespace</para></remarks>
	Public Class NumericUpDown
		Inherits System.Windows.Forms.NumericUpDown
		''' <summary>
		''' id tooltip
		''' </summary>
		''' <remarks>Id of the tooltip entry in the help directory.</remarks>
        Private mID As String = ""

		''' <summary>
		''' Property Text
		''' </summary>
		''' <remarks>Put the properties of the NumericUpDown class in this namespace so that it can be used in the designer.</remarks>
		Public Overrides Property Text() As String
			Get
				' Text is the edit box content, which can differ from Value until the control
				' validates it; this override only forwards.
				Return MyBase.Text
			End Get
			Set(ByVal Value As String)
				MyBase.Text = Value
			End Set

		End Property

		''' <summary>
		''' NavigateMouseDown
		''' </summary>
		''' <param name="iSender">Parameter not used</param>
		''' <param name="iMouseEvents">MouseEventArgs</param>
		''' <remarks>Method used to show objectInformation. Ignore iSender.</remarks>
        Private Sub NavigateMouseDown(ByVal iSender As Object, ByVal iMouseEvents As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
            ' Any mouse button is forwarded; no filtering by button here.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

		''' <summary>
		''' Event Key Down developped for the Control+Tab special case and navigation
		''' </summary>
		''' <param name="sender">Parameter not used</param>
		''' <param name="iKeyEvents">KeyEventArgs</param>
		''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ' Every key is forwarded and Handled stays False, so the base control still handles
            ' it.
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
End Namespace
