Imports System.Configuration
Imports System.IO
Imports SAPConsBase
Imports SAPConsBase.Configuration
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LogonLandscapeTests

    ' CSapLogonIni reads the landscape once per process: the file named by SAPLOGON_LSXML_FILE for the
    ' connections and the message servers, here in a folder of its own apart from the current one.
    Shared Sub New()
        ' The random folder name keeps this landscape apart from the current folder and from other
        ' runs.
        Dim file As String = Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName, "SAPUILandscape.xml")
        ' The data covers each case the tests check. One service has both MSHOST and ASHOST, one
        ' has only ASHOST, and one has only MSHOST with a group. EPR has two message server
        ' entries with different hosts, and EQA has one without a host.
        IO.File.WriteAllText(file,
            "<Landscape><Services>" &
            "<Service name='ERP Quality' SYSID='EQA' MSHOST='ms2.local' ASHOST='eqa.local' SYSNR='01' SNC_MODE='0' SNC_PARTNERNAME='p:CN=EQA' CODEPAGE='4103'/>" &
            "<Service name='BW Dev' SYSID='BWD' ASHOST='bwd.local' SYSNR='00'/>" &
            "<Service name='ERP Production' SYSID='EPR' MSHOST='ms.local' GROUP='PUBLIC' SYSNR='10'/>" &
            "</Services><Messageservers>" &
            "<Messageserver name='EPR' host='ms.local'/><Messageserver name='EQA'/><Messageserver name='EPR' host='other.local'/>" &
            "</Messageservers></Landscape>")
        ' The shared constructor runs before any test in this class uses CSapLogonIni. Because
        ' CSapLogonIni reads the landscape once per process, the variable must already be set when
        ' that happens.
        Environment.SetEnvironmentVariable("SAPLOGON_LSXML_FILE", file)
    End Sub

    <Fact>
    Public Sub ConnectionsAreListedByName()
        ' The expected order is by name, not the file order, which starts with ERP Quality.
        Assert.Equal({"BW Dev", "ERP Production", "ERP Quality"}, CSapLogonIni.GetSAPLogonConnections())
    End Sub

    <Fact>
    Public Sub MessageServersKeepTheFirstHostOfASystem()
        ' A single entry is expected. EQA's message server has no host and is left out, and EPR's
        ' second entry does not replace its first host.
        Dim servers As Dictionary(Of String, String) = CSapLogonIni.GetR3SystemServers()
        Assert.Equal("ms.local", Assert.Single(servers).Value)
    End Sub

    <Fact>
    Public Sub R3ParametersComeFromTheEntry()
        ' Router and group are preset to "-" and isSnc to True to show what FillR3Parameters
        ' overwrites. The entry has no router or group, so those keep "-". SNC_MODE '0' turns
        ' isSnc False.
        Dim systemId As String = "", router As String = "-", number As String = "", server As String = ""
        Dim group As String = "-", sncName As String = "", codePage As String = ""
        Dim subtype As LogonSubtype = LogonSubtype.Unknown
        Dim isSnc As Boolean = True

        Assert.True(CSapLogonIni.FillR3Parameters("ERP Quality", systemId, router, number, server, subtype, group, sncName, isSnc, codePage))

        Assert.Equal({"EQA", "-", "01", "eqa.local", "-", "p:CN=EQA", "4103"}, {systemId, router, number, server, group, sncName, codePage})
        ' ASHOST is present, so the subtype is expected to be ApplicationServer even though the
        ' entry also names a message server.
        Assert.Equal(LogonSubtype.ApplicationServer, subtype)
        Assert.False(isSnc)
        ' An unknown connection name returns False and leaves the ByRef values from the previous
        ' call as they were.
        Assert.False(CSapLogonIni.FillR3Parameters("Unknown", systemId, router, number, server, subtype, group, sncName, isSnc, codePage))
        Assert.Equal("EQA", systemId)
    End Sub

    <Fact>
    Public Sub OldLogonDataOfLDAAndBWIsTakenOver()
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, "<configuration/>")
        Dim map As New ExeConfigurationFileMap With {.ExeConfigFilename = file}
        Dim section As CLogonConfigSection = CLogonConfigSection.GetSection(ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None))

        ' ReadOldLogonData is expected to add two entries and save them to the section's file. The
        ' test therefore reopens the file instead of reading the section object it passed in.
        CSapLogonIni.ReadOldLogonData(section)

        Dim saved As CLogonConfigSection = CLogonConfigSection.GetSection(ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None))
        Assert.Equal(2, saved.LogonSettings.Count)
        Dim lda As CLogonConfigElement = saved.LogonSettings.Item("ALICE @ EPR")
        ' The expected server, group and number match the EPR service written to the landscape
        ' file. The message server subtype fits that entry, which has MSHOST and no ASHOST.
        Assert.Equal({"EPR", "100", "ms.local", "PUBLIC", "10"}, {lda.Id, lda.Client, lda.Server, lda.Group, lda.Number})
        Assert.Equal(LogonSubtype.MessageServer, lda.LogonSubtype)
        Dim bw As CLogonConfigElement = saved.LogonSettings.Item("BOB @ BWQ")
        Assert.Equal(LogonType.ConnBW, bw.LogonType)
        Assert.Equal(LogonSubtype.Unknown, bw.LogonSubtype)
    End Sub

End Class
