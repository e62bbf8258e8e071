Option Strict On
Imports System.Windows.Forms

Namespace ui.navigator

  ''' <summary>
  ''' Object information of the designer's controls: a right click (or Shift+F1) on a control shows which control it
  ''' is (type, name and help id) in a tool tip.
  ''' </summary>
  Public Class ObjectInformator
    Private Shared sToolTip As ToolTip

    ''' <summary>The tool tip that shows the information (it keeps the last text per control).</summary>
    Public Shared ReadOnly Property InfoToolTip() As ToolTip
      Get
        If sToolTip Is Nothing Then sToolTip = New ToolTip()
        Return sToolTip
      End Get
    End Property

    ''' <summary>Shows the information on a right click; returns the text shown, or Nothing.</summary>
    Public Shared Function ShowObjectInfo(ByVal iControl As Control, ByVal iMouseEvents As MouseEventArgs, ByVal iID As String) As String
      If iMouseEvents Is Nothing OrElse iMouseEvents.Button <> MouseButtons.Right Then Return Nothing
      Return Show(iControl, iID, iMouseEvents.X, iMouseEvents.Y)
    End Function

    ''' <summary>Shows the information on Shift+F1; returns the text shown, or Nothing.</summary>
    Public Shared Function ShowObjectInfo(ByVal iControl As Control, ByVal iKeyEvents As KeyEventArgs, ByVal iID As String) As String
      If iKeyEvents Is Nothing OrElse iKeyEvents.KeyCode <> Keys.F1 OrElse Not iKeyEvents.Shift Then Return Nothing
      Return Show(iControl, iID, 0, iControl.Height)
    End Function

    Private Shared Function InfoText(ByVal iControl As Control, ByVal iID As String) As String
      Dim lText As String = iControl.GetType().Name
      If iControl.Name <> "" Then lText &= " " & iControl.Name
      If iID <> "" Then lText &= " [" & iID & "]"
      Return lText
    End Function

    Private Shared Function Show(ByVal iControl As Control, ByVal iID As String, ByVal iX As Integer, ByVal iY As Integer) As String
      Dim lText As String = InfoText(iControl, iID)
      InfoToolTip.SetToolTip(iControl, lText)
      InfoToolTip.Show(lText, iControl, iX, iY, 3000)
      Return lText
    End Function
  End Class

End Namespace
