Imports System.Runtime.InteropServices

'*----------------------------------------------------------------------*
'* ISAPConsConnector --> Interface
'*----------------------------------------------------------------------*
' Consolidation Data Loading Interface
<ComVisible(False)>
Public Interface ISAPConsConnector

    ' logon to an SAP system, open a session
    Function Logon(ByVal aLogonData As CLogonData) As Boolean

    ' close all files and SAP connection
    Sub Quit()
    ' return translated SAP text
    Function GetProgramText(ByVal aTextId As String) As String

    ' return list of aspects
    Function AspectList() As IEnumerable(Of CAspectInstance)

    ' return data about dedicated aspect
    Function Aspect(ByVal aAspectId As String) As CAspectInstance

    ' return list of appropriate char definitions
    Function AspectDefinitionList(ByVal aAspectId As String) As IEnumerable(Of CCharDefinition)

    ' return list of reference chars, to a given master char
    Function DependantChar(ByVal aAspectId As String, ByVal aCharId As String, ByVal aUsage As UsageType) As IEnumerable(Of String)

    ' return documentation about connector
    Function Documentation() As CDocuInstance

    ''' <summary>
    ''' aSignHandling selects a SignHandlingType, and aReturnUnits asks for units with the data
    ''' for the given vectors.
    ''' </summary>
    Function GetData(ByVal aAspectId As String, ByVal aSignHandling As SignHandlingType, ByVal aReturnUnits As Boolean, ByVal aVectors As IEnumerable(Of CVector)) As CGetDataResult

    ''' <summary>
    ''' aLast defaults to True and aCallNo to 0, so a call that omits both counts as the last
    ''' call.
    ''' </summary>
    Function SetData(ByVal aAspectId As String, ByVal aTestrun As Boolean, ByVal aSignHandling As SignHandlingType, ByVal aValidate As Boolean, ByVal aVectors As IEnumerable(Of CVector), ByVal aData As IEnumerable(Of CDataInstance), ByVal aUpdateMode As UpdateModeType, Optional ByVal aLast As Boolean = True, Optional ByVal aCallNo As Integer = 0) As CSetDataResult

    ''' <summary>
    ''' Returns the same result type as SetData, but takes only vectors and no data.
    ''' </summary>
    Function Updateable(ByVal aAspectId As String, ByVal aVectors As IEnumerable(Of CVector)) As CSetDataResult

    Function GetMassData(ByVal aAspectId As String, ByVal aSignHandling As SignHandlingType, ByVal aReturnUnits As Boolean, ByVal aAddDefaults As Boolean, ByVal aAdjustToItgrp As Boolean, ByVal aVectors As IEnumerable(Of CVector), ByVal aSortDef As IEnumerable(Of CSortDef)) As CGetMassDataResult

    ' return list of values, to a given master characteristic
    Function CharValueList(ByVal aAspectId As String, ByVal aCharId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId), ByVal aTextType As TextType) As IEnumerable(Of CValue)

    ' return list of sets, which contain the char characteristic in its membership rule
    Function CharSetList(ByVal aAspectId As String, ByVal aCharId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId)) As IEnumerable(Of CValue)

    ' return list of set values, to a given master characteristic
    Function SetValues(ByVal aAspectId As String, ByVal aCharId As String, ByVal aSetId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId), ByVal aTextType As TextType) As IEnumerable(Of CValue)

    ' return list of characteristic value hierarchies
    Function CharHierarchyList(ByVal aAspectId As String, ByVal aCharId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId)) As IEnumerable(Of CValue)

    ' return list of characteristic value hierarchy values
    Function HierarchyValues(ByVal aAspectId As String, ByVal aCharId As String, ByVal aHierId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId), ByVal aTextType As TextType, Optional ByVal aInvalidate As Boolean = False) As IEnumerable(Of CHryValue)

    ' return list of charcateristic attributes
    Function CharAttributeList(ByVal aAspectId As String, ByVal aCharId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId)) As IEnumerable(Of CValue)

    ''' <summary>
    ''' Returns one attribute value as a string, unlike the list methods above.
    ''' </summary>
    Function AttributeValue(ByVal aAspectId As String, ByVal aCharId As String, ByVal aAttribId As String, ByVal aCharValue As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId)) As String

End Interface

'*----------------------------------------------------------------------*
'* Enumerations
'*----------------------------------------------------------------------*

' these are only sign handling types, which have been implemented in the
' first release
<Serializable(), ComVisible(False)>
Public Enum SignHandlingType
    ''' <summary>
    ''' Serializable enums are stored by number, so existing member values must keep their
    ''' numbers.
    ''' </summary>
    Plus = 0
    Minus = 1
    PerItem = 2
End Enum

#Region "Logging"

''' <summary>
''' MessageType is serialized by number, so existing members must keep their values.
''' </summary>
<Serializable(), ComVisible(False)>
Public Enum MessageType
    Info = CInt(0)
    Warning = CInt(1)
    [Error] = CInt(2)
End Enum

<Serializable(), ComVisible(False)>
Public Enum MessageModeType
    UserValidations = CInt(0)
    Comments = CInt(1)
    ShootAndForget = CInt(2)
    LogSheet = CInt(3)
End Enum

<Serializable(), ComVisible(False)>
Public Enum MatrixModeType
    ModeNew = CInt(0)
    ModeActive = CInt(1)
    ModeBogus = CInt(2)
    ModeDeactive = CInt(3)
End Enum

<ComVisible(False)>
Public Enum LegendType
    CharacteristicsType = CInt(0)
    PivotType = CInt(1)
End Enum

''' <summary>
''' Numbering starts at 1, so a default-initialized variable (0) holds no named member.
''' </summary>
<ComVisible(False)>
Public Enum LogonType
    R3 = CInt(1)
    MSAccess = CInt(2)
    File = CInt(3)
    ' names of the R/3 (LDA) and BW connections in the logon settings
    ConnLDA = R3
    ConnBW = CInt(4)
End Enum

<ComVisible(False)>
Public Enum LogonSubtype
    ''' <summary>
    ''' Unknown = 0 is the default value of an uninitialized variable.
    ''' </summary>
    Unknown = CInt(0)
    GroupSelection = CInt(1)
    ServerSelection = CInt(2)
    ' a logon group is picked on the message server, a server is logged on directly
    MessageServer = GroupSelection
    ApplicationServer = ServerSelection
End Enum

' Type of connection parameter
<ComVisible(False)>
Public Enum ConnectionParameterType
    ''' <summary>
    ''' Values run 0 to 16 without gaps.
    ''' </summary>
    DisplayName = CInt(0)
    Type = CInt(1)
    Subtype = CInt(2)
    User = CInt(3)
    LastUsed = CInt(4)
    ID = CInt(5)
    Langu = CInt(6)
    Client = CInt(7)
    Group = CInt(8)
    Server = CInt(9)
    Number = CInt(10)
    GwHost = CInt(11)
    [GwService] = CInt(12)
    Codepage = CInt(13)
    Password = CInt(14)
    SNCName = CInt(15)
    Title = CInt(16)
End Enum

#End Region

''' <summary>
''' Numbering starts at 1, so 0 is not a named member.
''' </summary>
<Serializable(), ComVisible(False)>
Public Enum ObjectType
    Hierarchy = CInt(1)
    Subhierarchy = CInt(2)
    [Set] = CInt(3)
End Enum

' These flags are used to identify ocompund
' flags in lazy input.
' each indivudual compound flag can be accessed as
' advanced single flag to tweak behaviour
<Flags(), ComVisible(False)>
Public Enum LazyCompoundType
    ' No flags set
    None = CInt(0)
    ' Lazy input causes SetData call
    DoSend = CInt(&H1)
    ' User must acknowledge lazy input
    AskUser = &H2
    ' User does not see hidden values of input
    HideFlag = &H4
    ' skip warning if the checks fails
    StrangeFlag = &H8
    ' characteristic is not lazily compounded
    NoCompounding = None
End Enum

#Region "Data Transfer"

''' <summary>
''' A Flags enum with no zero member, so "no mode" has no name. Members combine with Or, e.g.
''' Overwrite Or Allocate = &amp;H14 (20). DeleteMatrix is &amp;H200 (512), leaving a gap after
''' &amp;H10.
''' </summary>
<Serializable(), Flags(), ComVisible(False)>
Public Enum UpdateModeType
    DoNotModify = &H1
    DeleteAll = &H2
    Overwrite = &H4
    DeleteListed = &H8
    Allocate = &H10
    DeleteMatrix = &H200
End Enum

''' <summary>
''' Numbering starts at 1, so 0 is not a named member.
''' </summary>
<ComVisible(False)>
Public Enum SetDataResultType
    X = CInt(1)
    Space = CInt(2)
    W = CInt(3)
    Y = CInt(4)
    P = CInt(5)
    S = CInt(6)
    E = CInt(7)
    B = CInt(8)
End Enum

#End Region

#Region "Structures"

''' <summary>
''' The only enum here marked ComVisible(True). It is a single choice, where 4 means AnyText.
''' </summary>
<Serializable(), ComVisible(True), CLSCompliant(True)>
Public Enum TextType
    NoText = CInt(0)
    ShortText = CInt(1)
    MediumText = CInt(2)
    LongText = CInt(3)
    AnyText = CInt(4)
End Enum

''' <summary>
''' A Flags enum where 4 means LongText, while in TextType 4 means AnyText. The two must not be
''' cast into each other.
''' </summary>
<Serializable(), Flags(), ComVisible(False)>
Public Enum TextTypes
    ' No text type selected
    NoTexts = CInt(0)
    ' Short text
    ShortText = CInt(1)
    ' Medium text
    MediumText = CInt(2)
    ' Long text
    LongText = CInt(4)
    ' every text type of the master data
    MasterData = ShortText Or MediumText Or LongText
End Enum

#Region "Selection Criterias"

<ComVisible(False)>
Public Enum DirectionType
    ''' <summary>
    ''' Unknown = 0 is the default value of an uninitialized variable.
    ''' </summary>
    Unknown = CInt(0)
    SingleCell = CInt(1)
    Horizontal = CInt(2)
    Vertical = CInt(3)
End Enum

<Serializable(), ComVisible(False)>
Public Enum UsageType
    SingleValue = CInt(0)
    Hierarchy = CInt(1)
    [Set] = CInt(2)
    Attribute = CInt(3)
    SimpleSelection = SingleValue
    HierarchySelection = Hierarchy
    SetSelection = [Set]
    AttributeSelection = Attribute
End Enum

#End Region

#End Region
