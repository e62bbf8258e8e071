' Stand-in for the Syncfusion Windows Forms library (a paid outside library that is not to be had here): the visual
' style and button appearance enums and the ButtonAdv members the WAD designer uses. ButtonAdv draws as a plain button.
Namespace Syncfusion.Windows.Forms

  Public Enum VisualStyle
    [Default] = 0
    Office2003 = 1
    Office2007 = 2
    Office2010 = 3
    Metro = 4
  End Enum

  Public Enum ButtonAppearance
    Classic = 0
    Office2007 = 1
    Office2010 = 2
    Metro = 3
  End Enum

  Public Class ButtonAdv
    Inherits System.Windows.Forms.Button

    Private mAppearance As ButtonAppearance = ButtonAppearance.Classic
    Private mComboEditBackColor As System.Drawing.Color = System.Drawing.Color.Empty
    Private mUseVisualStyle As Boolean = True

    Public Property Appearance() As ButtonAppearance
      Get
        Return mAppearance
      End Get
      Set(ByVal value As ButtonAppearance)
        mAppearance = value
        Invalidate()
      End Set
    End Property

    Public Property ComboEditBackColor() As System.Drawing.Color
      Get
        Return mComboEditBackColor
      End Get
      Set(ByVal value As System.Drawing.Color)
        mComboEditBackColor = value
      End Set
    End Property

    Public Property UseVisualStyle() As Boolean
      Get
        Return mUseVisualStyle
      End Get
      Set(ByVal value As Boolean)
        mUseVisualStyle = value
        Invalidate()
      End Set
    End Property
  End Class

End Namespace
