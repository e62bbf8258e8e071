Imports SAP.Middleware.Connector
Imports Xunit

Public Class DestinationTests

    <Fact>
    Public Sub OnlyEditsAndRemovalsOfKnownDestinationsRaiseEvents()
        Dim config As New CDestinationConfig
        Dim events As New List(Of String)
        ' Records the destination name and change type of each event, so the test can compare the
        ' exact order of events.
        AddHandler config.ConfigurationChanged, Sub(name, e) events.Add(name & " " & e.ChangeType.ToString())

        ' The first add is expected to raise nothing and the edit of D1 to raise Changed. Removing
        ' the unknown D2 raises nothing, and removing D1 raises Deleted, after which GetParameters
        ' gives Nothing.
        config.AddOrEditDestination(New RfcConfigParameters From {{RfcConfigParameters.Name, "D1"}, {"ASHOST", "a.local"}})
        config.AddOrEditDestination(New RfcConfigParameters From {{RfcConfigParameters.Name, "D1"}, {"ASHOST", "b.local"}})
        config.RemoveDestination("D2")
        Assert.Equal("b.local", config.GetParameters("D1")("ASHOST"))
        config.RemoveDestination("D1")

        Assert.Equal({"D1 Changed", "D1 Deleted"}, events)
        Assert.Null(config.GetParameters("D1"))
    End Sub

End Class
