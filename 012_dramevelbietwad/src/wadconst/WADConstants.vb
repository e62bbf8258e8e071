Option Strict On

Namespace wadconst

    ''' <summary>
    ''' Names and codes of the metadata and template XML: parameter categories and types, value help (F4) types,
    ''' element and attribute names, and the namespaces they live in.
    ''' </summary>
    Public Module WADConstants
        ''' <summary>
        ''' Public Const values are copied into every assembly compiled against them, so a changed
        ''' value here reaches other assemblies only after they are rebuilt.
        ''' </summary>
        Public Const C_USER_INFO_NODATA As String = "No information provided"

        ' parameter categories (PSParameterSet.PARAMCAT codes)
        Public Const C_PARAMCAT_ATOMIC As String = "AT"
        ''' <summary>
        ''' This code starts with the digit one followed by the letter O, not the number ten, and
        ''' whole-string comparisons must use it exactly as written.
        ''' </summary>
        Public Const C_PARAMCAT_CHOICE As String = "1O"
        Public Const C_PARAMCAT_COMPOSITE As String = "CO"
        Public Const C_PARAMCAT_ORDEREDLIST As String = "OL"
        Public Const C_PARAMCAT_UNORDEREDLIST As String = "UL"

        ' parameter types
        Public Const C_PARAMTYPE_ANY As String = "ANY"
        Public Const C_PARAMTYPE_BOOL As String = "BOOL"
        Public Const C_PARAMTYPE_CHOICE As String = "CHOICE"
        Public Const C_PARAMTYPE_COLOR As String = "COLOR"
        Public Const C_PARAMTYPE_COMMAND As String = "COMMAND"
        Public Const C_PARAMTYPE_DATE As String = "DATE"
        Public Const C_PARAMTYPE_DECIMAL As String = "DECIMAL"
        Public Const C_PARAMTYPE_ESCAPED As String = "ESCAPED"
        Public Const C_PARAMTYPE_HIDDEN As String = "HIDDEN"
        ''' <summary>
        ''' Type codes are compared as whole strings, so INT and INTEGER are separate codes, as are
        ''' NUMBER and DECIMAL, and neither of a pair matches the other.
        ''' </summary>
        Public Const C_PARAMTYPE_INT As String = "INT"
        Public Const C_PARAMTYPE_INTEGER As String = "INTEGER"
        Public Const C_PARAMTYPE_MCTECHTEXT As String = "MCTECHTEXT"
        Public Const C_PARAMTYPE_NONE As String = "NONE"
        Public Const C_PARAMTYPE_NUMBER As String = "NUMBER"
        Public Const C_PARAMTYPE_OPAQUEXML As String = "OPAQUEXML"
        Public Const C_PARAMTYPE_RAW As String = "RAW"
        Public Const C_PARAMTYPE_TECHMASK As String = "TECHMASK"
        Public Const C_PARAMTYPE_TECHNAME As String = "TECHNAME"
        Public Const C_PARAMTYPE_TECHTEXT As String = "TECHTEXT"
        Public Const C_PARAMTYPE_TEXT As String = "TEXT"
        Public Const C_PARAMTYPE_URN As String = "URN"

        ' value help types (PSParameterSet.F4TYPE codes)
        Public Const C_PARAM_F4TYPE_CC As String = "CC"
        ''' <summary>
        ''' CMD is the only three-letter value help code, and only a whole-string comparison tells
        ''' it apart from CM.
        ''' </summary>
        Public Const C_PARAM_F4TYPE_CD As String = "CD"
        Public Const C_PARAM_F4TYPE_CM As String = "CM"
        Public Const C_PARAM_F4TYPE_CMD As String = "CMD"
        Public Const C_PARAM_F4TYPE_CO As String = "CO"
        Public Const C_PARAM_F4TYPE_DP As String = "DP"
        Public Const C_PARAM_F4TYPE_DQ As String = "DQ"
        Public Const C_PARAM_F4TYPE_DS As String = "DS"
        Public Const C_PARAM_F4TYPE_ET As String = "ET"
        Public Const C_PARAM_F4TYPE_F4 As String = "F4"
        Public Const C_PARAM_F4TYPE_FN As String = "FN"
        Public Const C_PARAM_F4TYPE_HI As String = "HI"
        Public Const C_PARAM_F4TYPE_IN As String = "IN"
        Public Const C_PARAM_F4TYPE_LI As String = "LI"
        Public Const C_PARAM_F4TYPE_MC As String = "MC"
        Public Const C_PARAM_F4TYPE_OD As String = "OD"
        Public Const C_PARAM_F4TYPE_RC As String = "RC"

        Public Const C_PARAM_RWIPURGE_X As String = "X"

        ' template XML
        Public Const C_NSURI_BI As String = BINamespaceManager.xmlns_bi
        ''' <summary>
        ''' Both constants hold the same local name, so code may compare against either one; a
        ''' change to one must be repeated in the other.
        ''' </summary>
        Public Const C_IXML_ELM_PARAM As String = "param"
        Public Const C_IXML_ELM_X_PARAM As String = "param"
        Public Const C_IXML_ELM_X_ITEM As String = "item"
        ''' <summary>
        ''' Despite the ATTR in their names, these hold element local names that match the command
        ''' and data provider elements isBIElement tests for in WADsBIXDoc.
        ''' </summary>
        Public Const C_IXML_ATTR_X_COMMAND As String = "command"
        Public Const C_IXML_ATTR_X_PROVIDER As String = "data_provider"
        Public Const C_IXML_ATTR_X_NAME As String = "name"
        Public Const C_IXML_ATTR_X_TYPE As String = "type"
        Public Const C_IXML_ATTR_X_VALUE As String = "value"

        ' item data of the chart mapping
        Public Const C_ITYP_CM As String = "CHART_MAPPING"
        ''' <summary>
        ''' A Const accepts only a constant expression, so these item data types must themselves be
        ''' compile-time constants.
        ''' </summary>
        Public Const C_IDXT_XMP As String = WADcMetadata.ItemDataType.XMP
        Public Const C_IDXT_XSD As String = WADcMetadata.ItemDataType.XSD
        ''' <summary>
        ''' The chart mapping namespace and its prefix form one pair, like the prefix and namespace
        ''' that setParameterXMLContent takes, so keep them in step.
        ''' </summary>
        Public Const C_CHART_NS_MAPPING As String = BINamespaceManager.xmlns_cm
        Public Const C_CHART_NSP_MAPPING As String = BINamespaceManager.Prefixes.CHART_MAPPING

        ' size parameters of items
        Public Const CBI_PARAM_COMP_WIDTH As String = "WIDTH"
        Public Const CBI_PARAM_COMP_HEIGHT As String = "HEIGHT"

        ''' <summary>Makes the XML declaration of a serialized document name UTF-8 (the text is no longer UTF-16 bytes).</summary>
        Public Function ForceUTF8EncodingDeclarationinXML(ByVal iXML As String) As String
            ' Nothing is returned unchanged and never reaches Regex.Replace.
            If iXML Is Nothing Then Return Nothing
            ' Only a declaration at the start of the text, after optional whitespace, is changed:
            ' group 1 keeps everything up to the quote, then the value is replaced, so
            ' encoding='utf-16' becomes encoding='utf-8'; text without a declaration or an
            ' encoding attribute comes back unchanged.
            Return System.Text.RegularExpressions.Regex.Replace(iXML, "^(\s*<\?xml[^>]*encoding\s*=\s*[""'])[^""']*", "$1utf-8")
        End Function
    End Module

End Namespace
