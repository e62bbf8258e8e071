Option Strict On
Imports dramevel.bi.et.wad.ui.navigator

Namespace ui.Forms

	''' <summary>
	''' Extended ListBox.
	''' </summary>
	''' <remarks>1/ Adds a NavigateMouseDown method
	''' <para>2/ Put property Text in this namespace instead of the 'System.Windows.Forms' one.</para>
	''' </remarks>
	Public Class ListBox
		Inherits System.Windows.Forms.ListBox
		''' <summary>
		''' Tool Tip Id
		''' </summary>
		''' <remarks>Id of the tooltip help directory entry.</remarks>
        Dim mID As String = ""

		''' <summary>
		''' Property Text
		''' </summary>
		''' <remarks>Put the property Text in this namespace so that it can be used in the designer.</remarks>
		Public Shadows Property Text() As String
			Get
				' Shadows hides the base Text rather than overriding it, so code holding a
				' System.Windows.Forms.ListBox reference reaches the base property directly; both
				' paths read and write the same value.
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
            ' Every MouseDown is forwarded, whatever the button; no filtering by button happens in
            ' this class.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

		''' <summary>
		''' Event Key Down developped for the Control+Tab special case and navigation
		''' </summary>
		''' <param name="sender">Parameter not used</param>
		''' <param name="iKeyEvents">KeyEventArgs</param>
		''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ' Every key press is forwarded and iKeyEvents.Handled stays False, so the list still
            ' handles its own navigation keys.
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
