' Converts chart text references between a serialized string form and bi:text child elements of an
' XML item node, and translates chart type and legend position values between WAD codes and chart
' designer names. A reference string such as "@program=P@key=K@text=T" goes through getTokens,
' which picks one of three parsers and returns a kind-tagged string array. insert and update take
' that same array layout to create or rewrite the bi:text element, and editTextNode handles its
' text attribute. The converters take their value ByRef and overwrite it in place, mapping the
' "%NV%" marker to Nothing and back. All members are Shared and keep no state.
Option Explicit On

Imports System.Xml
Imports dramevel.bi.et.common.appl.Log

Public Class WADChartUtilities

    ''' <summary>
    ''' Appends a new bi:text element to itemNode, built from an array in the layout that getTokens
    ''' returns. For "program", index 1 is the program, 2 the key and 3 the text; for "localkey" and
    ''' "bextextkey", index 1 is the key and 2 the text. It does not look for an existing bi:text
    ''' child, so calling it twice adds two children.
    ''' </summary>
    Public Shared Sub insert(ByRef itemNode As XmlNode, ByVal values() As String)

        Dim program As String
        Dim key As String
        Dim btext As String
        Dim localkey As String
        Dim bextextkey As String

        'create new child node <bi:text>
        Dim itemTextNode As XmlElement = itemNode.OwnerDocument.CreateElement("bi", "text", dramevel.bi.et.wad.wadconst.BINamespaceManager.xmlns_bi)

        'check existing localkey or bextextkey or program in XML and add them in new node <bi:text> where they belong to.
        If values(0).Equals("program") Then
            ' The program form has four slots, so the text sits at index 3 here but at index 2 in
            ' the other two forms.
            program = values(1)
            key = values(2)
            btext = values(3)
            itemTextNode.SetAttribute("program", program)
            itemTextNode.SetAttribute("key", key)
        ElseIf values(0).Equals("localkey") Then
            localkey = values(1)
            btext = values(2)
            itemTextNode.SetAttribute("localkey", localkey)
        ElseIf values(0).Equals("bextextkey") Then
            bextextkey = values(1)
            btext = values(2)
            itemTextNode.SetAttribute("bextextkey", bextextkey)
        End If

        ' The text is written here without the empty check that update applies through
        ' editTextNode.
        itemTextNode.SetAttribute("text", btext)

        itemNode.AppendChild(itemTextNode)

    End Sub

    ''' <summary>
    ''' Rewrites the bi:text element expected as itemNode's first child, using the same array layout
    ''' as insert. Only one kind of reference survives: the requested kind's attributes are set and
    ''' the other two kinds' attributes removed, so switching from localkey to program leaves no
    ''' stale localkey. If the identifying value is empty, the whole bi:text child is removed
    ''' instead. The first child is cast to XmlElement, so it must be an element.
    ''' </summary>
    Public Shared Sub update(ByRef itemNode As XmlNode, ByVal values() As String)

        Dim program As String
        Dim key As String
        Dim btext As String
        Dim localkey As String
        Dim bextextkey As String

        'get the existing node <bi:text>
        Dim itemTextNode As XmlNode = itemNode.FirstChild

        If values(0).Equals("program") Then
            program = values(1)
            key = values(2)
            btext = values(3)
            'add new localkey or bextextkey or program to <bi:text> node and remove others
            If program <> "" OrElse key <> "" Then
                ' The reference is kept if either program or key is non-empty, so program "" with
                ' key "K1" still updates the node and writes program as an empty attribute.
                CType(itemTextNode, XmlElement).SetAttribute("program", program)
                CType(itemTextNode, XmlElement).SetAttribute("key", key)
                CType(itemTextNode, XmlElement).RemoveAttribute("localkey")
                CType(itemTextNode, XmlElement).RemoveAttribute("bextextkey")
                editTextNode(itemTextNode, btext)
            Else
                If program = "" AndAlso key = "" Then
                    ' With both program and key empty, the reference and its text disappear with
                    ' the child, and a later insert is needed to add one again.
                    itemNode.RemoveChild(itemTextNode)
                End If
            End If

        ElseIf values(0).Equals("localkey") Then
            localkey = values(1)
            btext = values(2)
            If localkey <> "" Then
                CType(itemTextNode, XmlElement).SetAttribute("localkey", localkey)
                CType(itemTextNode, XmlElement).RemoveAttribute("program")
                CType(itemTextNode, XmlElement).RemoveAttribute("key")
                CType(itemTextNode, XmlElement).RemoveAttribute("bextextkey")
                editTextNode(itemTextNode, btext)
            Else
                If localkey = "" Then
                    itemNode.RemoveChild(itemTextNode)
                End If
            End If

        ElseIf values(0).Equals("bextextkey") Then
            bextextkey = values(1)
            btext = values(2)
            If bextextkey <> "" Then
                CType(itemTextNode, XmlElement).SetAttribute("bextextkey", bextextkey)
                CType(itemTextNode, XmlElement).RemoveAttribute("program")
                CType(itemTextNode, XmlElement).RemoveAttribute("key")
                CType(itemTextNode, XmlElement).RemoveAttribute("localkey")
                editTextNode(itemTextNode, btext)
            Else
                If bextextkey = "" Then
                    itemNode.RemoveChild(itemTextNode)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the text attribute when textValue holds characters and removes it when textValue is
    ''' Nothing or empty, so this method never leaves an empty text attribute. The node must be an
    ''' XmlElement.
    ''' </summary>
    Public Shared Sub editTextNode(ByRef itemChildNode As XmlNode, ByVal textValue As String)

        If Not textValue Is Nothing Then
            If Not textValue.Equals("") Then
                CType(itemChildNode, XmlElement).SetAttribute("text", textValue)
            Else
                CType(itemChildNode, XmlElement).RemoveAttribute("text")
            End If
        Else
            CType(itemChildNode, XmlElement).RemoveAttribute("text")
        End If

    End Sub

    Public Shared Function getTokens(ByVal iValue As String) As String()

        Dim values() As String
        Dim token() As String
        Dim ivalueStr As String

        ivalueStr = iValue
        ' Splitting happens before any key=value parsing, so an '@' inside a text value cuts it:
        ' "@localkey=L1@text=a@b" gives text "a" and a leftover token "b" that no parser
        ' recognises. Token 0 is whatever precedes the first '@', and every parser skips it.
        token = ivalueStr.Split("@"c)

        If iValue.IndexOf("@program") >= 0 Then
            values = getProgramText(token)
        Else
            If iValue.IndexOf("@localkey") >= 0 Then
                values = getLocalkeyText(token)
            Else
                If iValue.IndexOf("@bextextkey") >= 0 Then
                    values = getBexyText(token)
                End If
            End If
        End If

        Return values

    End Function

    ''' <summary>
    ''' Collects program, key and text from token 1 onward. Unknown names are ignored, and a
    ''' repeated name keeps its last value. Example: tokens {"", "program=P1", "key=K1",
    ''' "text=Sales"} yield {"program", "P1", "K1", "Sales", Nothing}. An absent name stays Nothing
    ''' while "key=" gives an empty string, and update treats both as empty.
    ''' </summary>
    Public Shared Function getProgramText(ByVal token As String()) As String()

        Dim vv() As String
        Dim t As String
        Dim v As String
        Dim program As String
        Dim key As String
        Dim text As String
        ' An upper bound of 4 gives five slots, and index 4 is never filled, so it stays Nothing.
        Dim values(4) As String

        For counter As Integer = 1 To token.Length - 1
            ' A token without '=' gives Nothing as its value. Only the first '=' splits, so
            ' "text=a=b" yields "a=b".
            vv = token(counter).Split(New Char() {"="c}, 2)
            t = vv(0)
            If vv.Length > 1 Then v = vv(1) Else v = Nothing
            If t.Equals("program") Then
                program = v
            Else
                If t.Equals("key") Then
                    key = v
                Else
                    If t.Equals("text") Then
                        text = v
                    End If
                End If
            End If
        Next

        values(0) = "program"
        values(1) = program
        values(2) = key
        values(3) = text

        Return values

    End Function

    Public Shared Function getLocalkeyText(ByVal token As String()) As String()

        Dim vv() As String
        Dim t As String
        Dim v As String
        Dim localkey As String
        Dim text As String
        Dim values(3) As String

        For counter As Integer = 1 To token.Length - 1
            vv = token(counter).Split(New Char() {"="c}, 2)
            t = vv(0)
            If vv.Length > 1 Then v = vv(1) Else v = Nothing
            If t.Equals("localkey") Then
                localkey = v
            Else
                If t.Equals("text") Then
                    text = v
                End If
            End If
        Next

        values(0) = "localkey"
        values(1) = localkey
        values(2) = text

        Return values

    End Function

    ''' <summary>
    ''' Parses the bextextkey form the same way and returns {"bextextkey", bextextkey, text,
    ''' Nothing}. Tokens named "key" or "program" are ignored here.
    ''' </summary>
    Public Shared Function getBexyText(ByVal token As String()) As String()

        Dim vv() As String
        Dim t As String
        Dim v As String
        Dim bextextkey As String
        Dim text As String
        Dim values(3) As String

        For counter As Integer = 1 To token.Length - 1
            vv = token(counter).Split(New Char() {"="c}, 2)
            t = vv(0)
            If vv.Length > 1 Then v = vv(1) Else v = Nothing
            If t.Equals("bextextkey") Then
                bextextkey = v
            Else
                If t.Equals("text") Then
                    text = v
                End If
            End If
        Next

        values(0) = "bextextkey"
        values(1) = bextextkey
        values(2) = text

        Return values

    End Function

    ''' <summary>
    ''' Maps a WAD chart type code to the chart designer name by overwriting ivalue. Matching goes
    ''' through ToUpper, so "stackedbars" and "STACKEDBARS" both become "StackedBars", and ivalue
    ''' must not be Nothing because ToUpper is called on it. "%NV%" becomes Nothing. For an unknown
    ''' code, Trace.Fail reports it and ivalue is left as passed.
    ''' </summary>
    Public Shared Sub ConvertCharttypeFromWAD2ChartDesigner(ByRef ivalue As String)
        Select Case ivalue.ToUpper
            Case "LINES"
                ivalue = "Lines"
            Case "STACKEDLINES"
                ivalue = "StackedLines"
            Case "PROFILES"
                ivalue = "Profiles"
            Case "STACKEDPROFILES"
                ivalue = "StackedProfiles"
            Case "BARS"
                ivalue = "Bars"
            Case "STACKEDBARS"
                ivalue = "StackedBars"
            Case "COLUMNS"
                ivalue = "Columns"
            Case "STACKEDCOLUMNS"
                ivalue = "StackedColumns"
            Case "AREA"
                ivalue = "Area"
            Case "STACKEDAREA"
                ivalue = "StackedArea"
            Case "PROFILEAREA"
                ivalue = "ProfileArea"
            Case "STACKEDPROFILEAREA"
                ivalue = "StackedProfileArea"
            Case "PIE"
                ivalue = "Pie"
            Case "DOUGHNUT"
                ivalue = "Doughnut"
            Case "SPLITPIE"
                ivalue = "SplitPie"
            Case "POLAR"
                ivalue = "Polar"
            Case "RADAR"
                ivalue = "Radar"
            Case "STACKEDRADAR"
                ivalue = "StackedRadar"
            Case "SCATTER"
                ivalue = "Scatter"
            Case "TIMESCATTER"
                ivalue = "TimeScatter"
            Case "SPEEDOMETER"
                ivalue = "Speedometer"
            Case "PORTFOLIO"
                ivalue = "Portfolio"
            Case "GANTT"
                ivalue = "Gantt"
            Case "MTA"
                ivalue = "MTA"
            Case "SMARTMAP"
                ivalue = "SmartMap"
            Case "HISTOGRAM"
                ivalue = "Histogram"
            Case "DELTACHART"
                ivalue = "DeltaChart"
            Case "%NV%"
                ivalue = Nothing
            Case Else
                Trace.Fail("Unallowed position:" + ivalue, "")
        End Select
    End Sub

    ''' <summary>
    ''' Maps a designer chart name back to its WAD code. Matching is case-sensitive here, so "bars"
    ''' falls to Trace.Fail even though the opposite direction accepts it. Round trip: "Bars"
    ''' becomes "BARS" and then "Bars" again.
    ''' </summary>
    Public Shared Sub ConvertCharttypeFromChartDesigner2WAD(ByRef ivalue As String)
        Select Case ivalue
            Case "Lines"
                ivalue = "LINES"
            Case "StackedLines"
                ivalue = "STACKEDLINES"
            Case "Profiles"
                ivalue = "PROFILES"
            Case "StackedProfiles"
                ivalue = "STACKEDPROFILES"
            Case "Bars"
                ivalue = "BARS"
            Case "StackedBars"
                ivalue = "STACKEDBARS"
            Case "Columns"
                ivalue = "COLUMNS"
            Case "StackedColumns"
                ivalue = "STACKEDCOLUMNS"
            Case "Area"
                ivalue = "AREA"
            Case "StackedArea"
                ivalue = "STACKEDAREA"
            Case "ProfileArea"
                ivalue = "PROFILEAREA"
            Case "StackedProfileArea"
                ivalue = "STACKEDPROFILEAREA"
            Case "Pie"
                ivalue = "PIE"
            Case "Doughnut"
                ivalue = "DOUGHNUT"
            Case "SplitPie"
                ivalue = "SPLITPIE"
            Case "Polar"
                ivalue = "POLAR"
            Case "Radar"
                ivalue = "RADAR"
            Case "StackedRadar"
                ivalue = "STACKEDRADAR"
            Case "Scatter"
                ivalue = "SCATTER"
            Case "TimeScatter"
                ivalue = "TIMESCATTER"
            Case "Speedometer"
                ivalue = "SPEEDOMETER"
            Case "Portfolio"
                ivalue = "PORTFOLIO"
            Case "Gantt"
                ivalue = "GANTT"
            Case "MTA"
                ivalue = "MTA"
            Case "SmartMap"
                ivalue = "SMARTMAP"
            Case "Histogram"
                ivalue = "HISTOGRAM"
            Case "DeltaChart"
                ivalue = "DELTACHART"
            ' VB string comparison treats Nothing and the empty string as equal, so both "" and
            ' Nothing become "%NV%".
            Case Nothing
                ivalue = "%NV%"
            Case Else
                Trace.Fail("not a type", "")
        End Select
    End Sub

    ''' <summary>
    ''' Converts WAD compass codes to designer legend positions, for example "NE" to "TopRight". No
    ''' ToUpper is applied, so "ne" goes to Trace.Fail and stays unchanged, and so do Nothing and
    ''' "".
    ''' </summary>
    Public Shared Sub ConvertLegendpositionFromWAD2ChartDesigner(ByRef ivalue As String)
        Select Case ivalue
            Case "N"
                ivalue = "Top"
            Case "S"
                ivalue = "Bottom"
            Case "W"
                ivalue = "Left"
            Case "E"
                ivalue = "Right"
            Case "NE"
                ivalue = "TopRight"
            Case "NW"
                ivalue = "TopLeft"
            Case "SE"
                ivalue = "BottomRight"
            Case "SW"
                ivalue = "BottomLeft"
            Case "%NV%"
                ivalue = Nothing
            Case Else
                Trace.Fail("Unallowed position:" + ivalue, "")
        End Select
    End Sub

    Public Shared Sub ConvertLegendpositionFromChartDesigner2WAD(ByRef ivalue As String)
        Select Case ivalue
            ' The compass words and the Top/Bottom/Left/Right names map to the same code, so
            ' "North" becomes "N" and then "Top", not "North", on a round trip.
            Case "North", "Top"
                ivalue = "N"
            Case "South", "Bottom"
                ivalue = "S"
            Case "West", "Left"
                ivalue = "W"
            Case "East", "Right"
                ivalue = "E"
            Case "TopRight"
                ivalue = "NE"
            Case "TopLeft"
                ivalue = "NW"
            Case "BottomRight"
                ivalue = "SE"
            Case "BottomLeft"
                ivalue = "SW"
            ' As with the chart type, an empty string also matches here and becomes "%NV%".
            Case Nothing
                ivalue = "%NV%"
            Case Else
                Trace.Fail("Unallowed position:" + ivalue, "")
        End Select
    End Sub
End Class
