' Shows modal WinForms dialogs with a remembered position and size. The Form overload merges
' caller-supplied values, a registry entry named "DLG_DATA_" plus the form name, and
' screen-centred defaults. It clamps the position to the primary screen's working area, brackets
' the modal call with State.DialogStart and State.Free, and saves the final geometry back to the
' same entry. The ColorDialog overload only shows the dialog with or without an owner, while
' GetOptimalWidth and GetOptimalHeight shrink a proposed extent so it ends inside the primary
' working area.
Imports System.Windows.Forms
Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports System.Drawing

Namespace wadconst

    ''' <summary>
    ''' Provides methods for starting WAD Dialogs, with standard handling for positions etc.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class WADDialogStarter

        Public Shared Function ShowDialog(ByRef iDialog As Form, _
                                          Optional ByVal iParentForm As System.Windows.Forms.IWin32Window = Nothing, _
                                          Optional ByVal iPositionSizeData As Integer() = Nothing, _
                                          Optional ByVal iSaveRestoreData As Boolean() = Nothing) As System.Windows.Forms.DialogResult
            '--------------------------------------------------------------------------------------------------------
            'Summary:   Starts a dialog, and containes the positioning and sizing logic.
            '           Position and Size are read from the registry.
            '           In order to be able to work with it, Form must be passed ByRef
            'Input:     iDialog = Form to be started
            '           iParentForm = Owner form of Dialog
            '           iPositionSizeData = see below
            '           iSaveRestoreData = see below
            'Output:    Returns System.Windows.Forms.DialogResult
            '
            '--------------------------------------------------------------------------------------------------------

            Dim dr As DialogResult = System.Windows.Forms.DialogResult.Cancel  'initialize for error handling

            ' There is one registry value per form Name, so forms that share a Name also share
            ' their saved geometry.
            Dim keyname As String = "DLG_DATA_" & iDialog.Name

            ' A value of -1 means not yet known; later steps fill in or skip any value still at
            ' -1.
            Dim newposX, newposY, newwidth, newheight As Integer
            newposX = -1
            newposY = -1
            newwidth = -1
            newheight = -1
            ' A 2-element array supplies X and Y, and a 4-element array supplies width and height
            ' from elements 2 and 3. Any other length leaves all four values at -1.
            If iPositionSizeData IsNot Nothing Then
                If iPositionSizeData.Length = 2 Then
                    'only position is specified
                    newposX = iPositionSizeData(0)
                    newposY = iPositionSizeData(1)
                End If
                If iPositionSizeData.Length = 4 Then
                    'position and size are given
                    newwidth = iPositionSizeData(2)
                    newheight = iPositionSizeData(3)
                End If
            End If

            ' These flags are read from iSaveRestoreData by index. Element 0 switches registry
            ' reading and saving, element 1 switches whether the position is applied and clamped,
            ' and element 2 switches whether width and height are applied; missing elements keep
            ' these defaults.
            Dim restoreposition As Boolean = True
            Dim restoresize As Boolean = True
            Dim setsizeonly As Boolean = False
            If iSaveRestoreData IsNot Nothing Then
                If iSaveRestoreData.Length >= 1 Then
                    'sets for position and size restoration
                    restoreposition = iSaveRestoreData(0)
                End If
                If iSaveRestoreData.Length >= 2 Then
                    'sets for position and size restoration
                    restoresize = iSaveRestoreData(1)
                End If
                If iSaveRestoreData.Length >= 3 Then
                    'sets for position and size restoration
                    setsizeonly = iSaveRestoreData(2)
                End If
            End If


            'restore size and position from registry, if active

            If restoreposition = True Then
                ' Expects the format written at the end of this method, for example
                ' "X=100;Y=50;W=400;H=300;", which sets all four values and overrides
                ' caller-supplied ones. The empty piece after the last ';', unknown keys and
                ' pieces without exactly one '=' are skipped, and an unparsable number keeps the
                ' earlier value.
                Dim savedposstringid As String = BExRegistryServices.RegistryGet("WAD", keyname, "")
                If savedposstringid.Length <> 0 Then
                    'restore values
                    Dim separposstr() As String = savedposstringid.Split(";"c)
                    For Each savedelement As String In separposstr
                        Dim separelement() As String = savedelement.Split("="c)
                        If separelement.Length = 2 Then
                            Select Case separelement(0)
                                Case "X"
                                    newposX = GetIntegerFromString(separelement(1), newposX)
                                Case "Y"
                                    newposY = GetIntegerFromString(separelement(1), newposY)
                                Case "W"
                                    newwidth = GetIntegerFromString(separelement(1), newwidth)
                                Case "H"
                                    newheight = GetIntegerFromString(separelement(1), newheight)
                            End Select
                        End If
                    Next
                End If

            End If

            ' Uses the primary screen's working area, which excludes taskbars, so on several
            ' monitors the dialog is centred and clamped on the primary screen.
            Dim deskwidth As Integer = GetWorkingAreaWidth
            Dim deskheight As Integer = GetWorkingAreaHeight

            'center dialog first if no existing values are found so far
            If newposX = -1 Then
                ' Dividing with / produces a Double that is rounded back to Integer. For example,
                ' 1920/2 - 601/2 = 659.5, which is stored as 660.
                newposX = deskwidth / 2 - iDialog.Width / 2
            End If
            If newposY = -1 Then
                newposY = deskheight / 2 - iDialog.Height / 2
            End If

            ' Size is applied before the clamping below, so the bounds check uses the final width
            ' and height. When this flag is False, saved W and H values are read but never
            ' applied.
            If setsizeonly Then
                If newwidth <> -1 Then
                    iDialog.Width = newwidth
                End If
                If newheight <> -1 Then
                    iDialog.Height = newheight
                End If

                'sets the final size 
            End If

            ' if newpositions are existing, then set them now
            If restoresize = True Then
                ' Placement becomes manual only here; when the flag is False the form keeps its
                ' own StartPosition and the computed X and Y go unused. The right and bottom edges
                ' are checked before the left and top, so a dialog larger than the area is pinned
                ' at 0. For example, a width of 2000 on a 1920 area moves X to -80 and then to 0.
                iDialog.StartPosition = FormStartPosition.Manual
                'ensure that position is within borders
                If newposX + iDialog.Width > deskwidth Then
                    newposX = deskwidth - iDialog.Width
                End If
                If newposX < 0 Then
                    newposX = 0
                End If
                If newposY + iDialog.Height > deskheight Then
                    newposY = deskheight - iDialog.Height
                End If
                If newposY < 0 Then
                    newposY = 0
                End If

                'Now sets the final position
                iDialog.SetDesktopLocation(newposX, newposY)
            End If

            ' Marks the application as being in a dialog for the length of the modal call, and
            ' State.Free below ends that state.
            State.DialogStart([Call].BExDialog)

            If iParentForm IsNot Nothing Then
                dr = iDialog.ShowDialog(iParentForm)
                If Not iDialog.ParentForm Is Nothing Then
                    iDialog.ParentForm.Refresh()
                End If

            Else
                dr = iDialog.ShowDialog()
            End If

            ' Lets pending window messages, such as repaints of windows the dialog covered, be
            ' processed before control returns to the caller.
            Application.DoEvents()

            State.Free()

            ' Geometry is saved whatever the DialogResult, including Cancel, and the trailing ';'
            ' matches the parser above.
            If restoreposition Then
                Dim posstring As String = "X=" & iDialog.DesktopLocation.X & ";" & _
                                                "Y=" & iDialog.DesktopLocation.Y & ";" & _
                                                "W=" & iDialog.Width & ";" & _
                                                "H=" & iDialog.Height & ";"
                BExRegistryServices.RegistrySet("WAD", keyname, posstring)
            End If
            Return dr
        End Function

        ''' <summary>
        ''' Only chooses between the owner and no-owner ShowDialog calls and pumps messages
        ''' afterwards; no position, size or registry handling happens here.
        ''' </summary>
        Public Shared Function ShowDialog(ByRef iDialog As ColorDialog, _
                                          Optional ByVal iParentForm As System.Windows.Forms.IWin32Window = Nothing, _
                                          Optional ByVal iPositionSizeData As Integer() = Nothing, _
                                          Optional ByVal iSaveInRegistry As Boolean = True) As System.Windows.Forms.DialogResult
            Dim dr As DialogResult = System.Windows.Forms.DialogResult.Cancel  'initialize for error handling


            If iParentForm IsNot Nothing Then
                dr = iDialog.ShowDialog(iParentForm)
            Else
                dr = iDialog.ShowDialog()
            End If

            Application.DoEvents()
            Return dr
        End Function

        ''' <summary>
        ''' CInt parses with the current culture and rounds fractions, so "12.6" gives 13. Empty or
        ''' non-numeric text throws, and the default is returned instead.
        ''' </summary>
        Private Shared Function GetIntegerFromString(ByVal iValue As String, ByVal iDefaultValue As Integer) As Integer
            Dim retval As Integer

            Try
                retval = CInt(iValue)
            Catch ex As Exception
                retval = iDefaultValue
            End Try

            Return retval
        End Function

        ''' <summary>
        ''' Shortens the width so the right edge stays inside the primary working area. For example,
        ''' a proposed 800 at left 1500 on a 1920-wide area gives 420, and a left position already
        ''' past the area yields zero or a negative width.
        ''' </summary>
        Public Shared Function GetOptimalWidth(ByVal iProposedWidth As Integer, _
                                                      ByVal iCurrentLeftPosition As Integer) As Integer
            If iProposedWidth + iCurrentLeftPosition > WADDialogStarter.GetWorkingAreaWidth Then
                Return WADDialogStarter.GetWorkingAreaWidth - iCurrentLeftPosition
            End If
            Return iProposedWidth
        End Function

        Private Shared ReadOnly Property GetWorkingAreaWidth() As Integer
            Get
                Return Screen.PrimaryScreen.WorkingArea.Width
            End Get
        End Property

        ''' <summary>
        ''' Applies the same rule vertically: a proposed 600 at top 600 on a 1040-high area gives
        ''' 440.
        ''' </summary>
        Public Shared Function GetOptimalHeight(ByVal iProposedHeight As Integer, _
                                                      ByVal iCurrentTopposition As Integer) As Integer
            If iProposedHeight + iCurrentTopposition > WADDialogStarter.GetWorkingAreaHeight Then
                Return WADDialogStarter.GetWorkingAreaHeight - iCurrentTopposition
            End If
            Return iProposedHeight
        End Function

        Private Shared ReadOnly Property GetWorkingAreaHeight() As Integer
            Get
                Return Screen.PrimaryScreen.WorkingArea.Height
            End Get
        End Property
    End Class

End Namespace
