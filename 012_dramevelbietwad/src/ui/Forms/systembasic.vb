Option Strict On
Imports System.ComponentModel
Imports dramevel.bi.et.wad.ui.navigator

Namespace ui.Forms

	''' <summary>
	''' Extends Timer
	''' </summary>
	''' <remarks></remarks>
	Public Class Timer
		Inherits System.Windows.Forms.Timer

		Public Sub New()
			MyBase.New()
		End Sub
		''' <summary>
		''' With a container the base constructor adds the timer to it, so disposing the container
		''' also disposes the timer; the form designer uses this overload when it exists.
		''' </summary>
		Public Sub New(ByVal iContainer As IContainer)
			MyBase.New(iContainer)
		End Sub

	End Class

    ''' <summary>
    ''' Extends ContextMenu
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ContextMenu
        Inherits System.Windows.Forms.ContextMenu

        ''' <summary>
        ''' ContextMenu is a Component, not a Control, so no info handlers are attached.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

    End Class

	''' <summary>
	'''Extends Splitter.
	''' </summary>
	''' <remarks></remarks>
	Public Class Splitter
		Inherits System.Windows.Forms.Splitter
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
            ' Any mouse button is forwarded; a left-button press also begins the split drag in the
            ' base Splitter.
            ObjectInformator.ShowObjectInfo(Me, iMouseEvents, mID)
        End Sub

		''' <summary>
		''' Event Key Down developped for the Control+Tab special case and navigation
		''' </summary>
		''' <param name="sender">Parameter not used</param>
		''' <param name="iKeyEvents">KeyEventArgs</param>
		''' <remarks>Method used to show the ObjectInformation</remarks>
        Private Sub NavigateKeyDown(ByVal sender As Object, ByVal iKeyEvents As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ' Key presses are forwarded and Handled is left unchanged.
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
