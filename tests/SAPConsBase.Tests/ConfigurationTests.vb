Imports System.Configuration
Imports System.IO
Imports SAPConsBase.Configuration
Imports Xunit

Public Class ConfigurationTests

    ''' <summary>
    ''' Writes the given text to a new temporary file and opens it as an exe configuration mapped to
    ''' that file, so each test reads and saves its own file instead of the test host's config.
    ''' LoggingTests reuses it through Friend Shared.
    ''' </summary>
    Friend Shared Function OpenTempConfig(ByVal aContent As String) As System.Configuration.Configuration
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, aContent)
        Return ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap With {.ExeConfigFilename = file}, ConfigurationUserLevel.None)
    End Function

    <Fact>
    Public Sub MissingSectionIsCreatedAndKeptInTheFile()
        Dim config As System.Configuration.Configuration = OpenTempConfig("<configuration/>")

        ' The empty configuration declares no accessSection. The test expects GetSection to add
        ' one whose Database is String.Empty rather than to return Nothing.
        Dim section As CAccessConfigSection = CAccessConfigSection.GetSection(config)
        Assert.Equal(String.Empty, section.AccessElement.Database)
        section.AccessElement.Database = "cons.mdb"
        ' Minimal mode still writes the changed section. Reopening the saved text through a second
        ' temporary file shows the value reached the file, not just the in-memory object.
        config.Save(ConfigurationSaveMode.Minimal)

        Dim reread As CAccessConfigSection = CAccessConfigSection.GetSection(OpenTempConfig(IO.File.ReadAllText(config.FilePath)))
        Assert.Equal("cons.mdb", reread.AccessElement.Database)
    End Sub

    <Fact>
    Public Sub SectionValuesAreReadFromTheFile()
        Dim config As System.Configuration.Configuration = OpenTempConfig(
            "<configuration><configSections><section name='accessSection' type='SAPConsBase.Configuration.CAccessConfigSection, SAPConsBase'/></configSections>" &
            "<accessSection><access database='cons.mdb' user='ALICE'/></accessSection></configuration>")

        Dim section As CAccessConfigSection = CAccessConfigSection.GetSection(config)

        Assert.Equal("cons.mdb", section.AccessElement.Database)
        Assert.Equal("ALICE", section.AccessElement.User)
    End Sub

    <Fact>
    Public Sub BackendListTakesClearAndRemoveAndKeepsItsElementName()
        ' Worked trace of the expected list: clear drops OLD, the next two backends are added, and
        ' remove drops SEM-BW, leaving only SAP_APPL at index 0.
        Dim config As System.Configuration.Configuration = OpenTempConfig(
            "<configuration><configSections><section name='r3Settings' type='SAPConsBase.Configuration.CR3ConfigSection, SAPConsBase'/></configSections>" &
            "<r3Settings><backends><backend name='OLD'/><clear/><backend name='SEM-BW'/><backend name='SAP_APPL'/><remove name='SEM-BW'/></backends></r3Settings></configuration>")

        Dim backends As CR3BackendConfigCollectionElement = CR3ConfigSection.GetSection(config, "r3Settings").R3BackendCollection
        Assert.Equal(1, backends.Count)
        Assert.Equal("SAP_APPL", backends(0).Name)

        backends.Add(New CR3BackendConfigElement With {.Name = "NEW"})
        ' Modified mode writes the added entry. The assertion checks it comes out under the same
        ' "backend" element name the collection reads.
        config.Save(ConfigurationSaveMode.Modified)
        Assert.Contains("<backend name=""NEW""", IO.File.ReadAllText(config.FilePath))
    End Sub

End Class
