' Common abstract base for the configuration element types in this namespace.
#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CConfigElement : Inherits ConfigurationElement

End Class
End Namespace
