Imports dramevel.bi.et.wad.ui.navigator

Namespace ui.Forms


    ''' <summary>
    ''' extended ListView.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ListView
        Inherits System.Windows.Forms.ListView

        ''' <summary>
        ''' Tool Tip Id
        ''' </summary>
        ''' <remarks>Id of the tooltip help directory.</remarks>
        Dim mID As String = ""

        ''' <summary>
        ''' NavigateMouseDown
        ''' </summary>
        ''' <param name="iSender">Parameter not used</param>
        ''' <param name="iMouseEvents">MouseEventArgs</param>
        ''' <remarks>Method used to show objectInformation. Parameter iSender is not used.</remarks>
        Private Sub NavigateMouseDown(ByVal iSender As Object, ByVal iMouseEvents As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
            ' Any mouse button is forwarded, with a single mID for the whole list rather than one
            ' per item.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

        ''' <summary>
        ''' Event Key Down developped for the Control+Tab special case and navigation
        ''' </summary>
        ''' <param name="sender">Parameter not used</param>
        ''' <param name="iKeyEvents">KeyEventArgs</param>
        ''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ' Handled stays False, so arrow keys still move the selection between items.
            ObjectInformator.ShowObjectInfo(Me, iKeyEvents, mID)
        End Sub


        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks>On a Right click, display a tooltip help window</remarks>
        Public Sub New()
            ' ListViewItem and ColumnHeader in this namespace are separate wrappers; this ListView
            ' accepts framework items too.
            MyBase.New()
        End Sub


    End Class
End Namespace
