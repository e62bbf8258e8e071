Option Strict On
Imports System.Drawing
Imports dramevel.bi.et.wad.ui.navigator

Namespace ui.Forms

	''' <summary>
	''' Extend Label by adding an Id to display the ObjectInformation.
	''' </summary>
	''' <remarks></remarks>
	Public Class Label
		Inherits System.Windows.Forms.Label
		''' <summary>
		''' Tool Tip Id
		''' </summary>
		''' <remarks>Id of the tooltip entry in the help directory.</remarks>
        Private mID As String = ""

		''' <summary>
		''' Property Text
		''' </summary>
		''' <remarks>Put the property Text in this namespace</remarks>
		Overrides Property Text() As String
			Get
				Return MyBase.Text
			End Get

			Set(ByVal Value As String)
				' Setting Text also resets FlatStyle and TextAlign, so alignment set before Text
				' is overwritten; set other values after Text to keep them.
				MyBase.Text = Value

				FlatStyle = System.Windows.Forms.FlatStyle.Standard
				TextAlign = ContentAlignment.MiddleLeft
			End Set
		End Property

		''' <summary>
		''' NavigateMouseDown
		''' </summary>
		''' <param name="iSender">Parameter not used</param>
		''' <param name="iMouseEvents">MouseEventArgs</param>
		''' <remarks>Method used to show objectInformation. Ignore iSender.</remarks>
        Private Sub NavigateMouseDown(ByVal iSender As Object, ByVal iMouseEvents As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
            ' Any mouse button is forwarded. A Label cannot take focus, so the KeyDown handler
            ' below is rarely reached.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

		''' <summary>
		''' Event Key Down developped for the Control+Tab special case and navigation
		''' </summary>
		''' <param name="sender">Parameter not used</param>
		''' <param name="iKeyEvents">KeyEventArgs</param>
		''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ObjectInformator.ShowObjectInfo(Me, iKeyEvents, mID)
        End Sub

		''' <summary>
		''' Constructor
		''' </summary>
		''' <remarks>On a Right click, display a tooltip help window</remarks>
		Public Sub New()
			' Same style as the Text setter, so it also holds before any Text is assigned.
			MyBase.New()

			'Set the style
			FlatStyle = System.Windows.Forms.FlatStyle.Standard
			TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		End Sub
		Public Sub New(ByVal itextId As String)
			' Applies the same style as the parameterless constructor; Text is not set here.
			MyBase.New()
			mID = itextId

			'Set the style
			FlatStyle = System.Windows.Forms.FlatStyle.Standard
			TextAlign = System.Drawing.ContentAlignment.MiddleLeft

		End Sub

	End Class

	''' <summary>
	''' Extends Label
	''' </summary>
	''' <remarks>Label can have the focus</remarks>
	Public Class AccessibleLabel
		Inherits System.Windows.Forms.Label
		''' <summary>
		''' Tool Tip Id
		''' </summary>
		''' <remarks>Id of the tooltip entry in the help directory.</remarks>
        Private mID As String = ""

		''' <summary>
		''' Property Text
		''' </summary>
		''' <remarks>Put the property Text in this namespace</remarks>
		Overrides Property Text() As String
			Get
				Return MyBase.Text
			End Get
			Set(ByVal Value As String)
				' Setting Text resets FlatStyle, TextAlign and TabStop; assign them after Text to
				' keep different values. TopLeft here differs from the MiddleLeft of Label.
				MyBase.Text = Value

				FlatStyle = System.Windows.Forms.FlatStyle.Standard
				TextAlign = ContentAlignment.TopLeft
				TabStop = True
			End Set
		End Property

		''' <summary>
		''' NavigateMouseDown
		''' </summary>
		''' <param name="iSender">Parameter not used</param>
		''' <param name="iMouseEvents">MouseEventArgs</param>
		''' <remarks>Method used to show objectInformation. Ignore iSender.</remarks>
        Private Sub NavigateMouseDown(ByVal iSender As Object, ByVal iMouseEvents As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
            ' Any mouse button is forwarded with this label's own mID.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

		''' <summary>
		''' Event Key Down developped for the Control+Tab special case and navigation
		''' </summary>
		''' <param name="sender">Parameter not used</param>
		''' <param name="iKeyEvents">KeyEventArgs</param>
		''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ' Key presses reach here only when the label holds focus; Handled stays False.
            ObjectInformator.ShowObjectInfo(Me, iKeyEvents, mID)
        End Sub

		''' <summary>
		''' Constructor
		''' </summary>
		''' <remarks>On a Right click, display a tooltip help window</remarks>
		Public Sub New()
			' AccessibleLabel derives from the framework Label, not from Label in this namespace,
			' so it shares none of that class's settings.
			MyBase.New()

			'Set the FlatStyle
			FlatStyle = System.Windows.Forms.FlatStyle.Standard
			TextAlign = ContentAlignment.TopLeft

			'Tabbing must be supported if the Label is enabled
			TabStop = True
		End Sub

		''' <summary>
		''' Constructor
		''' </summary>
		''' <remarks>On a Right click, display a tooltip help window</remarks>
		Public Sub New(ByVal itextId As String)
			' Same settings as the parameterless constructor; Text is left unset.
			MyBase.New()
			mID = itextId

			'Set the FlatStyle
			FlatStyle = System.Windows.Forms.FlatStyle.Standard
			TextAlign = ContentAlignment.TopLeft

			'Tabbing must be supported if the Label is enabled
			TabStop = True
		End Sub 'New
	End Class

	''' <summary>
	''' extended GroupBox.
	''' </summary>
	''' <remarks></remarks>
	Public Class GroupBox
		Inherits System.Windows.Forms.GroupBox

		''' <summary>
		''' Tool Tip Id
		''' </summary>
		''' <remarks>Id of the tooltip directory entry.</remarks>
        Dim mID As String = ""

		''' <summary>
		''' NavigateMouseDown
		''' </summary>
		''' <param name="iSender">Parameter not used</param>
		''' <param name="iMouseEvents">MouseEventArgs</param>
		''' <remarks>Method used to show objectInformation. Ignore iSender.</remarks>
        Private Sub NavigateMouseDown(ByVal iSender As Object, ByVal iMouseEvents As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
            ' Any mouse button on the group frame is forwarded; clicks on child controls inside
            ' raise their own events instead.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

		''' <summary>
		''' Event Key Down developped for the Control+Tab special case and navigation
		''' </summary>
		''' <param name="sender">Parameter not used</param>
		''' <param name="iKeyEvents">KeyEventArgs</param>
		''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ' A GroupBox does not take focus itself, so keys usually go to its children and seldom
            ' reach this handler.
            ObjectInformator.ShowObjectInfo(Me, iKeyEvents, mID)
        End Sub

		''' <summary>
		''' Constructor
		''' </summary>
		Public Sub New()
			' FlatStyle System lets the operating system draw the frame; it is set after
			' MyBase.New so it replaces the default.
			MyBase.New()

			'Set the style
			FlatStyle = System.Windows.Forms.FlatStyle.System
		End Sub 'New

	End Class

End Namespace
