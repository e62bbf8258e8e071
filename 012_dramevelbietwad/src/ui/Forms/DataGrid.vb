Option Strict On
Imports System.Windows.Forms
Imports dramevel.bi.et.wad.ui.navigator

Namespace ui.Forms

    ''' <summary>
    ''' Extends DataGridColumnStyle
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class DataGridColumnStyle
        Inherits System.Windows.Forms.DataGridColumnStyle

        ''' <summary>
        ''' MustInherit because the base DataGridColumnStyle is abstract; concrete subclasses must
        ''' still implement its abstract members such as Paint, Edit and Commit.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    ''' <summary>
    ''' Extend TextBox by adding an Id to display the ObjectInformation.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class TextBox
        Inherits System.Windows.Forms.TextBox
        ''' <summary>
        ''' Tool Tip Id
        ''' </summary>
        ''' <remarks>Id of the tooltip entry in the help directory.</remarks>
        Dim mID As String = ""

        ''' <summary>
        ''' Property Text
        ''' </summary>
        ''' <remarks>Put the property Text in this namespace so that it can be used in the designer.</remarks>
        Overrides Property Text() As String
            Get
                ' Text is Overridable on Control, so this override is reached even through a
                ' base-typed reference; it only forwards to the base value.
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
            ' Any mouse button is forwarded; nothing here stops the TextBox from placing the
            ' caret.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

        ''' <summary>
        ''' Event Key Down developped for the Control+Tab special case and navigation
        ''' </summary>
        ''' <param name="sender">Parameter not used</param>
        ''' <param name="iKeyEvents">KeyEventArgs</param>
        ''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ' Every key, including typed characters, is forwarded; Handled stays False so the
            ' keystroke still edits the text.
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
    ''' Extends DataGrid by a NavigateMouseDown method.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DataGrid
        Inherits System.Windows.Forms.DataGrid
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
            ' Any mouse button is forwarded, including clicks that start cell editing or row
            ' selection in the grid.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

        ''' <summary>
        ''' Event Key Down developped for the Control+Tab special case and navigation
        ''' </summary>
        ''' <param name="sender">Parameter not used</param>
        ''' <param name="iKeyEvents">KeyEventArgs</param>
        ''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ' Grid navigation keys are forwarded too; Handled stays False, so the grid still moves
            ' between cells.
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
    ''' Extends DataGridTableStyle
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DataGridTableStyle
        Inherits System.Windows.Forms.DataGridTableStyle

        ''' <summary>
        ''' Table style for the framework DataGrid; it is not tied to the DataGrid subclass above.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    ''' <summary>
    ''' Extends DataGridBoolColumn
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DataGridBoolColumn
        Inherits System.Windows.Forms.DataGridBoolColumn

        ''' <summary>
        ''' Derives from the framework column style directly, not from DataGridColumnStyle in this
        ''' namespace, so it does not share that class's type.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    ''' <summary>
    ''' Extends DataGridTextBoxColumn
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DataGridTextBoxColumn
        Inherits System.Windows.Forms.DataGridTextBoxColumn

        ''' <summary>
        ''' Likewise a framework DataGridTextBoxColumn subclass; it is not a DataGridColumnStyle of
        ''' this namespace.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
    End Class

End Namespace
