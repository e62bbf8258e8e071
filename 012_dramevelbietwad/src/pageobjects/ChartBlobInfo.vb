Namespace pageobjects

    ''' <summary>
    ''' The customizing of a chart item: its XML (cc namespace) and the data shape it was made for.
    ''' </summary>
    Public Class ChartBlobInfo
        Public pNode As Xml.XmlElement
        Public Changed As Boolean
        Public Used As Boolean
        Public NumOfSeries As Short
        Public NumOfDatapoints As Short

        ''' <summary>A copy with its own copy of the customizing XML.</summary>
        Public Function Clone() As ChartBlobInfo
            Dim lCopy As ChartBlobInfo = CType(MemberwiseClone(), ChartBlobInfo)
            If pNode IsNot Nothing Then
                Dim lDoc As New Xml.XmlDocument()
                lCopy.pNode = CType(lDoc.AppendChild(lDoc.ImportNode(pNode, True)), Xml.XmlElement)
            End If
            Return lCopy
        End Function
    End Class

End Namespace
