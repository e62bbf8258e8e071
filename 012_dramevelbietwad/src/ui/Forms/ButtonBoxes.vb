Option Strict On
Imports dramevel.bi.et.wad.ui.navigator

Namespace ui.Forms

	''' <summary>
	''' Extends CheckBox
	''' </summary>
	''' <remarks>Uses Windows Default FlatStyle</remarks>
	Public Class CheckBox
		Inherits System.Windows.Forms.CheckBox
		''' <summary>
		''' tooltip id
		''' </summary>
		''' <remarks>Id of tooltip help directory entry.</remarks>
        Dim mID As String = ""

		''' <summary>
		''' Property Text
		''' </summary>
		''' <remarks>Put the properties of the CheckBox class in this namespace so that it can be used in the designer.</remarks>
		Public Overrides Property Text() As String
			Get
				' Overridable on Control, so callers typed as the framework CheckBox also reach
				' this forwarding override.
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
            ' CheckBox has no KeyDown handler, unlike most controls here, so only a mouse press
            ' opens the info window. Any button is forwarded.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

		''' <summary>
		''' Constructor
		''' </summary>
		''' <remarks>On a Right click, display a tooltip help window</remarks>
		Public Sub New()
			' FlatStyle is applied after MyBase.New so it replaces the base default; with System
			' the operating system draws the box, and properties such as Image are then not
			' painted.
			MyBase.New()

			'Set the flatStyle
			FlatStyle = System.Windows.Forms.FlatStyle.System
		End Sub 'new

    End Class

    ''' <summary>
    ''' Extends ComboBox.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ComboBox
        Inherits System.Windows.Forms.ComboBox
        ''' <summary>
        ''' tooltip id
        ''' </summary>
        ''' <remarks>Id of the tooltip entry in the help directory.</remarks>
        Dim mID As String = ""

        ''' <summary>
        ''' Property Text
        ''' </summary>
        ''' <remarks>Put the property Text in this namespace</remarks>
        Public Overrides Property Text() As String
            Get
                ' Forwards to the base; whatever the base does with Text and the item list is
                ' unchanged.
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
            ' Any mouse button is forwarded with no filtering.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

        ''' <summary>
        ''' Event Key Down developped for the Control+Tab special case and navigation
        ''' </summary>
        ''' <param name="sender">Parameter not used</param>
        ''' <param name="iKeyEvents">KeyEventArgs</param>
        ''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ' Handled stays False, so arrow keys still move through the items after the info call.
            ObjectInformator.ShowObjectInfo(Me, iKeyEvents, mID)
        End Sub

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks>On a Right click, display a tooltip help window</remarks>
        Public Sub New()
            ' Unlike CheckBox, no FlatStyle is set, so the combo keeps the base default style.
            MyBase.New()

        End Sub 'new

    End Class

End Namespace
