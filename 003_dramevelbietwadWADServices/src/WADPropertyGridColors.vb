' Shared fonts, colours and flags used to paint the property grid, read directly as static fields.
' The field initializers run in source order before the shared constructor. The shared constructor
' can then swap two of the colours for debugging.
Imports dramevel.bi.et.wad.wadconst

''' summary
''' here we specify the colours used in the property grid
''' used in Processor and UI
''' /summary
Public Class WADPropertyGridColors

	Public Shared cBGColorEntry As Color = Color.White

	Public Shared cFontSame As Font = New Font(FontFamily.GenericSansSerif, 8.25, FontStyle.Bold)
	Public Shared cFGColorSame As Color = Color.Black
	Public Shared cBGColorSame As Color = Color.White

	Public Shared cFontNotSet As Font = New Font(FontFamily.GenericSansSerif, 8.25)
	Public Shared cFGColorNotSet As Color = Color.Black
	Public Shared cBGColorNotSet As Color = Color.White

	Public Shared cFontMandatory As Font = New Font(FontFamily.GenericSansSerif, 8.25)
	Public Shared cFGColorMandatory As Color = Color.Black
	Public Shared cBGColorMandatory As Color = Color.Orange

	Public Shared cBGColorReadonly As Color = Color.LightGray


	Public Shared cFontDifferent As Font = New Font(FontFamily.GenericSansSerif, 8.25, FontStyle.Bold)
	Public Shared cFGColorDifferent As Color = Color.Black
	Public Shared cBGColorDifferent As Color = Color.White

	Public Shared cFontLabel As Font = New Font(FontFamily.GenericSansSerif, 8.25)
	Public Shared cFontColHEAD As Font = New Font(FontFamily.GenericSansSerif, 8.25, FontStyle.Bold)
	''' <summary>
	''' This field points at the same Font object as cFontColHEAD, so it must stay below that field;
	''' placed above it, it would be Nothing.
	''' </summary>
	Public Shared cFontCompositeLabel As Font = cFontColHEAD

	Public Shared cBGColorLabel As Color = Color.White
	Public Shared cBGColorColumnHeadLabel As Color = Color.White
	Public Shared cFGColorWarning As Color = Color.DarkBlue

	Public Shared cColorLabelBack As Color = Color.LightGray
	Friend Shared cColorCollHeaderBackColor As Color = System.Drawing.SystemColors.Highlight
	''' <summary>
	''' Color is a structure, so this field and cBGColorTopline copy the value at initialization,
	''' and later assignments to the source field do not carry over.
	''' </summary>
	Friend Shared cColorCompositeHeaderBackColor As Color = cColorCollHeaderBackColor

	Public Shared cBGColorCompositePanel As Color = SystemColors.Highlight
	Public Shared cBGColorCollectionPanel As Color = Color.White
	Public Shared cBGColorTopline As Color = cBGColorCompositePanel
	Public Shared cBGMoreButtonFill As Color = System.Drawing.SystemColors.InactiveCaption
	Public Shared cBGMoreButtonFlatStyle As FlatStyle = FlatStyle.System

	Public Shared cBGCompositeLineUnSelected As Color = SystemColors.InactiveCaption
	Public Shared cBGCompositeLineSelected As Color = Color.FromArgb(255, 255, 165, 0)
	Public Shared cTopLineVisible As Boolean = True

	Public Shared cColorCollPanelHugeBackColor As Color = Color.RosyBrown

	Shared Sub New()
		Dim lValue As String = GlobalConst.EnvironmentVariables.Value("WAD_DebugColorsOn")
		If lValue <> String.Empty Then
			'You can use something else, too - if the latter is to be used use only lower case letters!
			If (lValue = "1" OrElse lValue = "X" OrElse lValue.ToLower = "true") Then

				cBGColorCollectionPanel = Color.Red

				' Only these two colours change here; every other field keeps its default.
				cBGColorReadonly = Color.Turquoise 'no need to set them different as the red is shown behind some of the variants
			End If
		End If
	End Sub



End Class
