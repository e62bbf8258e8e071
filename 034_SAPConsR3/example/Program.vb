Imports SAPConsBase
Imports SAPConsR3

''' <summary>
''' Prints the connections of a logon landscape file, read through CSapLogonIni.
''' Usage: SAPConsR3Example.exe path/to/SAPUILandscape.xml
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 1 when there is not exactly one argument or the file does not exist, and 0 after
    ''' printing.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 1 OrElse Not IO.File.Exists(args(0)) Then
            Console.Error.WriteLine("Usage: SAPConsR3Example <logon landscape file>")
            Return 1
        End If
        ' The path is made absolute so the variable's value does not depend on the current
        ' directory.
        Dim file As String = IO.Path.GetFullPath(args(0))
        ' The variable is set for this process only, before any of the CSapLogonIni calls below.
        Environment.SetEnvironmentVariable("SAPLOGON_LSXML_FILE", file)

        Dim connections As List(Of String) = CSapLogonIni.GetSAPLogonConnections()
        Console.WriteLine("{0} connection(s) in {1}", connections.Count, file)
        For Each name As String In connections
            ' These are filled by FillR3Parameters. They start as empty strings because the output
            ' below leaves out a group or router that is still "".
            Dim systemId As String = "", router As String = "", number As String = "", server As String = ""
            Dim group As String = "", sncName As String = "", codePage As String = ""
            Dim subtype As LogonSubtype = LogonSubtype.Unknown
            Dim isSnc As Boolean = False
            CSapLogonIni.FillR3Parameters(name, systemId, router, number, server, subtype, group, sncName, isSnc, codePage)
            ' For example, subtype MessageServer, server "ms1", number "00", group "G1", no router
            ' and no SNC print "name: system ID, message server ms1, number 00, group G1".
            Console.WriteLine("{0}: system {1}, {2} {3}, number {4}{5}{6}{7}", name, systemId,
                              If(subtype = LogonSubtype.MessageServer, "message server", "application server"), server, number,
                              If(group = "", "", ", group " & group), If(router = "", "", ", router " & router), If(isSnc, ", SNC " & sncName, ""))
        Next
        ' Each entry pairs a key with its message server, printed as "Message server of key:
        ' value".
        For Each server As KeyValuePair(Of String, String) In CSapLogonIni.GetR3SystemServers()
            Console.WriteLine("Message server of {0}: {1}", server.Key, server.Value)
        Next
        Return 0
    End Function

End Module
