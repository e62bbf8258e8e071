' Carries the result of a mass read: vector definitions, data cells, messages and an exception
' text that starts empty. Clear empties all four so the instance can be reused.
Imports System.Collections.Generic

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CGetMassDataResult : Implements ICloneable
   Public ReadOnly Definitions As New List(Of CVector)
   Public ReadOnly Data As New List(Of CDataInstance)
   Public ReadOnly Messages As New List(Of CMessageInfo)
   Public Exception As String = String.Empty
#Region "Me"

   ''' <summary>
   ''' Sets the object to an empty state.
   ''' </summary>
   Public Sub Clear()
      Me.Definitions.Clear()
      Me.Data.Clear()
      Me.Messages.Clear()
      Me.Exception = String.Empty
   End Sub
#End Region ' Me

#Region "Interfaces"

   ''' <summary>
   ''' Copies the three lists into new lists. The CVector, cell and message objects inside are
   ''' shared, not duplicated.
   ''' </summary>
   Public Function Clone() As Object Implements System.ICloneable.Clone
      Dim result As CGetMassDataResult = New CGetMassDataResult
      result.Definitions.AddRange(Me.Definitions)
      result.Data.AddRange(Me.Data)
      result.Messages.AddRange(Me.Messages)
      result.Exception = Me.Exception

      Return result
   End Function
#End Region ' Interfaces

End Class
