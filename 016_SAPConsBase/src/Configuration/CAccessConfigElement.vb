' Configuration element with two string attributes, database and user, each empty by default. Its
' typed properties read and write them through the base indexer.
#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CAccessConfigElement : Inherits CConfigElement

#Region " Members "

   ''' <summary>
   ''' Shared by all instances and built once in the static constructor. Properties returns it, so
   ''' the configuration system knows exactly these two attributes and their defaults.
   ''' </summary>
   Shared ReadOnly m_Properties As ConfigurationPropertyCollection

#End Region ' Members


#Region " Construction "


   Shared Sub New()
      m_Properties = New ConfigurationPropertyCollection()
      m_Properties.Add(New ConfigurationProperty("database", GetType([String]), [String].Empty))
      m_Properties.Add(New ConfigurationProperty("user", GetType([String]), [String].Empty))
   End Sub

#End Region ' Construction


#Region " Properties "


   Protected Overrides ReadOnly Property Properties() As ConfigurationPropertyCollection
      Get
         Return m_Properties
      End Get
   End Property
   Public Property Database() As String
      Get
         ' When the attribute is missing from the file, the declared default applies, so this
         ' returns an empty string rather than Nothing.
         Return CStr(Me("database"))
      End Get
      Set(ByVal value As String)
         Me("database") = value
      End Set
   End Property
   Public Property User() As String
      Get
         Return CStr(Me("user"))
      End Get
      Set(ByVal value As String)
         Me("user") = value
      End Set
   End Property


#End Region ' Properties

End Class
End Namespace
