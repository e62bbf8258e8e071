Imports dramevel.bi.et.wad.ui.navigator

Namespace ui.Forms

	''' <summary>
	''' Extends TreeView.
	''' </summary>
	Public Class TreeView
		Inherits System.Windows.Forms.TreeView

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
            ' Any mouse button is forwarded; nothing here changes the base node selection.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

		''' <summary>
		''' Event Key Down developped for the Control+Tab special case and navigation
		''' </summary>
		''' <param name="sender">Parameter not used</param>
		''' <param name="iKeyEvents">KeyEventArgs</param>
		''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ' Handled stays False, so arrow keys still move between nodes.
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
    ''' Extends TreeNode
    ''' </summary>
    ''' <remarks></remarks>
    Public Class TreeNode
        Inherits System.Windows.Forms.TreeNode


        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' Framework TreeNode subclass; not a Control, so it has no mouse or key events of its
            ' own.
            MyBase.New()
        End Sub


        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="iText"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal iText As String)
            MyBase.New(iText)
        End Sub

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="iText"></param>
        ''' <param name="iChildren"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal iText As String, ByVal iChildren() As TreeNode)
            ' iChildren must be nodes of this namespace's TreeNode type; the array passes to the
            ' base constructor, which accepts it as a framework TreeNode array.
            MyBase.New(iText, iChildren)

        End Sub


    End Class

End Namespace
