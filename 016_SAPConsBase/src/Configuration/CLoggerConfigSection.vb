#Region " Imports "

Imports System.Configuration


#End Region ' Imports

Namespace Configuration
''' <summary>
''' The logger configuration: the lowest level logged and the file the root appender writes to.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CLoggerConfigSection : Inherits CConfigSection(Of CLoggerConfigSection)

#Region " Properties "


   <ConfigurationProperty("level")> _
   Public ReadOnly Property Level() As CConfigStringElement
      Get
         Return DirectCast(Me("level"), CConfigStringElement)
      End Get
   End Property
   <ConfigurationProperty("logFile")> _
   Public ReadOnly Property LogFile() As CConfigStringElement
      Get
         Return DirectCast(Me("logFile"), CConfigStringElement)
      End Get
   End Property


#End Region ' Properties

End Class
End Namespace
