Imports SAP.Middleware.Connector
Imports SAPConsBase
Imports Xunit

''' <summary>
''' The readers against the connector stand-in: the function modules named in App.config are
''' registered on a destination's repository with the tables they answer with.
''' </summary>
Public Class ReaderTests

    ''' <summary>
    ''' A single destination configuration is given to RfcDestinationManager once, in the shared
    ''' constructor. Each test then adds its own destination to it rather than registering again.
    ''' </summary>
    Private Shared ReadOnly s_Config As New CDestinationConfig
    ''' <summary>
    ''' Makes each destination name unique, so functions registered for one test never reach the
    ''' repository of another.
    ''' </summary>
    Private Shared s_Count As Integer

    Shared Sub New()
        RfcDestinationManager.RegisterDestinationConfiguration(s_Config)
    End Sub

    ' A new destination whose back-end knows the given program-texts functions.
    Private Shared Function NewDestination(ByVal ParamArray aTextFunctions() As String) As RfcDestination
        s_Count += 1
        Dim name As String = "TEST" & s_Count
        s_Config.AddOrEditDestination(New RfcConfigParameters From {{RfcConfigParameters.Name, name}, {"ASHOST", "127.0.0.1"}})
        Dim result As RfcDestination = RfcDestinationManager.GetDestination(name)
        ' These functions are added with no table, so the back end knows them by name only. That
        ' is enough for CLogonAXL to decide which configurations it can serve.
        For Each f As String In aTextFunctions
            result.Repository.AddFunction(f)
        Next
        Return result
    End Function

    Private Shared Function NewLogon() As CLogonAXL
        ' Both text functions are known, so both the SEM-BW and SAP_APPL configurations are kept,
        ' as the next tests show.
        Return New CLogonAXL(NewDestination("Z_BCS_TEXTS", "Z_APPL_TEXTS"))
    End Function

    <Fact>
    Public Sub FunctionNameFollowsTheComponentOfTheAspect()
        Dim logon As CLogonAXL = NewLogon()
        ' The expected mapping is that "BCS01" and "CS1" lead to Z_BCS_ASPECT while "CS" leads to
        ' Z_APPL_ASPECT. No function is expected for SetData on that component, which gives "".
        Assert.Equal("Z_BCS_ASPECT", logon.GetFunctionName("BCS01", ComponentAction.AspectDefinition))
        Assert.Equal("Z_APPL_ASPECT", logon.GetFunctionName("CS", ComponentAction.AspectDefinition))
        Assert.Equal("Z_BCS_ASPECT", logon.GetFunctionName("CS1", ComponentAction.AspectDefinition))
        Assert.Equal("", logon.GetFunctionName("BCS01", ComponentAction.SetData))
    End Sub

    <Fact>
    Public Sub ConfigurationsTheBackendCannotServeAreDropped()
        Dim logon As New CLogonAXL(NewDestination("Z_APPL_TEXTS"))
        ' With only Z_APPL_TEXTS known, SEM-BW is dropped. With no text function at all, the
        ' constructor throws an error that names both configurations.
        Assert.Equal("SAP_APPL", Assert.Single(logon.ConfigurationCollection.Cast(Of SAPConsBase.Configuration.CR3BackendConfigElement)).Name)

        Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(Function() New CLogonAXL(NewDestination()))
        Assert.Contains("Configuration 'SEM-BW'", ex.Message)
        Assert.Contains("Configuration 'SAP_APPL'", ex.Message)
    End Sub

    <Fact>
    Public Sub AspectDefinitionReadsTheFullAndTheShortLayout()
        Dim logon As CLogonAXL = NewLogon()
        ' Full layout: "X" reads as True and "" as False. TEXT_TYPES "3" is expected to give
        ' ShortText Or MediumText, START_GROUP "X" sets IsNewGroup, and LAZY_COMPOUND "1" gives
        ' DoSend. IsVisible is True although no column supplies it.
        logon.Destination.Repository.AddFunction("Z_BCS_ASPECT",
            New RfcTable("E_ASPECT_DEFINITION", "CHAR_ID", "DESCR", "SUMMABLE", "KEYFIG", "HAS_SINGLE_VALUES", "HAS_SETS", "HAS_HIERARCHIES", "HAS_ATTRIBUTES", "TEXT_TYPES", "START_GROUP", "LAZY_COMPOUND") _
                .AddRow("0COMPANY", "Company", "", "", "X", "", "X", "", "3", "X", "1"))
        Dim reader As New CAspectDefinition
        reader.GetLogonObject(logon, "BCS01")
        Dim c As CCharDefinition = Assert.Single(reader.Result)
        Assert.Equal({True, False, True, False, True, True}, {c.HasSingle, c.HasSet, c.HasHierarchy, c.HasAttribute, c.IsNewGroup, c.IsVisible})
        Assert.Equal(TextTypes.ShortText Or TextTypes.MediumText, c.TextTypes)
        Assert.Equal(LazyCompoundType.DoSend, c.LazyCompound)

        ' Re-adding the function replaces its answer. In this short layout with four columns, the
        ' missing Has flags are expected to default to True and TextTypes to MasterData.
        logon.Destination.Repository.AddFunction("Z_BCS_ASPECT",
            New RfcTable("E_ASPECT_DEFINITION", "CHAR_ID", "DESCR", "SUMMABLE", "KEYFIG").AddRow("0AMOUNT", "Amount", "X", "X"))
        reader.GetLogonObject(logon, "BCS01")
        c = Assert.Single(reader.Result)
        Assert.Equal({True, True, True, True, True, True}, {c.IsSummable, c.IsKeyfig, c.HasSingle, c.HasSet, c.HasHierarchy, c.HasAttribute})
        Assert.Equal(TextTypes.MasterData, c.TextTypes)

        ' Empty TEXT_TYPES and LAZY_COMPOUND values are expected to fall back to MasterData and
        ' NoCompounding.
        logon.Destination.Repository.AddFunction("Z_BCS_ASPECT",
            New RfcTable("E_ASPECT_DEFINITION", "CHAR_ID", "DESCR", "SUMMABLE", "KEYFIG", "HAS_SINGLE_VALUES", "HAS_SETS", "HAS_HIERARCHIES", "HAS_ATTRIBUTES", "TEXT_TYPES", "START_GROUP", "LAZY_COMPOUND") _
                .AddRow("0COMPANY", "Company", "", "", "X", "", "X", "", "", "", ""))
        reader.GetLogonObject(logon, "BCS01")
        c = Assert.Single(reader.Result)
        Assert.Equal(TextTypes.MasterData, c.TextTypes)
        Assert.Equal(LazyCompoundType.NoCompounding, c.LazyCompound)
    End Sub

    <Fact>
    Public Sub DependentCharsFollowTheUsageFlags()
        Dim logon As CLogonAXL = NewLogon()
        ' A blank " " is expected to count as unset, just like "". For 0ACCOUNT, SetSelection then
        ' gives 0CHART and HierarchySelection gives nothing. The lowercase "0account" finds
        ' nothing even for SimpleSelection, whose flag is set, so the char id lookup is
        ' case-sensitive.
        logon.Destination.Repository.AddFunction("Z_BCS_ASPECT",
            New RfcTable("E_DEPENDENT_BINDINGS", "CHAR_ID", "DEPCHAR_ID", "SINGLE_VALUE", "HIERARCHY", "SETS", "ATTRIBUTE") _
                .AddRow("0ACCOUNT", "0CHART", "X", " ", "X", "").AddRow("0COMPANY", "0CHART", "X", "X", "X", "X"))
        Dim reader As New CDependentChar
        reader.GetLogonObject(logon, "BCS01")
        Assert.Equal({"0CHART"}, reader("0ACCOUNT", UsageType.SetSelection))
        Assert.Empty(reader("0ACCOUNT", UsageType.HierarchySelection))
        Assert.Empty(reader("0account", UsageType.SimpleSelection))

        ' Without flag columns, a dependent char is expected to apply to every usage, including
        ' HierarchySelection, which the earlier flags excluded.
        logon.Destination.Repository.AddFunction("Z_BCS_ASPECT", New RfcTable("E_DEPENDENT_BINDINGS", "CHAR_ID", "DEPCHAR_ID").AddRow("0ACCOUNT", "0CHART"))
        reader.GetLogonObject(logon, "BCS01")
        Assert.Equal({"0CHART"}, reader("0ACCOUNT", UsageType.HierarchySelection))
    End Sub

    <Fact>
    Public Sub ValueListsAreBufferedByParametersAndBindings()
        Dim logon As CLogonAXL = NewLogon()
        Dim bindings() As CCharIdValueId = {New CCharIdValueId With {.CharId = "0CHART", .ValueId = "C1"}}
        ' The padded ATTRIB_ID is expected to be trimmed while the description keeps its trailing
        ' space. The Text is therefore "0TYPE | Type ".
        logon.Destination.Repository.AddFunction("Z_BCS_ATTRIBUTES", New RfcTable("E_CHARACTERISTIC_ATTRIBUTES", "ATTRIB_ID", "DESCR").AddRow("0TYPE  ", "Type "))
        Dim reader As New CCharAttributes
        reader.GetLogonObject(logon, "BCS01", "0BUFFERED", bindings)
        Assert.Equal({"0TYPE | Type "}, reader.Result.Select(Function(v) v.Text))

        ' The function's answer changes here, but a new reader with the same parameters and equal
        ' bindings in a new array still gets 0TYPE. So the buffer outlives the reader and compares
        ' bindings by value. Changing the value to C2 forces a fresh read.
        logon.Destination.Repository.AddFunction("Z_BCS_ATTRIBUTES", New RfcTable("E_CHARACTERISTIC_ATTRIBUTES", "ATTRIB_ID", "DESCR").AddRow("0OTHER", "Other"))
        reader = New CCharAttributes
        reader.GetLogonObject(logon, "BCS01", "0BUFFERED", {New CCharIdValueId With {.CharId = "0CHART", .ValueId = "C1"}})
        Assert.Equal({"0TYPE"}, reader.Result.Select(Function(v) v.ValueId))
        reader.GetLogonObject(logon, "BCS01", "0BUFFERED", {New CCharIdValueId With {.CharId = "0CHART", .ValueId = "C2"}})
        Assert.Equal({"0OTHER"}, reader.Result.Select(Function(v) v.ValueId))
    End Sub

    <Fact>
    Public Sub AFailedReadIsNotBuffered()
        Dim logon As CLogonAXL = NewLogon()
        ' The table lacks the ATTRIB_ID column, so the read throws and Result stays empty. The
        ' later read with the same parameters gets 0TYPE, which shows the failure left nothing in
        ' the buffer.
        logon.Destination.Repository.AddFunction("Z_BCS_ATTRIBUTES", New RfcTable("E_CHARACTERISTIC_ATTRIBUTES", "VALUE", "DESCR").AddRow("0TYPE", "Type"))
        Dim reader As New CCharAttributes
        Assert.Throws(Of ApplicationException)(Sub() reader.GetLogonObject(logon, "BCS01", "0FAILED", Nothing))
        Assert.Empty(reader.Result)

        logon.Destination.Repository.AddFunction("Z_BCS_ATTRIBUTES", New RfcTable("E_CHARACTERISTIC_ATTRIBUTES", "ATTRIB_ID", "DESCR").AddRow("0TYPE", "Type"))
        reader.GetLogonObject(logon, "BCS01", "0FAILED", Nothing)
        Assert.Equal({"0TYPE"}, reader.Result.Select(Function(v) v.ValueId))
    End Sub

    <Fact>
    Public Sub AttributeValueIsTrimmedAndEmptyWhenNotReturned()
        Dim logon As CLogonAXL = NewLogon()
        ' The VALUE export " Blue " is expected to come back trimmed. When the function returns no
        ' VALUE, the Result is "".
        logon.Destination.Repository.AddFunction("Z_BCS_ATTRIBUTE_VALUE", New Dictionary(Of String, String) From {{"VALUE", " Blue "}})
        Dim reader As New CAttributeValue
        reader.GetLogonObject(logon, "BCS01", "0CAR", "0COLOR", "C1", Nothing)
        Assert.Equal("Blue", reader.Result())

        logon.Destination.Repository.AddFunction("Z_BCS_ATTRIBUTE_VALUE")
        reader.GetLogonObject(logon, "BCS01", "0CAR", "0COLOR", "C1", Nothing)
        Assert.Equal("", reader.Result())
    End Sub

End Class
