Namespace ui.Controls

  ''' <summary>The two-column (key and text) drop-down: the interfaces its items implement.</summary>
  Public Class BExBCTwoColumnDD
    Public Interface IBExCBItemKeyText
      Function getKey() As String
      Function getText() As String
      Function getDisplayKey() As String
      Function getDisplayText() As String
    End Interface

    Public Interface IBExCBItemColor
      Property BackColor() As System.Drawing.Color
    End Interface
  End Class

End Namespace
