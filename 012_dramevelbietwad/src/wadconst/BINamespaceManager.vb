' Builds one XmlNamespaceManager in the shared constructor, mapping short prefixes to the fixed
' namespace URIs declared here, so XPath queries can use prefixes such as bi:, h: or cc:. The same
' constructor installs DisplayText as the BExTextServices display hook, so that hook exists only
' after this class's shared constructor has run. DisplayText formats a key and its text according
' to the current display mode. standardnmsdeclaration builds its attribute string once and caches
' it.
Imports System.Xml
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl

Namespace wadconst

Public Class BINamespaceManager

#Region "first time setup"
    ''' <summary>
    ''' Public and shared, so every caller resolves prefixes against the same table, and replacing
    ''' it changes lookups for all of them.
    ''' </summary>
    Public Shared xmlnsmgr As XmlNamespaceManager

    Public Const xmlns_bi = "http://xml.sap.com/2005/01/bi/wad/bisp"
    Public Const xmlns_jsp = "http://java.sun.com/JSP/Page"
    Public Const xmlns_ri = "http://bi.sap.com/bi/ri"
    Public Const xmlns_html = "http://www.w3.org/TR/REC-html40"
    Public Const xmlns_twiz = "http://xml.sap.com/2005/01/bi/wad/dialogpath"
    Public Const xmlns_metadatainternal1 = "http://xml.sap.com/2005/01/bi/wad/metadata/internal1"
    Public Const xmlns_cc = "http://xml.sap.com/2005/01/graphics/chartengine/cu"
    Public Const xmlns_cm = "http://bi.sap.com/2005/01/bi/wad/chart/mapping"
    ''' <summary>
    ''' Same URI as xmlns_bi, so the prefixes bi, BE and B registered below all resolve to one
    ''' namespace.
    ''' </summary>
    Public Const xmlns_be = "http://xml.sap.com/2005/01/bi/wad/bisp"
    Public Const xmlns_b = "http://xml.sap.com/2005/01/bi/wad/bisp"

    Public Const cPrefix = "http://xml.sap.com/2005/"

    Shared Sub New()
        xmlnsmgr = New XmlNamespaceManager(New NameTable)
        xmlnsmgr.AddNamespace("bi", BINamespaceManager.xmlns_bi)
        xmlnsmgr.AddNamespace("h", BINamespaceManager.xmlns_html)
        xmlnsmgr.AddNamespace("jsp", BINamespaceManager.xmlns_jsp)
        xmlnsmgr.AddNamespace("tw", BINamespaceManager.xmlns_twiz)
        xmlnsmgr.AddNamespace("cc", BINamespaceManager.xmlns_cc)
        xmlnsmgr.AddNamespace("cm", BINamespaceManager.xmlns_cm)
        xmlnsmgr.AddNamespace("m", BINamespaceManager.xmlns_metadatainternal1)
        xmlnsmgr.AddNamespace("BE", BINamespaceManager.xmlns_be)
        xmlnsmgr.AddNamespace("B", BINamespaceManager.xmlns_b)

        'this initializes the delegation for use of the BExTextServices.Text function in any BEx or WAD context
        BExTextServices.hookDisplayText = New BExTextServices.DelegDisplayText(AddressOf DisplayText)
    End Sub
#End Region

    ''' <summary>
    ''' Plain string comparison. Because xmlns_be equals xmlns_bi, the bi URI also returns True, as
    ''' do the cc and cm URIs; the HTML URI and any other string return False.
    ''' </summary>
    Public Shared Function isKnownNonHTMLNamespace(ByVal iNamespace As String) As Boolean
        'Only Non-HTML Namespaces must be written here
        Return iNamespace = xmlns_be OrElse iNamespace = xmlns_cc OrElse iNamespace = xmlns_cm
    End Function

    Public Class Prefixes
        Public Const CHART_CUSTOMIZING As String = "cc"
        Public Const CHART_MAPPING As String = "cm"
    End Class

    ''' <summary>
    ''' Joins a key and its text according to BExTextServices.DisplayKeyValueMode. For example, with
    ''' key "0001" and text "Sales", mode0 gives "Sales", mode1 "Sales [0001]", mode2 "[0001] Sales"
    ''' and mode4 "[0001]".
    ''' </summary>
    Public Shared Function DisplayText(ByVal iKey As String, ByVal iText As String) As String

        Dim displmode As BExTextServices.EnumDisplayKeyValueMode = BExTextServices.DisplayKeyValueMode

        ' The %NV% and %NM% markers are handled identically below: in modes 0, 1 and 2 the key is
        ' dropped and only iText is returned.
        If iKey = "%NV%" Then
            'if %NV% in text is used, then only value will be displayed 
            iKey = ""

            Select Case displmode
                Case BExTextServices.EnumDisplayKeyValueMode.mode0
                    Return iText
                Case BExTextServices.EnumDisplayKeyValueMode.mode1
                    Return iText
                Case BExTextServices.EnumDisplayKeyValueMode.mode2
                    Return iText
                Case BExTextServices.EnumDisplayKeyValueMode.mode4
                    Return "[" & iKey & "]"
            End Select
            ' Reached only for a mode not listed above; after the trace failure, execution
            ' continues into the general Select with the cleared key.
            Log.Trace.Fail("Unknown DisplayMode !", "")
        End If

        If iKey = "%NM%" Then
            'if %NM% in text is used, then only the Value will be displayed
            iKey = ""

            Select Case displmode
                Case BExTextServices.EnumDisplayKeyValueMode.mode0
                    Return iText
                Case BExTextServices.EnumDisplayKeyValueMode.mode1
                    Return iText
                Case BExTextServices.EnumDisplayKeyValueMode.mode2
                    Return iText
                Case BExTextServices.EnumDisplayKeyValueMode.mode4
                    Return "[" & iKey & "]"
            End Select
            Log.Trace.Fail("Unknown DisplayMode !", "")
        End If

        Select Case displmode
            Case BExTextServices.EnumDisplayKeyValueMode.mode0
                Return iText
            Case BExTextServices.EnumDisplayKeyValueMode.mode1
                Return iText & " [" & iKey & "]"
            Case BExTextServices.EnumDisplayKeyValueMode.mode2
                Return "[" & iKey & "] " & iText
            Case BExTextServices.EnumDisplayKeyValueMode.mode4
                Return "[" & iKey & "]"
            ' If the trace failure returns, the function ends without a Return statement and
            ' yields Nothing.
            Case Else
                Log.Trace.Fail("Unknown DisplayMode !", "")
        End Select

    End Function

    Private Shared sstd As String
    ''' <summary>
    ''' Gets the string (to be used by templateruntime classes) for the two-standard namespaces,
    ''' without the scripting tags (like &lt;template&gt;)
    ''' </summary>
    Public Shared ReadOnly Property standardnmsdeclaration() As String
        Get
            ' In Visual Basic a Nothing string compares equal to String.Empty, so the first read
            ' builds the string and later reads reuse the cached value.
            If sstd = String.Empty Then
                ' Declares bi for the bi namespace and makes the HTML URI the default namespace.
                sstd = "xmlns:bi=""" & xmlns_bi & """ xmlns=""" & xmlns_html & """"
            End If
            Return sstd
        End Get
    End Property

End Class

End Namespace
