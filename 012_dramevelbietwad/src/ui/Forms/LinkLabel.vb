Option Strict On
Imports System.Drawing
Imports dramevel.bi.et.wad.ui.navigator

Namespace ui.Forms

''' <summary>
''' LinkLabel with fixed style and tab stop; assigning Text reapplies them.
''' </summary>
Public Class LinkLabel
    Inherits System.Windows.Forms.LinkLabel
    ''' <summary>
    ''' Tool Tip Id
    ''' </summary>
    ''' <remarks>Id of the tooltip entry in the tooltip help directory.</remarks>
    Dim mID As String = ""

    ''' <summary>
    ''' Property Text
    ''' </summary>
    ''' <remarks>Put the property Text in this namespace in order to be edited in designer</remarks>
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            ' Setting Text also restores FlatStyle, TextAlign and TabStop, so other values given
            ' to them before Text are lost; set them after Text to keep them.
            MyBase.Text = Value
            FlatStyle = System.Windows.Forms.FlatStyle.Standard
            TextAlign = ContentAlignment.MiddleLeft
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
        ' Any mouse button is forwarded; a left click on a link still raises LinkClicked in the
        ' base.
        ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
    End Sub

    ''' <summary>
    ''' Event Key Down developped for the Control+Tab special case and navigation
    ''' </summary>
    ''' <param name="sender">Parameter not used</param>
    ''' <param name="iKeyEvents">KeyEventArgs</param>
    ''' <remarks>Method used to show the ObjectInformation</remarks>
    Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Handled stays False, so the base can still activate the focused link by keyboard.
        ObjectInformator.ShowObjectInfo(Me, iKeyEvents, mID)
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks>On a Right click, display a tooltip help window</remarks>
    Public Sub New()
        MyBase.New()

        'Set the FlatStyle
        FlatStyle = System.Windows.Forms.FlatStyle.Standard
        ' Same values as the Text setter, so a label never assigned Text still has them.
        TextAlign = ContentAlignment.MiddleLeft

        ' Tabbing must be supported if the LinkLabel is enabled
        TabStop = True
    End Sub 'New

End Class

	''' <summary>
	''' Extends PictureBox.
	''' </summary>
	''' <remarks></remarks>
	Public Class PictureBox
		Inherits System.Windows.Forms.PictureBox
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
            ' Any mouse button is forwarded; PictureBox is not selectable, so KeyDown rarely
            ' reaches the handler below.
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
			MyBase.New()
        End Sub 'New

	End Class
End Namespace
