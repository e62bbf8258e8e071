Option Strict On
Imports System.Windows.Forms
Imports dramevel.bi.et.wad.ui.navigator

Namespace ui.Forms

    ''' <summary>
    ''' Extends PropertyGrid
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PropertyGrid
        Inherits System.Windows.Forms.PropertyGrid
        ''' <summary>
        ''' Tool Tip Id
        ''' </summary>
        ''' <remarks>Id of the tooltip entry in the tooltip help directory.</remarks>
        Private mID As String = ""

        ''' <summary>
        ''' Property Text
        ''' </summary>
        ''' <remarks>Put the properties of the PropertyGrid class in this namespace so that it can be used in the designer.</remarks>
        Public Overrides Property Text() As String
            Get
                ' Overridable on Control, so this forwarding override is reached through any
                ' reference type.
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
            ' PropertyGrid is made of child controls; MouseDown here fires only for clicks on the
            ' grid's own surface, not inside those children.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

        ''' <summary>
        ''' Event Key Down developped for the Control+Tab special case and navigation
        ''' </summary>
        ''' <param name="sender">Parameter not used</param>
        ''' <param name="iKeyEvents">KeyEventArgs</param>
        ''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ' Raised only while the PropertyGrid itself has focus; when an inner editor has focus
            ' the key goes to that child.
            ObjectInformator.ShowObjectInfo(Me, iKeyEvents, mID)
        End Sub

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks>On a Right click, display a tooltip help window</remarks>
        Public Sub New()
            MyBase.New()
        End Sub 'new


    End Class

    ''' <summary>
    ''' Extends ListViewItem.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ListViewItem
        Inherits System.Windows.Forms.ListViewItem

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="iItems"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal iItems() As String)
            ' The first string becomes the item text and the rest become its subitems, in column
            ' order.
            MyBase.New(iItems)
        End Sub

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="iItems"></param>
        ''' <param name="iImageIndex"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal iItems() As String, ByVal iImageIndex As Integer)
            ' iImageIndex points into the owning ListView's image lists, so the image only shows
            ' once the item is added to a ListView that has them.
            MyBase.New(iItems, iImageIndex)
        End Sub

    End Class

End Namespace
