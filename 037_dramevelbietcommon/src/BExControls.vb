Imports System.Windows.Forms

Namespace dramevel.bi.et.common.BExControls

  ''' <summary>File selection boxes. The extension list is a dialog filter ("XML|*.xml") or a list of extensions ("xml;dat").</summary>
  Public Class BExFileSelectBox
    ''' <summary>Asks for an existing file; returns it (and sets iFilename), or "" when cancelled.</summary>
    Public Shared Function GetExistingFile(ByVal iOwner As IWin32Window, ByRef iFilename As String, ByVal iExtensionList As String) As String
      Using lDialog As New OpenFileDialog()
        Return Ask(lDialog, iOwner, iFilename, iExtensionList)
      End Using
    End Function

    ''' <summary>Asks for a file to write, new or existing; returns it (and sets iFilename), or "" when cancelled.</summary>
    Public Shared Function GetNewOrOldFile(ByVal iOwner As IWin32Window, ByRef iFilename As String, ByVal iExtensionList As String) As String
      Using lDialog As New SaveFileDialog()
        lDialog.OverwritePrompt = False
        Return Ask(lDialog, iOwner, iFilename, iExtensionList)
      End Using
    End Function

    Private Shared Function Ask(ByVal iDialog As FileDialog, ByVal iOwner As IWin32Window, ByRef iFilename As String, ByVal iExtensionList As String) As String
      iDialog.FileName = If(iFilename, "")
      iDialog.Filter = ToFilter(iExtensionList)
      appl.State.DialogStart(appl.Call.BExDialog)
      Try
        If iDialog.ShowDialog(iOwner) <> DialogResult.OK Then Return String.Empty
      Finally
        appl.State.Free()
      End Try
      iFilename = iDialog.FileName
      Return iFilename
    End Function

    Private Shared Function ToFilter(ByVal iExtensionList As String) As String
      If String.IsNullOrEmpty(iExtensionList) Then Return "*.*|*.*"
      If iExtensionList.Contains("|") Then Return iExtensionList
      Dim lParts As New List(Of String)
      For Each lExt As String In iExtensionList.Split(";"c, ","c)
        Dim lTrim As String = lExt.Trim().TrimStart("*"c, "."c)
        If lTrim <> "" Then lParts.Add("*." & lTrim)
      Next
      Dim lPattern As String = String.Join(";", lParts.ToArray())
      Return lPattern & "|" & lPattern & "|*.*|*.*"
    End Function
  End Class

End Namespace

Namespace dramevel.bi.et.common

  Public Class BExGlobal
    ''' <summary>Sets a form up as a BEx dialog.</summary>
    Public Shared Sub InitDialog(ByVal iForm As Form, ByVal iIcon As Drawing.Icon, ByVal iNoMinimize As Boolean, ByVal iNoMaximize As Boolean, _
                                 ByVal iShowInTaskbar As Boolean, ByVal iSizingGrip As Boolean)
      If iIcon IsNot Nothing Then iForm.Icon = iIcon
      iForm.MinimizeBox = Not iNoMinimize
      iForm.MaximizeBox = Not iNoMaximize
      iForm.ShowInTaskbar = iShowInTaskbar
      iForm.SizeGripStyle = If(iSizingGrip, SizeGripStyle.Show, SizeGripStyle.Hide)
      iForm.KeyPreview = True
    End Sub
  End Class

End Namespace
