Imports System.Drawing
Imports System.Windows.Forms

Namespace dramevel.bi.et.common

  ''' <summary>
  ''' The one small (16x16) image list of the BEx tools. Its first cBaseImageCount places hold the common icon strip,
  ''' whose art is not shipped: they are blank placeholders. Images loaded from files are added once and found again
  ''' by their name.
  ''' </summary>
  Public Class BExSharedImageList
    Public Const cBaseImageCount As Integer = 600
    Private Shared sList As ImageList
    Private Shared ReadOnly sIndexes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Public Shared ReadOnly Property SmallImageList() As ImageList
      Get
        If sList Is Nothing Then
          Dim lList As New ImageList()
          lList.ImageSize = New Size(16, 16)
          lList.ColorDepth = ColorDepth.Depth32Bit
          Dim lBlank As New Bitmap(16, 16)
          For i As Integer = 1 To cBaseImageCount
            lList.Images.Add(lBlank)
          Next
          sList = lList
        End If
        Return sList
      End Get
    End Property

    ''' <summary>The list index of the image in the file (a URN is resolved); it is loaded on first use.</summary>
    Public Shared Function ImageListIndexOrLoadFromFile(ByVal iFilename As String) As Integer
      SyncLock sIndexes
        Dim lIndex As Integer
        If sIndexes.TryGetValue(iFilename, lIndex) Then Return lIndex
        Using lImage As Image = Image.FromFile(BExFileServices.ResolveFilename(iFilename))
          SmallImageList.Images.Add(New Bitmap(lImage, SmallImageList.ImageSize))
        End Using
        lIndex = SmallImageList.Images.Count - 1
        sIndexes.Add(iFilename, lIndex)
        Return lIndex
      End SyncLock
    End Function

    Public Shared Function Image2Icon(ByVal iImage As Image) As Icon
      Return Icon.FromHandle(New Bitmap(iImage).GetHicon())
    End Function
  End Class

End Namespace
