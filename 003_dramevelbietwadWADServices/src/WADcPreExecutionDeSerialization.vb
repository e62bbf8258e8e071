' Holds XML-serializable shapes for messages read before execution. Each message carries class,
' number and text as the attributes msgid, msgno and msgtxt, plus an mps list of mp parameter
' entries, each with a text and a source attribute.
Imports System.Xml.Serialization
Imports dramevel.bi.et.common

Class WADcPreExecutionDeSerialization

    <Serializable()> _
    Public Class WADcPreExecutionMessages

        <XmlAttribute(AttributeName:="msgid")> _
        Public MessageClass As String
        <XmlAttribute(AttributeName:="msgno")> _
        Public MessageNo As String
        <XmlAttribute(AttributeName:="msgtxt")> _
        Public MessageText As String

        <XmlArray("mps")> _
        <XmlArrayItem("mp")> _
        Public Parameters As MessageParameterEntry()

    End Class

    <Serializable()> _
    Public Class MessageParameterEntry

        <XmlAttribute(AttributeName:="partxt")> _
        Public ParameterText As String
        <XmlAttribute(AttributeName:="parsrc")> _
        Public ParameterSrc As String

    End Class

End Class
