#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
''' <summary>
''' One stored logon: the system id, the user and how the system is reached.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CLogonConfigElement : Inherits CConfigElement

#Region " Properties "


   ''' <summary>
   ''' Id is required but is not the key: Title below is the key, so two stored logons can carry the
   ''' same system id as long as their titles differ.
   ''' </summary>
   <ConfigurationProperty("id", IsRequired:=True)> _
   Public Property Id() As String
      Get
         ' The base indexer returns the value read from the file; because the attribute is
         ' required, loading fails on an element without it before this getter can run.
         Return CStr(Me("id"))
      End Get
      Set(ByVal value As String)
         ' Assigning through the indexer changes only the in-memory element; the file changes only
         ' when the owning Configuration is saved.
         Me("id") = value
      End Set
   End Property
   ''' <summary>
   ''' An absent user attribute reads back as the empty default string rather than Nothing, so
   ''' callers can test for "" without a null check.
   ''' </summary>
   <ConfigurationProperty("user", DefaultValue:="")> _
   Public Property User() As String
      Get
         Return CStr(Me("user"))
      End Get
      Set(ByVal value As String)
         Me("user") = value
      End Set
   End Property
   ''' <summary>
   ''' Title is the key of the element, so it is what names the logon in its collection; it is also
   ''' required.
   ''' </summary>
   <ConfigurationProperty("title", IsKey:=True, IsRequired:=True)> _
   Public Property Title() As String
      Get
         Return CStr(Me("title"))
      End Get
      Set(ByVal value As String)
         Me("title") = value
      End Set
   End Property
   ''' <summary>
   ''' Stored as the enum member's name in the file and turned back into LogonType here; a logon
   ''' without the attribute reads as ConnLDA.
   ''' </summary>
   <ConfigurationProperty("logonType", DefaultValue:=LogonType.ConnLDA)> _
   Public Property LogonType() As LogonType
      Get
         Return CType(Me("logonType"), LogonType)
      End Get
      Set(ByVal value As LogonType)
         Me("logonType") = value
      End Set
   End Property
   ''' <summary>
   ''' A missing subtype reads as LogonSubtype.Unknown, so code reading this must handle Unknown as
   ''' well as the named subtypes.
   ''' </summary>
   <ConfigurationProperty("logonSubtype", DefaultValue:=LogonSubtype.Unknown)> _
   Public Property LogonSubtype() As LogonSubtype
      Get
         Return CType(Me("logonSubtype"), LogonSubtype)
      End Get
      Set(ByVal value As LogonSubtype)
         Me("logonSubtype") = value
      End Set
   End Property
   ''' <summary>
   ''' Client, language and codepage are kept as raw text; nothing here checks their format or
   ''' length.
   ''' </summary>
   <ConfigurationProperty("client", DefaultValue:="")> _
   Public Property Client() As String
      Get
         Return CStr(Me("client"))
      End Get
      Set(ByVal value As String)
         Me("client") = value
      End Set
   End Property
   <ConfigurationProperty("language", DefaultValue:="")> _
   Public Property Language() As String
      Get
         Return CStr(Me("language"))
      End Get
      Set(ByVal value As String)
         Me("language") = value
      End Set
   End Property
   <ConfigurationProperty("codepage", DefaultValue:="")> _
   Public Property Codepage() As String
      Get
         Return CStr(Me("codepage"))
      End Get
      Set(ByVal value As String)
         Me("codepage") = value
      End Set
   End Property
   <ConfigurationProperty("group", DefaultValue:="")> _
   Public Property Group() As String
      Get
         Return CStr(Me("group"))
      End Get
      Set(ByVal value As String)
         Me("group") = value
      End Set
   End Property
   <ConfigurationProperty("server", DefaultValue:="")> _
   Public Property Server() As String
      Get
         Return CStr(Me("server"))
      End Get
      Set(ByVal value As String)
         Me("server") = value
      End Set
   End Property
   ''' <summary>
   ''' Kept as a string, so a value such as "00" keeps its leading zero instead of becoming the
   ''' number 0.
   ''' </summary>
   <ConfigurationProperty("number", DefaultValue:="")> _
   Public Property Number() As String
      Get
         Return CStr(Me("number"))
      End Get
      Set(ByVal value As String)
         Me("number") = value
      End Set
   End Property
   ''' <summary>
   ''' Gateway host and service default to empty like the other connection fields; this element does
   ''' not check them against the logon type.
   ''' </summary>
   <ConfigurationProperty("gwHost", DefaultValue:="")> _
   Public Property GWHost() As String
      Get
         Return CStr(Me("gwHost"))
      End Get
      Set(ByVal value As String)
         Me("gwHost") = value
      End Set
   End Property
   <ConfigurationProperty("gwService", DefaultValue:="")> _
   Public Property GWService() As String
      Get
         Return CStr(Me("gwService"))
      End Get
      Set(ByVal value As String)
         Me("gwService") = value
      End Set
   End Property
   ''' <summary>
   ''' Empty by default; nothing in this element ties a filled SNC name to any other field.
   ''' </summary>
   <ConfigurationProperty("sncName", DefaultValue:="")> _
   Public Property SNCName() As String
      Get
         Return CStr(Me("sncName"))
      End Get
      Set(ByVal value As String)
         Me("sncName") = value
      End Set
   End Property


#End Region ' Properties

End Class
End Namespace
