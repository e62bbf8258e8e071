#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
''' <summary>
''' The R/3 settings: the back-end components and their function modules.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CR3ConfigSection : Inherits CConfigSection(Of CR3ConfigSection)

#Region " Properties "


   <ConfigurationProperty("backends")> _
   Public ReadOnly Property R3BackendCollection() As CR3BackendConfigCollectionElement
      Get
         Return DirectCast(Me("backends"), CR3BackendConfigCollectionElement)
      End Get
   End Property


#End Region ' Properties

End Class
End Namespace
