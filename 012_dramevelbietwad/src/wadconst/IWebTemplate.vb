Namespace wadconst

    ''' <summary>
    ''' The web template a parameter set belongs to, as the services see it: the templates it includes, by name
    ''' (each a BExXMLDoc).
    ''' </summary>
    Public Interface IWebTemplate
        ReadOnly Property IncludeTemplateSources() As IDictionary
    End Interface

    ''' <summary>Static value help data of the metadata parameters.</summary>
    Public Class F4Values
    End Class

    ''' <summary>The messages of the last value help call to the server.</summary>
    Public Class WADsMessages
        Private Shared sCurrentMessages As String = ""

        Public Shared ReadOnly Property CurrentMessages() As String
            Get
                Return sCurrentMessages
            End Get
        End Property

        Public Shared Sub SetCurrentMessages(ByVal iMessages As String)
            sCurrentMessages = If(iMessages, "")
        End Sub
    End Class

    ''' <summary>
    ''' The XSLT rules of the metadata folder (file names below WADMDLANG\TRANSFORM\RULES\).
    ''' </summary>
    Public Class rules
        Private Const cRulesDir As String = "TRANSFORM\RULES\"

        Public Class Metadata2MDItemTree
            Public Shared ReadOnly Property rule() As String
                Get
                    Return WADDirectories.WADMDLANG & cRulesDir & "Metadata2MDItemTree.xsl"
                End Get
            End Property
        End Class

        Public Class Metadata2MDParamTree
            Public Shared ReadOnly Property rule() As String
                Get
                    Return WADDirectories.WADMDLANG & cRulesDir & "Metadata2MDParamTree.xsl"
                End Get
            End Property
        End Class

        Public Class TemplateAlignContainers
            Public Shared ReadOnly Property rule() As String
                Get
                    Return WADDirectories.WADMDLANG & cRulesDir & "TemplateAlignContainers.xsl"
                End Get
            End Property
        End Class

        ''' <summary>The rule that updates a template of version iFrom to version iTo.</summary>
        Public Class TemplateUpdateTransformation
            Public Shared Function Rule(ByVal iFrom As Integer, ByVal iTo As Integer) As String
                Return WADDirectories.WADMDLANG & cRulesDir & "TemplateUpdate_" & iFrom & "_" & iTo & ".xsl"
            End Function
        End Class
    End Class

End Namespace
