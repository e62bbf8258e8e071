''' <summary>
''' The back-end jobs; CLogonAXL.GetFunctionName maps each to the function module named for it in the
''' R/3 settings.
''' </summary>
Public Enum ComponentAction
    AspectDefinition
    AttributeValue
    CharAttribute
    CharHierarchies
    CharSets
    CharValues
    ConsolidationAspects
    GetData
    HierarchyValues
    GetMassData
    ProgramTexts
    GetSetValues
    GetUpdateable
    SetData
End Enum
