Option Strict On
Option Explicit On

Imports System.Xml
Imports dramevel.bi.et.wad.wadconst
Imports dramevel.bi.et.wad.WADServices
Imports dramevel.bi.et.common.appl
''' when ic changes are written, the changecardPrefs parameters are merged with the ones from the external components.
''' If both are filled, cdprefs parameters get the priortiy to show the preview in case of only changecard changes on the UI., Then merge is required for table name extraction.
''' Else if any of the changecard parameter is not there (undefined), the external component parametrs gets the priority
' If neither of the parameters are there or both are empty, then CDPrefs are written in the changecard
''' This UseCase: if one of the compoents either chart or changecard is not refreshed and therefore the paramters from the other component can be empty. 
''' In such case, the merged value will be the non empty value for previews and changecard UI.'
''' <example>
''' If External component : CHart: TITLE=myTitle and Changecard: TITLE="" : Merged value is myTitle
''' If component : TITLE is missing in either of the component document : there component gets precdence, even if its value is specified as blank in the other component: MErged is the non-missing value
''' If component : TITLE is blank or missing in both component documents : MErged value is blank
''' </example>
''' If the component docs are not refreshed and not ic changes are saved, merge is not done since the defaults values are coming from the storage services and were written when only cdprefs were there meaning both chart and changcard are the same.
Public Class WADChartParameterMerger

    ' String array for combining chart lib paramter values and chart lib paramter values - 1dim: pardefs, 2nd dim: chart, changecard; 3rd dim:  merged value
    Dim rectArray(15, 3) As String
    Dim mItemTagNode, mLibItemTagNode As XmlElement

    ''' <summary>sets the item tag nodes so that the values can be read for merging</summary>
    ''' 
    ''' <param name="mLibItemTagNode">lib node</param>
    ''' <param name="mItemTagNode">components document node</param>
    '''
    Sub New(ByRef mItemTagNode As XmlElement, ByRef mLibItemTagNode As XmlElement)
        Me.mItemTagNode = mItemTagNode
        Me.mLibItemTagNode = mLibItemTagNode

        ' Init rectArray
        init("TITLE", False, Nothing)
        init("SUBTITLE", False, Nothing)
        init("TITLE_VALUE_AXIS", False, Nothing)
        init("UNIT_VALUE_AXIS", False, Nothing)
        init("TITLE_CATEGORY_AXIS", False, Nothing)
        init("UNIT_CATEGORY_AXIS", False, Nothing)
        init("TITLE_SEC_VALUE_AXIS", False, Nothing)
        init("UNIT_SEC_VALUE_AXIS", False, Nothing)
        init("TITLE_SEC_CATEGORY_AXIS", False, Nothing)
        init("UNIT_SEC_CATEGORY_AXIS", False, Nothing)
        init("CHART_TYPE", False, Nothing)
        init("TITLE_LEGEND", False, Nothing)
        init("LEGEND_POSITION", False, Nothing)
        init("LEGEND_VISIBLE", False, Nothing)
        init("LEGEND_ONLY", False, Nothing)
        init("LEGEND_ALIGNMENT", False, Nothing)

    End Sub

    ''' <summary>inits the parameter rect array so that the values can be read for merging</summary>
    ''' 
    ''' <param name="iAttrName">parameter name</param>
    ''' <param name="bool">controls whether the nodes are parsed to find the node value</param>
    ''' <param name="cdValue"> value to set cd value in rectarray</param>
    ''' 
    ''' 
    Sub init(ByVal iAttrName As String, ByVal bool As Boolean, ByVal cdValue As String)
        ' Row numbers here must match those in getCdParameter and getResultParameter. An unknown
        ' name only logs and leaves the array unchanged.
        Select Case iAttrName

            Case "TITLE"
                initParameter(iAttrName, bool, cdValue, 0)

            Case "SUBTITLE"
                initParameter(iAttrName, bool, cdValue, 1)

            Case "TITLE_VALUE_AXIS"
                initParameter(iAttrName, bool, cdValue, 2)

            Case "UNIT_VALUE_AXIS"
                initParameter(iAttrName, bool, cdValue, 3)

            Case "TITLE_CATEGORY_AXIS"
                initParameter(iAttrName, bool, cdValue, 4)

            Case "UNIT_CATEGORY_AXIS"
                initParameter(iAttrName, bool, cdValue, 5)

            Case "TITLE_SEC_VALUE_AXIS"
                initParameter(iAttrName, bool, cdValue, 6)

            Case "UNIT_SEC_VALUE_AXIS"
                initParameter(iAttrName, bool, cdValue, 7)

            Case "TITLE_SEC_CATEGORY_AXIS"
                initParameter(iAttrName, bool, cdValue, 8)

            Case "UNIT_SEC_CATEGORY_AXIS"
                initParameter(iAttrName, bool, cdValue, 9)

            Case "CHART_TYPE"
                initParameter(iAttrName, bool, cdValue, 10)

            Case "TITLE_LEGEND"
                initParameter(iAttrName, bool, cdValue, 11)

            Case "LEGEND_POSITION"
                initParameter(iAttrName, bool, cdValue, 12)

            Case "LEGEND_VISIBLE"
                initParameter(iAttrName, bool, cdValue, 13)

            Case "LEGEND_ONLY"
                initParameter(iAttrName, bool, cdValue, 14)

            Case "LEGEND_ALIGNMENT"
                initParameter(iAttrName, bool, cdValue, 15)

            Case Else
                Log.Trace.Fail("else", "")

        End Select

    End Sub
    ''' <summary>
    ''' Column 0 holds the value read from mItemTagNode, column 1 the value from mLibItemTagNode,
    ''' column 2 the cd value and column 3 the merged value. The row number comes from init.
    ''' </summary>
    Sub initParameter(ByVal iAttrName As String, ByVal bool As Boolean, ByVal cdValue As String, ByVal row As Short)

        ' With bool True, only the cd column is written and the XML is not read again, so columns
        ' 0 and 1 keep what the constructor read.
        If (bool) Then
            rectArray(row, 2) = cdValue
            Exit Sub
        End If


        ' Without an item tag node, column 0 stays Nothing for every row, so every parameter
        ' counts as missing there.
        If (Not mItemTagNode Is Nothing) Then
            Dim itemNode As XmlElement = CType(mItemTagNode.SelectSingleNode("bi:param[@name='" + iAttrName + "']", BINamespaceManager.xmlnsmgr), XmlElement)
            initAttributes(itemNode, iAttrName, row, 0)
        End If

        ' get checklib values
        If (Not mLibItemTagNode Is Nothing) Then
            Dim LibItemNode As XmlElement = CType(mLibItemTagNode.SelectSingleNode("bi:param[@name='" + iAttrName + "']", BINamespaceManager.xmlnsmgr), XmlElement)
            initAttributes(LibItemNode, iAttrName, row, 1)
        End If

    End Sub

    Sub initAttributes(ByRef itemNode As XmlElement, ByVal iAttrName As String, ByVal row As Integer, ByVal position As Integer)
        ' A parameter absent from the document leaves the column Nothing, which mergeParameters
        ' treats differently from an empty value.
        If (itemNode Is Nothing) Then
            Exit Sub
        End If

        Dim ipt As XmlNode

        ' Only the first child is read, and it is cast to an element. A param without children is
        ' read as a plain value instead.
        If (itemNode.HasChildNodes) Then
            ipt = itemNode.FirstChild
            ' GetAttribute returns "" for an absent attribute, so the Equals("") tests below check
            ' for presence. Program with key wins over localkey, which wins over bextextkey. If
            ' none is set, the column stays Nothing even though the node exists. Example:
            ' program=P, key=K, text=T gives "@program=P@key=K@text=T".
            Dim program As String = CType(ipt, XmlElement).GetAttribute("program")
            Dim key As String = CType(ipt, XmlElement).GetAttribute("key")
            Dim text As String = CType(ipt, XmlElement).GetAttribute("text")
            Dim localKey As String = CType(ipt, XmlElement).GetAttribute("localkey")
            Dim bexTextkey As String = CType(ipt, XmlElement).GetAttribute("bextextkey")


            ' resolved text parameter is of form  @program=xx@key=yyy@text=zzzz 
            ' resolved parameters is of form @localkey=abc@text=zzzz
            'bextextkey for bexPar
            If (Not program.Equals("") And Not key.Equals("")) Then
                If (Not text.Equals("")) Then
                    rectArray(row, position) = "@program=" & program & "@key=" & key & "@text=" & text
                Else
                    rectArray(row, position) = "@program=" & program & "@key=" & key
                End If
            ElseIf (Not localKey.Equals("")) Then
                If (Not text.Equals("")) Then
                    rectArray(row, position) = "@localkey=" & localKey & "@text=" & text
                Else
                    rectArray(row, position) = "@localkey=" & localKey
                End If

            ElseIf (Not bexTextkey.Equals("")) Then
                If Not text.Equals("") Then
                    rectArray(row, position) = "@bextextkey=" & bexTextkey & "@text=" & text
                Else
                    rectArray(row, position) = "@bextextkey=" & bexTextkey
                End If
            End If
        Else
            rectArray(row, position) = WADsBIXDoc.Simple.getParameterValueOrDefault(itemNode, iAttrName, "%NV%")
        End If


    End Sub
    ''' merges the parameters in the array rectArray
    ''' 
    Sub mergeParameters(ByVal bool As Boolean)

        Dim i As Integer

        ' The merged column only ever receives the cd value from column 2 or Nothing. Columns 0
        ' and 1 only decide which of the two is used; their own values are never copied into it.
        For i = 0 To rectArray.GetLength(0) - 1

            ' Before merging, every row must have a non-Nothing cd value in column 2, set through
            ' init(name, True, value), because Equals is called on it in three of the four
            ' branches.
            If (rectArray(i, 0) Is Nothing And rectArray(i, 1) Is Nothing) Then

                If (Not rectArray(i, 2).Equals("")) Then
                    rectArray(i, 3) = rectArray(i, 2)
                Else
                    ' Column 0 is Nothing in this branch, so an empty cd value yields Nothing, not
                    ' "".
                    rectArray(i, 3) = rectArray(i, 0)
                End If

            ElseIf (rectArray(i, 0) Is Nothing And Not rectArray(i, 1) Is Nothing) Then

                ' When only the lib has the value, a cd value equal to it or empty gives Nothing;
                ' only a differing cd value is kept. Example: lib TITLE="A" with cd "A" gives
                ' Nothing, with cd "B" gives "B".
                If (rectArray(i, 1).Equals(rectArray(i, 2)) Or rectArray(i, 2).Equals("")) Then

                    rectArray(i, 3) = rectArray(i, 0)
                Else
                    rectArray(i, 3) = rectArray(i, 2)
                End If

            ElseIf (Not rectArray(i, 0) Is Nothing And rectArray(i, 1) Is Nothing) Then
                ' An empty cd value also yields Nothing when only the item document has the
                ' parameter.
                If (rectArray(i, 2).Equals("")) Then

                    rectArray(i, 3) = Nothing

                Else
                    rectArray(i, 3) = rectArray(i, 2)
                End If

            Else

                ' Both documents have the parameter, so the cd value is taken even when it is
                ' empty.
                rectArray(i, 3) = rectArray(i, 2)

            End If
        Next i

    End Sub
    ''' <summary>
    ''' Parses the cdprefs parameters from the changecard
    ''' </summary>
    '''<param name="iAttrName">Parameter name for which value is being fetched</param>
    ''' <returns>value of chartparameter string</returns>
    '''
    Function getCdParameter(ByVal iAttrName As String) As String

        Dim strCdPar As String = Nothing

        Select Case iAttrName

            Case "TITLE"
                strCdPar = getValue(0)

            Case "SUBTITLE"
                strCdPar = getValue(1)

            Case "TITLE_VALUE_AXIS"
                strCdPar = getValue(2)

            Case "UNIT_VALUE_AXIS"
                strCdPar = getValue(3)

            Case "TITLE_CATEGORY_AXIS"
                strCdPar = getValue(4)

            Case "UNIT_CATEGORY_AXIS"
                strCdPar = getValue(5)

            Case "TITLE_SEC_VALUE_AXIS"
                strCdPar = getValue(6)

            Case "UNIT_SEC_VALUE_AXIS"
                strCdPar = getValue(7)

            Case "TITLE_SEC_CATEGORY_AXIS"
                strCdPar = getValue(8)

            Case "UNIT_SEC_CATEGORY_AXIS"
                strCdPar = getValue(9)

            Case "CHART_TYPE"
                strCdPar = getValue(10)

            Case "TITLE_LEGEND"
                strCdPar = getValue(11)

            Case "LEGEND_POSITION"
                strCdPar = getValue(12)

            Case "LEGEND_VISIBLE"
                strCdPar = getValue(13)

            Case "LEGEND_ONLY"
                strCdPar = getValue(14)

            Case "LEGEND_ALIGNMENT"
                strCdPar = getValue(15)

            Case Else
                Log.Trace.Fail("else", "")

        End Select

        Return strCdPar

    End Function
    Function getValue(ByVal row As Integer) As String

        Dim value As String = Nothing

        ' The item document wins over the lib when both are set; the result is Nothing when
        ' neither has the parameter.
        If (rectArray(row, 0) Is Nothing And Not rectArray(row, 1) Is Nothing) Then
            value = rectArray(row, 1)
        ElseIf (Not rectArray(row, 0) Is Nothing) Then
            value = rectArray(row, 0)
        End If

        Return value

    End Function
    ''' <summary>
    ''' Parses the merged parmeter value from the array rectArray 
    ''' </summary>
    '''<param name="iAttrName">Parameter name for which merged value is being fetched</param>
    ''' <returns>merged value from rectArray</returns>
    ''' 
    Function getResultParameter(ByVal iAttrname As String) As String

        ' This stays Nothing for an unknown name, and for every name until mergeParameters has
        ' run.
        Dim strResult As String = Nothing

        Select Case iAttrname

            Case "TITLE"
                strResult = rectArray(0, 3)

            Case "SUBTITLE"
                strResult = rectArray(1, 3)

            Case "TITLE_VALUE_AXIS"
                strResult = rectArray(2, 3)

            Case "UNIT_VALUE_AXIS"
                strResult = rectArray(3, 3)

            Case "TITLE_CATEGORY_AXIS"
                strResult = rectArray(4, 3)

            Case "UNIT_CATEGORY_AXIS"
                strResult = rectArray(5, 3)

            Case "TITLE_SEC_VALUE_AXIS"
                strResult = rectArray(6, 3)

            Case "UNIT_SEC_VALUE_AXIS"
                strResult = rectArray(7, 3)

            Case "TITLE_SEC_CATEGORY_AXIS"
                strResult = rectArray(8, 3)

            Case "UNIT_SEC_CATEGORY_AXIS"
                strResult = rectArray(9, 3)

            Case "CHART_TYPE"
                strResult = rectArray(10, 3)

            Case "TITLE_LEGEND"
                strResult = rectArray(11, 3)

            Case "LEGEND_POSITION"
                strResult = rectArray(12, 3)

            Case "LEGEND_VISIBLE"
                strResult = rectArray(13, 3)

            Case "LEGEND_ONLY"
                strResult = rectArray(14, 3)

            Case "LEGEND_ALIGNMENT"
                strResult = rectArray(15, 3)

            Case Else
                Log.Trace.Fail("else", "")

        End Select

        Return strResult

    End Function

End Class
