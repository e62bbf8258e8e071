' Shared settings and helpers for editing parameter sets: placeholder values, layout constants, a
' shared tooltip and an XML namespace manager, plus the nested PARAMCAT and PARAMTYPE classes.
' Those two classes act as typed enumerations, where each value is one shared instance wrapping
' its short code string. Their fromString functions map stored codes back to those instances, so
' callers compare results with Is rather than by text. F4TYPE holds only code strings. SetTagNode
' writes an edited value from a control back into the XML node of the parameter instance kept in
' that control's Tag.
Imports System.Xml

Imports BEXC = dramevel.bi.et.common
Imports BUI = dramevel.bi.et.wad.ui.Forms

Imports dramevel.bi.et.common.appl

Public Class PSParameterSet

	''' <summary>
	''' Marker written into the value attribute in place of a real value; SetTagNode stores it
	''' whenever the control reports an indeterminate state.
	''' </summary>
	Public Const cNOVALUE As String = "%NV%"
	Public Const cMANDATORYVALUE As String = "%NM%"

	Public Shared ctlTooltip As Windows.Forms.ToolTip
	''' <summary>
	''' Shared namespace manager mapping the "bi" prefix, so XPath expressions that use bi: can be
	''' evaluated with it.
	''' </summary>
	Public Shared cNSMGR As XmlNamespaceManager
	Public Const DPIFactor As Double = 1
	Public Const cVISLineHeight As Integer = 16
	Public Const cVISHeightExtra As Integer = 0
	Public Const cGridRasterX As Integer = 16
	Public Const cGridRasterY As Integer = 16
	Public Const cVISCollBtnXOffset As Integer = 16
	Public Const cVISCollBtnYOffset As Integer = 16
	Public Const cVISCollBtnWidth As Integer = 16
	Public Const cVISCollBtnHeight As Integer = 16

	''' <summary>
	''' Declared Shared rather than Const, so unlike the layout constants above it can be changed at
	''' runtime.
	''' </summary>
	Public Shared cCompositeMaxColsCompact As Integer = 5
	Public Shared cColorDialog1 As New BUI.ColorDialog

	''' <summary>
	''' The shared constructor runs once, before any shared member is first used, so ctlTooltip and
	''' cNSMGR are set up before callers can reach them.
	''' </summary>
	Shared Sub New()
		Dim lDoc As XmlDocument = New BEXC.BExXMLServices.BExXMLDoc
		ctlTooltip = New Windows.Forms.ToolTip
		' The manager is built on the name table of a new document that is not kept afterwards;
		' only its NameTable is used.
		cNSMGR = New XmlNamespaceManager(lDoc.NameTable)
		cNSMGR.AddNamespace("bi", "http://xml.sap.com/2005/01/bi/wad/bisp")
	End Sub


#Region "PARAM types"

	''' <summary>
	''' Category of a parameter. Each category code has one instance, built once as a shared field.
	''' The constructor is private, so no other instances can be created and identity checks with Is
	''' are reliable.
	''' </summary>
	Public Class PARAMCAT
		' set of categories
		Public Const cORDEREDLIST As String = "OL"
		Public Const cUNORDEREDLIST As String = "UL"
		Public Const cCOMPOSITE As String = "CO"
		Public Const cCHOICE As String = "1O"
		Public Const cATOMIC As String = "AT"
		Public Const cDUMMY As String = "DU"


		Private mStr As String

		Private Sub New(ByVal iStr As String)
			mStr = iStr
		End Sub

		''' <summary>
		''' These fields are set in declaration order when the class is initialized. The code
		''' strings they wrap are compile-time constants, so they are always available at that
		''' point.
		''' </summary>
		Private Shared mcORDEREDLIST As New PARAMCAT(cORDEREDLIST)
		Private Shared mcUNORDEREDLIST As New PARAMCAT(cUNORDEREDLIST)

		Private Shared scCOMPOSITE As New PARAMCAT(cCOMPOSITE)
		Public Shared scCHOICE As New PARAMCAT(cCHOICE)
		Private Shared scATOMIC As New PARAMCAT(cATOMIC)
		Private Shared scDUMMY As New PARAMCAT(cDUMMY)
		Public Shared ReadOnly Property COMPOSITE As PARAMCAT
			Get
				Return scCOMPOSITE
			End Get
		End Property

		Public Shared ReadOnly Property CHOICE As PARAMCAT
			Get
				Return scCHOICE
			End Get
		End Property

		Public Shared ReadOnly Property ATOMIC As PARAMCAT
			Get
				Return scATOMIC
			End Get
		End Property

		Public Shared ReadOnly Property DUMMY As PARAMCAT
			Get
				Return scDUMMY
			End Get
		End Property

		Public Shared ReadOnly Property ORDEREDLIST As PARAMCAT
			Get
				Return mcORDEREDLIST
			End Get
		End Property

		Public Shared ReadOnly Property UNORDEREDLIST As PARAMCAT
			Get
				Return mcUNORDEREDLIST
			End Get
		End Property

		Public Overrides Function ToString() As String
			Return mStr
		End Function

		''' <summary>
		''' Maps a stored category code to its shared instance, for example "1O" gives CHOICE and
		''' "OL" gives ORDEREDLIST. An unknown code such as "XX" is logged through Log.Debug.Fail,
		''' and the function then ends without a Return, so VB yields Nothing and callers must be
		''' ready for it.
		''' </summary>
		Public Shared Function fromString(ByVal iStr As String) As PARAMCAT
			Select Case iStr
				Case cATOMIC
					Return ATOMIC
				Case cCHOICE
					Return CHOICE
				Case cCOMPOSITE
					Return COMPOSITE
				Case cDUMMY
					Return DUMMY
				Case cORDEREDLIST
					Return ORDEREDLIST
				Case cUNORDEREDLIST
					Return UNORDEREDLIST
				Case Else
					Log.Debug.Fail("Parameter with Type: '" & iStr & "' does not exist.", "")
			End Select
		End Function
	End Class

	''' <summary>
	''' Only code strings are defined here, with no instances and no lookup, so callers compare
	''' these values as plain strings.
	''' </summary>
	Public Class F4TYPE
		Public Const cOD_OpenDialog As String = "OD"
		Public Const cCO_Color As String = "CO"
		Public Const cDP_DataProvider As String = "DP"
		Public Const cDQ_DataProvider As String = "DQ"
		Public Const cDS_DataProvider As String = "DS"
		Public Const cIN_ItemName As String = "IN"
		Public Const cLI_DropdownList As String = "LI"
		Public Const cF4_Dynamic As String = "F4"
		Public Const cCC_CHART As String = "CC"
		Public Const cCC_CHARTMAPPING As String = "CD"
		Public Const cMC_MAP As String = "MC"
		Public Const cCM_Command As String = "CM"
		Public Const cHI_Hidden As String = "HI"
		Public Const cMC_REPORT As String = "RC"
		Public Const cET_ESCAPEDTEXT As String = "ET"
		Public Const cFN_FUNCTIONNAME As String = "FN"
	End Class

	''' <summary>
	''' Value type of a parameter, built on the same pattern as PARAMCAT: one shared instance per
	''' code, a private constructor, and ToString returning the code.
	''' </summary>
	Public Class PARAMTYPE
		Public Const cCOLOR As String = "COLOR"
		Public Const cBOOLEAN As String = "BOOL"
		Public Const cINTEGER As String = "INT"
		Public Const cNUMBER As String = "NUMBER"
		Public Const cTEXT As String = "TEXT"
		Public Const cTECHTEXT As String = "TECHTEXT"
		Public Const cTECHNAME As String = "TECHNAME"
		Public Const cTECHMASK As String = "TECHMASK"
		Public Const cMCTECHTEXT As String = "MCTECHTEXT"
		Public Const cRAW As String = "RAW"
		Public Const cOPAQUEXML As String = "OPAQUEXML"
		Public Const cNONE As String = "NONE"
		Public Const cCOMMAND As String = "COMMAND"
		Public Const cURN As String = "URN"
		Public Const cURL As String = "URL"
		Public Const cHIDDEN As String = "HIDDEN"
		Public Const cADATE As String = "DATE"
		Public Const cESCAPED As String = "ESCAPED"
		Public Const cFUNCTIONNAME As String = "FUNCTIONNAME"
		Public Const cANY As String = "ANY"

		Private mStr As String
		Private Sub New(ByVal iStr As String)
			mStr = iStr
		End Sub
		Public Shared scCOLOR As New PARAMTYPE(cCOLOR)
		Public Shared scBOOLEAN As New PARAMTYPE(cBOOLEAN)
		Public Shared scINTEGER As New PARAMTYPE(cINTEGER)
		Public Shared scNUMBER As New PARAMTYPE(cNUMBER)
		Public Shared scTEXT As New PARAMTYPE(cTEXT)         'Text field to enter apriory loosly defined comma separated list

		Public Shared scTECHTEXT As New PARAMTYPE(cTECHTEXT)

		Public Shared scTECHNAME As New PARAMTYPE(cTECHNAME)
		Public Shared scTECHMASK As New PARAMTYPE(cTECHMASK)

		Public Shared scMCTECHTEXT As New PARAMTYPE(cMCTECHTEXT)

		Public Shared scRAW As New PARAMTYPE(cRAW)           'RAW Text containing arbitrary characters but no markupcharacters XML.Encode to be used 
		Public Shared scOPAQUEXML As New PARAMTYPE(cOPAQUEXML) ' Arbitrary XML conten 
		Public Shared scNONE As New PARAMTYPE(cNONE)               ' set by the user directly as an attribute, not part of the PS
		Public Shared scCOMMAND As New PARAMTYPE(cCOMMAND)  'Command to executed directly
		Public Shared scURN As New PARAMTYPE(cURN)     'URL allowing to access a WADT in the system  
		Public Shared scURL As New PARAMTYPE(cURL)     'URL not necessaruly accessible inside the system 
		Public Shared scHIDDEN As New PARAMTYPE(cHIDDEN)  'Paramters which are kept in the system for compatibility 
		''' <summary>
		''' The field is named scDATE and the property ADATE, but both wrap the code "DATE".
		''' </summary>
		Public Shared scDATE As New PARAMTYPE(cADATE)
		Public Shared scESCAPED As New PARAMTYPE(cESCAPED)
		Public Shared scFUNCTIONNAME As New PARAMTYPE(cFUNCTIONNAME)
		Public Shared scANY As New PARAMTYPE(cANY)
		Public Shared ReadOnly Property COLOR As PARAMTYPE
			Get
				Return scCOLOR
			End Get
		End Property

		Public Shared ReadOnly Property [BOOLEAN] As PARAMTYPE
			Get
				Return scBOOLEAN
			End Get
		End Property

		Public Shared ReadOnly Property [INTEGER] As PARAMTYPE
			Get
				Return scINTEGER
			End Get
		End Property

		Public Shared ReadOnly Property NUMBER As PARAMTYPE
			Get
				Return scNUMBER
			End Get
		End Property

		Public Shared ReadOnly Property TEXT As PARAMTYPE
			Get
				Return scTEXT
			End Get
		End Property

		Public Shared ReadOnly Property TECHTEXT As PARAMTYPE
			Get
				Return scTECHTEXT
			End Get
		End Property

		Public Shared ReadOnly Property TECHNAME As PARAMTYPE
			Get
				Return scTECHNAME
			End Get
		End Property

		Public Shared ReadOnly Property TECHMASK As PARAMTYPE
			Get
				Return scTECHMASK
			End Get
		End Property
		Public Shared ReadOnly Property MCTECHTEXT As PARAMTYPE
			Get
				Return scMCTECHTEXT
			End Get
		End Property

		Public Shared ReadOnly Property RAW As PARAMTYPE
			Get
				Return scRAW
			End Get
		End Property

		Public Shared ReadOnly Property OPAQUEXML As PARAMTYPE
			Get
				Return scOPAQUEXML
			End Get
		End Property

		Public Shared ReadOnly Property NONE As PARAMTYPE
			Get
				Return scNONE
			End Get
		End Property

		Public Shared ReadOnly Property COMMAND As PARAMTYPE
			Get
				Return scCOMMAND
			End Get
		End Property

		Public Shared ReadOnly Property URN As PARAMTYPE
			Get
				Return scURN
			End Get
		End Property

		Public Shared ReadOnly Property URL As PARAMTYPE
			Get
				Return scURL
			End Get
		End Property

		Public Shared ReadOnly Property HIDDEN As PARAMTYPE
			Get
				Return scHIDDEN
			End Get
		End Property

		Public Shared ReadOnly Property ADATE As PARAMTYPE
			Get
				Return scDATE
			End Get
		End Property

		Public Shared ReadOnly Property ESCAPED As PARAMTYPE
			Get
				Return scESCAPED
			End Get
		End Property

		Public Shared ReadOnly Property FUNCTIONNAME As PARAMTYPE
			Get
				Return scFUNCTIONNAME
			End Get
		End Property

		Public Shared ReadOnly Property ANY As PARAMTYPE
			Get
				Return scANY
			End Get
		End Property

		Public Overrides Function ToString() As String
			Return mStr
		End Function

		''' <summary>
		''' Several input codes can map to one type: both "TSBO" and "BOOL" give BOOLEAN, and both
		''' "INT" and "INTEGER" give INTEGER. Because of this, ToString does not always round-trip;
		''' "INTEGER" comes back as "INT". Unknown codes are logged and the function returns
		''' Nothing.
		''' </summary>
		Public Shared Function fromString(ByVal iStr As String) As PARAMTYPE
			Select Case iStr
				Case cNONE
					Return NONE
				Case cMCTECHTEXT
					Return MCTECHTEXT
				Case cTECHTEXT
					Return TECHTEXT
				Case cTECHNAME
					Return TECHNAME
				Case cOPAQUEXML
					Return OPAQUEXML
				Case cRAW
					Return RAW
				Case cCOLOR
					Return COLOR
				Case "TSBO" '?
					Return [BOOLEAN]
				Case cBOOLEAN
					Return [BOOLEAN]
				Case cINTEGER, "INTEGER" '?
					Return [INTEGER]
				Case cHIDDEN
					Return HIDDEN
				Case cURL
					Return URL
				Case cURN
					Return URN
				Case cCOMMAND
					Return COMMAND
				Case cTEXT
					Return TEXT
				Case cTECHMASK
					Return TECHMASK
				Case cADATE
					Return ADATE
				Case cNUMBER
					Return NUMBER
				Case cESCAPED
					Return ESCAPED
				Case cANY
					Return ANY
				Case cFUNCTIONNAME
					Return FUNCTIONNAME
				Case Else
					Log.Debug.Fail("Unknown PARAMTYPE[" & iStr & "]", "")
			End Select
		End Function

	End Class

#End Region

#Region "PARAM value helpers"
	''' <summary>
	''' Writes the edited value into the value attribute of the XML node behind a control. Nothing
	''' happens when the Tag or the instance's Node is Nothing. The cast on the check line sits
	''' outside the Try, so the Tag is expected to hold a WADcParameterInstance.
	''' </summary>
	Public Shared Sub SetTagNode(ByVal iControl As Windows.Forms.Control, ByVal iValue As String, ByVal iIndetermined As Boolean)
		'get doc from calling control
		If (iControl.Tag IsNot Nothing) Then
			If (CType(iControl.Tag, WADcParameterInstance).Node() IsNot Nothing) Then
				Try
					' In the indeterminate case iValue is ignored and the cNOVALUE marker is
					' stored instead, so later readers can tell "no value chosen" apart from an
					' empty string.
					If iIndetermined Then
						CType(iControl.Tag, WADcParameterInstance).Node().SetAttribute("value", cNOVALUE)
					Else
						CType(iControl.Tag, WADcParameterInstance).Node().SetAttribute("value", iValue)
					End If
				Catch ex As Exception
					' Builds a label for the log message. It first tries the Tag as an XmlElement,
					' then as a parameter instance's label text. Each failed attempt is swallowed,
					' so the exception is always logged, with "<undefined>" as the fallback label.
					Dim txt As String = "<undefined>"
					Try
						txt = CType(iControl.Tag, XmlElement).Name & " (Xml)"
					Catch inex As Exception
						Try
							txt = CType(iControl.Tag, WADcParameterInstance).LabelText() & " (PAR)"
						Catch ex222 As Exception
						End Try
					End Try
					Log.Trace.Exception(ex, "Tag '" & txt & "' has no attribute 'value' and cannot be actualized")
					Log.Debug.Exception("$Bad Tag ? ", ex)
				End Try
			End If
		End If
	End Sub
#End Region

End Class

''' <summary>
''' Exception type that carries only a message; nothing in this class throws it.
''' </summary>
Public Class ParameterSetResizeException
	Inherits Exception

	Public Sub New(ByVal msg As String)
		MyBase.New(msg)
	End Sub

End Class
