''' <summary>
''' Holds one data cell: its column and row, an integer value, its decimal places and a unit. Each
''' cell can render itself as a tab-separated line whose columns match GetHeader.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDataInstance
   Public Column As Integer
   Public Row As Integer
   Public Value As Long
   Public DecimalPlaces As Integer
   Public Unit As String

#Region "Me"

   ''' <summary>
   ''' The column order must stay in step with ToString. Both end with a trailing tab.
   ''' </summary>
   Public Shared Function GetHeader() As String
      Return ("Column" & vbTab _
      & "Row" & vbTab _
      & "Value" & vbTab _
      & "DecimalPlaces" & vbTab _
      & "Unit" & vbTab)
   End Function

   Public Overrides Function ToString() As String
      Return (Me.Column.ToString & vbTab _
      & Me.Row.ToString & vbTab _
      & Me.Value.ToString & vbTab _
      & Me.DecimalPlaces.ToString & vbTab _
      & Me.Unit & vbTab)
   End Function
#End Region ' Me

#Region "my"
   ''' <summary>
   ''' Compares all five fields, with Unit going through EqualOrNullEmpty. aData must not be
   ''' Nothing. This overload is picked only for CDataInstance arguments.
   ''' </summary>
   Public Overloads Function Equals(ByVal aData As CDataInstance) As Boolean
      Return (aData.Column = Me.Column _
      AndAlso aData.Row = Me.Row _
      AndAlso aData.Value = Me.Value _
      AndAlso aData.DecimalPlaces = Me.DecimalPlaces _
      AndAlso BaseGlobals.EqualOrNullEmpty(aData.Unit, Me.Unit))
   End Function
#End Region ' my

End Class
