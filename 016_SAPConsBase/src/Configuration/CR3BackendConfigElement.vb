#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
''' <summary>
''' One back-end component (e.g. SEM-BW or SAP_APPL) and the names of the function modules that serve
''' each ComponentAction on it.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CR3BackendConfigElement : Inherits CConfigElement

#Region " Properties "


   ''' <summary>
   ''' Name is the key that CR3BackendConfigCollectionElement.GetElementKey returns, so each backend
   ''' entry is found by this name and two entries must not share it; it is also required.
   ''' </summary>
   <ConfigurationProperty("name", IsKey:=True, IsRequired:=True)> _
   Public Property Name() As String
      Get
         ' Like the other properties, this reads through the base indexer, so the value is
         ' whatever the configuration file held at load time or was assigned since.
         Return CStr(Me("name"))
      End Get
      Set(ByVal value As String)
         Me("name") = value
      End Set
   End Property
   ''' <summary>
   ''' From here on there is one property for each ComponentAction member, with the same name plus
   ''' "Function" and in the same order as the enum, holding the name of the function module for
   ''' that action.
   ''' </summary>
   <ConfigurationProperty("aspectDefinitionFunction", DefaultValue:="")> _
   Public Property AspectDefinitionFunction() As String
      Get
         ' An absent attribute yields the empty default string, not Nothing, so an unset action
         ' reads as "".
         Return CStr(Me("aspectDefinitionFunction"))
      End Get
      Set(ByVal value As String)
         Me("aspectDefinitionFunction") = value
      End Set
   End Property
   <ConfigurationProperty("attributeValueFunction", DefaultValue:="")> _
   Public Property AttributeValueFunction() As String
      Get
         Return CStr(Me("attributeValueFunction"))
      End Get
      Set(ByVal value As String)
         Me("attributeValueFunction") = value
      End Set
   End Property
   ''' <summary>
   ''' CharAttributeFunction through CharValuesFunction hold the function names for the
   ''' characteristic actions CharAttribute, CharHierarchies, CharSets and CharValues.
   ''' </summary>
   <ConfigurationProperty("charAttributeFunction", DefaultValue:="")> _
   Public Property CharAttributeFunction() As String
      Get
         Return CStr(Me("charAttributeFunction"))
      End Get
      Set(ByVal value As String)
         Me("charAttributeFunction") = value
      End Set
   End Property
   <ConfigurationProperty("charHierarchiesFunction", DefaultValue:="")> _
   Public Property CharHierarchiesFunction() As String
      Get
         Return CStr(Me("charHierarchiesFunction"))
      End Get
      Set(ByVal value As String)
         Me("charHierarchiesFunction") = value
      End Set
   End Property
   <ConfigurationProperty("charSetsFunction", DefaultValue:="")> _
   Public Property CharSetsFunction() As String
      Get
         Return CStr(Me("charSetsFunction"))
      End Get
      Set(ByVal value As String)
         Me("charSetsFunction") = value
      End Set
   End Property
   <ConfigurationProperty("charValuesFunction", DefaultValue:="")> _
   Public Property CharValuesFunction() As String
      Get
         Return CStr(Me("charValuesFunction"))
      End Get
      Set(ByVal value As String)
         Me("charValuesFunction") = value
      End Set
   End Property
   ''' <summary>
   ''' Holds the name for ComponentAction.ConsolidationAspects; as with the rest, the string is
   ''' stored unchecked and is only a function module name.
   ''' </summary>
   <ConfigurationProperty("consolidationAspectsFunction", DefaultValue:="")> _
   Public Property ConsolidationAspectsFunction() As String
      Get
         Return CStr(Me("consolidationAspectsFunction"))
      End Get
      Set(ByVal value As String)
         Me("consolidationAspectsFunction") = value
      End Set
   End Property
   ''' <summary>
   ''' GetDataFunction and GetMassDataFunction are separate settings, so the single read and the
   ''' mass read can point at different function modules.
   ''' </summary>
   <ConfigurationProperty("getDataFunction", DefaultValue:="")> _
   Public Property GetDataFunction() As String
      Get
         Return CStr(Me("getDataFunction"))
      End Get
      Set(ByVal value As String)
         Me("getDataFunction") = value
      End Set
   End Property
   ''' <summary>
   ''' Declared between getData and getMassData, matching the position of HierarchyValues in
   ''' ComponentAction.
   ''' </summary>
   <ConfigurationProperty("hierarchyValuesFunction", DefaultValue:="")> _
   Public Property HierarchyValuesFunction() As String
      Get
         Return CStr(Me("hierarchyValuesFunction"))
      End Get
      Set(ByVal value As String)
         Me("hierarchyValuesFunction") = value
      End Set
   End Property
   <ConfigurationProperty("getMassDataFunction", DefaultValue:="")> _
   Public Property GetMassDataFunction() As String
      Get
         Return CStr(Me("getMassDataFunction"))
      End Get
      Set(ByVal value As String)
         Me("getMassDataFunction") = value
      End Set
   End Property
   ''' <summary>
   ''' Holds the function module for ComponentAction.ProgramTexts, read like the others as plain
   ''' text from the attribute.
   ''' </summary>
   <ConfigurationProperty("programTextsFunction", DefaultValue:="")> _
   Public Property ProgramTextsFunction() As String
      Get
         Return CStr(Me("programTextsFunction"))
      End Get
      Set(ByVal value As String)
         Me("programTextsFunction") = value
      End Set
   End Property
   <ConfigurationProperty("getSetValuesFunction", DefaultValue:="")> _
   Public Property GetSetValuesFunction() As String
      Get
         Return CStr(Me("getSetValuesFunction"))
      End Get
      Set(ByVal value As String)
         Me("getSetValuesFunction") = value
      End Set
   End Property
   ''' <summary>
   ''' GetUpdateableFunction and SetDataFunction cover the two actions that concern writing; SetData
   ''' is the last member of ComponentAction and this is the last property.
   ''' </summary>
   <ConfigurationProperty("getUpdateableFunction", DefaultValue:="")> _
   Public Property GetUpdateableFunction() As String
      Get
         Return CStr(Me("getUpdateableFunction"))
      End Get
      Set(ByVal value As String)
         Me("getUpdateableFunction") = value
      End Set
   End Property
   <ConfigurationProperty("setDataFunction", DefaultValue:="")> _
   Public Property SetDataFunction() As String
      Get
         Return CStr(Me("setDataFunction"))
      End Get
      Set(ByVal value As String)
         ' Setters write only the in-memory element; the file changes when the owning
         ' Configuration is saved.
         Me("setDataFunction") = value
      End Set
   End Property


#End Region ' Properties

End Class
End Namespace
