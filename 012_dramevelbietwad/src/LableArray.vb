''' <summary>
''' A control array of labels (as upgraded forms use them): each label is set in at an index.
''' </summary>
Public Class LableArray
    Private ReadOnly mLabels As New Dictionary(Of Short, System.Windows.Forms.Label)
    Private ReadOnly mContainer As Object

    Public Sub New(ByVal iContainer As Object)
        mContainer = iContainer
    End Sub

    Public Sub SetIndex(ByVal iLabel As System.Windows.Forms.Label, ByVal iIndex As Short)
        mLabels(iIndex) = iLabel
    End Sub

    Public Function GetIndex(ByVal iLabel As System.Windows.Forms.Label) As Short
        For Each lEntry As KeyValuePair(Of Short, System.Windows.Forms.Label) In mLabels
            If lEntry.Value Is iLabel Then Return lEntry.Key
        Next
        Return -1
    End Function

    Default Public ReadOnly Property Item(ByVal iIndex As Short) As System.Windows.Forms.Label
        Get
            Return mLabels(iIndex)
        End Get
    End Property
End Class
