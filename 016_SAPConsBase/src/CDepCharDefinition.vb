' Links a characteristic to a dependent characteristic. A default indexed property records, for
' each usage type, whether the link applies.
#Region " Imports "



#End Region ' Imports

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDepCharDefinition

#Region " Construction "


   Public Sub New()
   End Sub

#End Region ' Construction

#Region " Members "

   Private m_CharId As String
   Private m_DepCharId As String
   ''' <summary>
   ''' Five flags, indexed 0 to 4, all initially False. A UsageType whose integer value is outside
   ''' that range makes Usage throw IndexOutOfRangeException.
   ''' </summary>
   Private ReadOnly m_Usage(4) As Boolean

#End Region ' Members

#Region " Properties "


   Public Property CharId() As String
      Get
         Return Me.m_CharId
      End Get
      Set(ByVal value As String)
         Me.m_CharId = value
      End Set
   End Property
   Public Property DepCharId() As String
      Get
         Return Me.m_DepCharId
      End Get
      Set(ByVal value As String)
         Me.m_DepCharId = value
      End Set
   End Property
   Default Public Property Usage(ByVal aUsage As UsageType) As Boolean
      Get
         Return Me.m_Usage(CInt(aUsage))
      End Get
      Set(ByVal Value As Boolean)
         Me.m_Usage(CInt(aUsage)) = Value
      End Set
   End Property

#End Region ' Properties

End Class
