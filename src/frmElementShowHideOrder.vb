' Runs a modal dialog where the user splits elements into a shown list and a hidden list and sets
' the order of the shown ones. The constructor fills both lists from the element array through
' _StructureToForm. Buttons and mouse drags then move items between the lists or within lstToShow.
' After ShowDialog returns, the caller reads _SaveIsPressed and calls _FormToStructure to write
' visibility and order back into the same array. Both lists share one set of mouse and key
' handlers, which read and write the state record picked by stPrivate.iListBox. All moves inside a
' list go through _ItemShift, and each item's code is its element's index in the array.
Option Explicit On
Imports System
Imports System.Windows.Forms
Imports WelsaLio_GP._Misc

Friend Class frmElementShowHideOrder
    Inherits Form

    ''' <summary>
    ''' Used as the index into vListBox, so each list keeps its own mouse and key state.
    ''' </summary>
    Private Enum EnumListBox
        Show = 0
        Hide
    End Enum

    ''' <summary>
    ''' Holds which list last got focus; the shared handlers use it to pick the state record they
    ''' update.
    ''' </summary>
    Private Structure S_Private
        Dim iListBox As EnumListBox
    End Structure
    Private stPrivate As S_Private

    ''' <summary>
    ''' Per-list state kept between events. SelectedIndex is the row of the last press, which serves
    ''' as both the drag start and the Shift-range anchor.
    ''' </summary>
    Private Structure S_ListBox
        Dim bMouseDown As Boolean          'VERIFIES THE USER DID A MouseDown IN THE LISTBOX
        Dim bCtrlPressed As Boolean
        Dim bShiftPressed As Boolean
        ''' <summary>
        ''' Set when a multi-item selection in the shown list must survive the next plain click or
        ''' drag.
        ''' </summary>
        Dim bSelectionKeep As Boolean
        Dim SelectedIndex As Int32
    End Structure

    ''' <summary>
    ''' Becomes True only in btnSave_Click; Cancel or closing the window leaves it False.
    ''' </summary>
    Public Property _SaveIsPressed() As Boolean = False

    ''' <summary>
    ''' One record per EnumListBox value; its upper bound comes from _Enum_GetMax on that enum.
    ''' </summary>
    Private vListBox(_Enum_GetMax(GetType(EnumListBox))) As S_ListBox

    Public Sub New(ByVal Title As String, ByVal CaptionSave As String, ByVal CaptionCancel As String,
                   ByVal CaptionShow As String, ByVal CaptionHide As String, ByVal vElement() As _Forms.ElementShowHideOrder.S_Element)
        ' Cette méthode est requise par le Concepteur Windows Form.
        InitializeComponent()

        ' An exception while setting captions is ignored, so the lists are still filled.
        Try
            Me.Text = Title
            lblToHide.Text = CaptionHide
            lblToShow.Text = CaptionShow
            btnSave.Text = CaptionSave
            btnCancel.Text = CaptionCancel
        Catch ex As Exception
        End Try

        ' The lists are filled before the per-list state is reset, so no handler state exists yet
        ' while items are added.
        Call _StructureToForm(vElement)

        With vListBox
            Dim i As Int32
            For i = 0 To .Length - 1
                vListBox(i).bMouseDown = False
            Next i
        End With
    End Sub

    ''' <summary>
    ''' Fills lstToShow with one placeholder per element (code -100) and puts each enabled visible
    ''' element into the slot named by its DisplayIndex. Unused slots are then removed. Example with
    ''' 3 elements: element 0 is visible at 2, element 1 is hidden, and element 2 is visible at 0.
    ''' Slots 0 and 2 are filled, slot 1 is removed, the shown list becomes [2, 0] and the hidden
    ''' list becomes [1]. A visible DisplayIndex outside 0..Length-1 throws here. When two elements
    ''' share a DisplayIndex, the later one overwrites the earlier one.
    ''' </summary>
    Private Sub _StructureToForm(ByVal vElement() As _Forms.ElementShowHideOrder.S_Element)
        Dim Item As CItem = Nothing
        Dim i As Integer

        For i = 0 To vElement.Length - 1
            Item = New CItem(-100, "")
            Me.lstToShow.Items.Add(Item)
            Item = Nothing
        Next

        For i = 0 To vElement.Length - 1
            With vElement(i)
                If .bEnabled Then
                    Item = New CItem(i, .Title)
                    If .bVisible Then
                        Me.lstToShow.Items(.DisplayIndex) = Item
                    Else
                        Me.lstToHide.Items.Add(Item)
                    End If
                    Item = Nothing
                End If
            End With
        Next

        ' Walks backwards so each RemoveAt does not shift the slots still to be checked.
        For i = vElement.Length - 1 To 0 Step -1
            If Me.lstToShow.Items(i).oCode = -100 Then
                Me.lstToShow.Items.RemoveAt(i)
            End If
        Next

        Item = Nothing
    End Sub


    ''' <summary>
    ''' Empties both lists and drops vListBox, so it must run after _FormToStructure and once the
    ''' dialog is closed.
    ''' </summary>
    Private Sub Local_Finalize()
        Try
            Me.lstToHide.Items.Clear()
            Me.lstToShow.Items.Clear()
            vListBox = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Public Sub _Dispose()
        Call Local_Finalize()
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' A DialogResult ends ShowDialog and only hides the form (Hide() under Mono leaves the other
        ' forms disabled), so the caller can still read _SaveIsPressed and call _FormToStructure.
        Me._SaveIsPressed = True
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Ends ShowDialog with _SaveIsPressed still False.
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Appends the selected hidden items to the end of lstToShow in selection order. Then it
    ''' removes them from the highest index down, so the remaining SelectedIndices still point at
    ''' the right rows.
    ''' </summary>
    Private Sub btnMoveToShow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMoveToShow.Click
        Dim i As Int32

        For i = 0 To Me.lstToHide.SelectedIndices.Count - 1
            Me.lstToShow.Items.Add(Me.lstToHide.Items(Me.lstToHide.SelectedIndices(i)))
        Next i

        For i = Me.lstToHide.SelectedIndices.Count - 1 To 0 Step -1
            Me.lstToHide.Items.RemoveAt(Me.lstToHide.SelectedIndices(i))
        Next i
    End Sub

    ''' <summary>
    ''' Gives every element one running DisplayIndex. Shown items get 0..n-1 in list order, hidden
    ''' items continue the count, and disabled elements get the rest in array order, keeping their
    ''' bVisible. Example: shown [2, 0], hidden [1], element 3 disabled gives 2→0, 0→1, 1→2 and 3→3.
    ''' vElement must be the array given to the constructor, since oCode is used as its index.
    ''' </summary>
    Friend Sub _FormToStructure(ByRef vElement() As _Forms.ElementShowHideOrder.S_Element)
        Dim iIndex As Integer = -1
        Dim iElement As Integer
        Dim i As Integer

        For i = 0 To Me.lstToShow.Items.Count - 1
            iIndex += 1
            iElement = CInt(Me.lstToShow.Items(i).oCode)
            With vElement(iElement)
                .bVisible = True
                .DisplayIndex = iIndex
            End With
        Next

        For i = 0 To Me.lstToHide.Items.Count - 1
            iIndex += 1
            iElement = CInt(Me.lstToHide.Items(i).oCode)
            With vElement(iElement)
                .bVisible = False
                .DisplayIndex = iIndex
            End With
        Next

        For i = 0 To vElement.Length - 1
            If Not vElement(i).bEnabled Then
                iIndex += 1
                vElement(i).DisplayIndex = iIndex
            End If
        Next
    End Sub

    ''' <summary>
    ''' Moves the item at iIndex (single mode) or every selected item (multi mode) by iSelected −
    ''' iIndex rows. When moving down, the loop runs from the end so items already moved are not met
    ''' again. Example: items A–E with B and D selected, iIndex 1, iSelected 2. D moves to 4, then B
    ''' moves to 2, giving A C B E D.
    ''' </summary>
    Private Sub _ItemShift(ByVal oList As ListBox, ByRef iIndex As Int64, ByVal iSelected As Int64)
        Dim iStep As Int16
        Dim iLoop, iLoopStart, iLoopEnd As Int64
        Dim iDelta As Int32
        Dim bOk As Boolean
        Dim oItem As CItem = Nothing

        If iSelected = iIndex Then Exit Sub
        Try
            iStep = 1
            Select Case oList.SelectionMode
                Case SelectionMode.One
                    iLoopStart = iIndex
                    iLoopEnd = iIndex
                Case Else
                    iLoopStart = 0
                    iLoopEnd = oList.Items.Count - 1
                    If iSelected > iIndex Then
                        iStep = -1
                        iLoopStart = oList.Items.Count - 1
                        iLoopEnd = 0
                    End If
            End Select
            iDelta = CInt(iIndex - iSelected)
            'CONTROLS IF THE SELECTED ITEMS CAN MOVE THE DELTA
            bOk = True
            For iLoop = iLoopStart To iLoopEnd Step iStep
                If oList.SelectionMode = SelectionMode.One OrElse oList.GetSelected(iLoop) Then
                    ' If any selected item would land outside 0..Count-1, bOk is False and nothing
                    ' moves at all.
                    If ((iLoop - iDelta) < 0) OrElse Not ((iLoop - iDelta) < oList.Items.Count) Then
                        bOk = False
                        Exit For
                    End If
                End If
            Next

            'LAUNCHES THE MOVEMENT
            If bOk Then
                For iLoop = iLoopStart To iLoopEnd Step iStep
                    If oList.SelectionMode = SelectionMode.One OrElse oList.GetSelected(iLoop) Then
                        oItem = CType(oList.Items(iLoop), CItem)
                        oList.Items.RemoveAt(iLoop)
                        oList.Items.Insert((iLoop - iDelta), oItem)
                        ' Reselects the item at its new row, since the remove and insert drop its
                        ' selection.
                        oList.SetSelected((iLoop - iDelta), True)
                    End If
                Next iLoop
            End If
        Catch ex As Exception
        End Try

        oList.Refresh()
        ' The caller's stored index follows the target even when nothing moved, so the next drag
        ' step is measured from here.
        iIndex = iSelected
        oItem = Nothing
    End Sub

    'THIS FUNCTION IS PERFORMED FOR ALL THE SUB ROUTINES OF EVENTS OF ALL THE SAME CONTROLS
    Private Sub lstToHide_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstToHide.GotFocus
        ' Switching focus changes which state record the shared handlers use, and clears any kept
        ' selection.
        stPrivate.iListBox = EnumListBox.Hide
        vListBox(stPrivate.iListBox).bSelectionKeep = False
    End Sub

    Private Sub lstToShow_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstToShow.GotFocus
        stPrivate.iListBox = EnumListBox.Show
        vListBox(stPrivate.iListBox).bSelectionKeep = False
    End Sub

    Private Sub lstToShow_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lstToShow.KeyDown
        ' Ctrl and Shift are tracked only in MultiSimple mode, where MouseDown uses them to mimic
        ' extended selection. sender is late-bound, so one handler serves both lists.
        If sender.SelectionMode = Windows.Forms.SelectionMode.MultiSimple Then
            vListBox(stPrivate.iListBox).bCtrlPressed = e.Control
            vListBox(stPrivate.iListBox).bShiftPressed = e.Shift
        End If
    End Sub

    Private Sub lstToShow_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lstToShow.KeyUp
        If sender.SelectionMode = Windows.Forms.SelectionMode.MultiSimple Then
            vListBox(stPrivate.iListBox).bCtrlPressed = e.Control
            vListBox(stPrivate.iListBox).bShiftPressed = e.Shift
        End If
    End Sub

    ''' <summary>
    ''' In MultiSimple mode, Shift+click selects the range from the stored anchor to the clicked
    ''' row. Ctrl+click selects the clicked row only when nothing is selected yet. A plain click
    ''' leaves only the clicked row selected unless a kept selection applies. In One mode it just
    ''' records the control's selected index.
    ''' </summary>
    Private Sub lstToShow_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstToShow.MouseDown
        vListBox(stPrivate.iListBox).bMouseDown = True
        Select Case sender.SelectionMode
            Case SelectionMode.MultiSimple
                'checks on the keyboard which is pressed for an MultiSimple multiselection
                Dim iIndexPoint As Int64
                Dim iLoop As Int64
                Dim iLoopDeb, iLoopFin As Int64
                Dim iStep As Int16
                Try
                    ' IndexFromPoint gives -1 when the press is below the last item.
                    iIndexPoint = sender.IndexFromPoint(e.X, e.Y)
                Catch ex As Exception
                End Try

                Try
                    'MANAGES THE Listbox In SelectionMode multiselection
                    If vListBox(stPrivate.iListBox).SelectedIndex < 0 Then
                        vListBox(stPrivate.iListBox).SelectedIndex = 0
                    End If
                    If iIndexPoint >= 0 AndAlso sender.Items.Count >= 0 Then
                        If vListBox(stPrivate.iListBox).bCtrlPressed OrElse vListBox(stPrivate.iListBox).bShiftPressed Then
                            If vListBox(stPrivate.iListBox).bShiftPressed Then
                                iLoopDeb = vListBox(stPrivate.iListBox).SelectedIndex
                                iLoopFin = iIndexPoint
                                iStep = 1
                                ' Example: anchor 5 and click at 2 give step -1, selecting rows 5,
                                ' 4, 3 and 2.
                                If iIndexPoint < vListBox(stPrivate.iListBox).SelectedIndex Then iStep = -1
                                For iLoop = iLoopDeb To iLoopFin Step iStep
                                    If Not sender.GetSelected(iLoop) Then sender.SetSelected(iLoop, True)
                                Next
                            Else
                                If sender.SelectedItems.Count = 0 Then
                                    iLoopDeb = iIndexPoint
                                    sender.SelectedItems.Clear()
                                    sender.SetSelected(iLoopDeb, True)
                                End If
                            End If

                            If sender.SelectedItems.Count > 1 Then
                                ' Only the shown list keeps a multi-selection, because only it
                                ' supports dragging a group.
                                If stPrivate.iListBox = EnumListBox.Show Then vListBox(stPrivate.iListBox).bSelectionKeep = True
                            Else
                                vListBox(stPrivate.iListBox).bSelectionKeep = False
                            End If
                        Else
                            'SINGLE CLICK : MANAGES THE MULTIPLES SELECTION
                            If vListBox(stPrivate.iListBox).bSelectionKeep Then
                                If sender.GetSelected(iIndexPoint) Then
                                    vListBox(stPrivate.iListBox).bSelectionKeep = False
                                Else
                                    sender.setSelected(iIndexPoint, True)
                                End If
                            End If
                            If vListBox(stPrivate.iListBox).bSelectionKeep = False Then
                                iLoopDeb = iIndexPoint
                                sender.SelectedItems.Clear()
                                sender.SetSelected(iLoopDeb, True)
                            Else
                                vListBox(stPrivate.iListBox).bSelectionKeep = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try

                ' Becomes the drag start and the next Shift anchor; it is -1 when the press hit no
                ' item.
                vListBox(stPrivate.iListBox).SelectedIndex = iIndexPoint

            Case SelectionMode.One
                Try
                    ' If reading SelectedIndex fails, -1 marks that no drag can start.
                    vListBox(stPrivate.iListBox).SelectedIndex = sender.SelectedIndex
                Catch ex As Exception
                    vListBox(stPrivate.iListBox).SelectedIndex = -1
                End Try
        End Select
    End Sub

    Private Sub lstToHide_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lstToHide.KeyDown
        lstToShow_KeyDown(sender, e)
    End Sub

    Private Sub lstToHide_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lstToHide.KeyUp
        lstToShow_KeyUp(sender, e)
    End Sub

    Private Sub lstToHide_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstToHide.MouseDown
        lstToShow_MouseDown(sender, e)
    End Sub

    Private Sub lstToShow_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstToShow.MouseMove
        lstToHide_MouseMove(sender, e)
    End Sub

    Private Sub lstToShow_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstToShow.MouseUp
        lstToHide_MouseUp(sender, e)
    End Sub

    Private Sub lstToHide_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles lstToHide.MouseMove
        ' Only the shown list reorders by dragging; a press in the hidden list does nothing here.
        ' Each move calls _ItemShift, which resets the stored index to the target. So the group
        ' follows the pointer one step at a time.
        Dim iListBoxIndexTarget As Int64 = -1
        Select Case stPrivate.iListBox
            Case EnumListBox.Hide

            Case EnumListBox.Show
                If vListBox(stPrivate.iListBox).bMouseDown Then
                    Dim bDeplacementOK As Boolean = False
                    Select Case sender.SelectionMode
                        Case SelectionMode.MultiSimple
                            Try
                                iListBoxIndexTarget = sender.IndexFromPoint(e.X, e.Y)
                                If iListBoxIndexTarget < 0 Then
                                    ' Captured mouse moves past an edge map to the item 4 pixels
                                    ' inside that edge, so dragging off the bottom or top still
                                    ' targets the nearest visible row.
                                    If e.Y >= (sender.Height - 4) Then
                                        iListBoxIndexTarget = sender.IndexFromPoint(e.X, (sender.Height - 4))
                                    ElseIf e.Y <= 4 Then
                                        iListBoxIndexTarget = sender.IndexFromPoint(e.X, 4)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                            bDeplacementOK = True
                        Case SelectionMode.One
                            If vListBox(stPrivate.iListBox).SelectedIndex >= 0 Then
                                ' In One mode the control's own selection, already changed by the
                                ' drag, is the target.
                                iListBoxIndexTarget = sender.SelectedIndex
                                bDeplacementOK = True
                            End If
                    End Select

                    ' A press off the items (start index -1) began no drag, so nothing moves.
                    If iListBoxIndexTarget >= 0 AndAlso vListBox(stPrivate.iListBox).SelectedIndex >= 0 Then
                        Select Case stPrivate.iListBox
                            Case EnumListBox.Show
                                ' Marks a dragged group so the next plain click does not reduce it
                                ' to one row.
                                If sender.SelectedItems.Count > 1 Then
                                    vListBox(stPrivate.iListBox).bSelectionKeep = True
                                End If
                                Me._ItemShift(lstToShow, vListBox(stPrivate.iListBox).SelectedIndex, iListBoxIndexTarget)
                            Case EnumListBox.Hide
                        End Select
                    End If
                End If
        End Select
    End Sub

    Private Sub lstToHide_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstToHide.MouseUp
        ' Ends the drag, so later MouseMove events stop moving items.
        vListBox(stPrivate.iListBox).bMouseDown = False
    End Sub

    ''' <summary>
    ''' Moves the item at the stored anchor one row up, together with the other selected items in
    ''' multi mode. From the first row it wraps: with 5 items, row 0 targets row 4, which moves the
    ''' item by +4. In multi mode that works only if every selected item fits.
    ''' </summary>
    Private Sub btnMoveBefore_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMoveBefore.Click
        Dim iIndex As Int32
        Dim iListboxCount As Int32
        Dim iSelectedIndex As Int32

        iListboxCount = Me.lstToShow.Items.Count
        iSelectedIndex = vListBox(EnumListBox.Show).SelectedIndex
        If iSelectedIndex >= 0 AndAlso iSelectedIndex < iListboxCount Then
            'If we reach the start of the listbox, the loop restarts at the end of the listbox
            If (iSelectedIndex - 1) < 0 Then
                iIndex = iListboxCount - 1
            Else
                iIndex = iSelectedIndex - 1
            End If
            Call Me._ItemShift(lstToShow, vListBox(EnumListBox.Show).SelectedIndex, iIndex)
        End If
    End Sub

    ''' <summary>
    ''' Moves the anchored item one row down. From the last row it wraps: with 4 items, row 3
    ''' targets row 0, which moves the item by −3.
    ''' </summary>
    Private Sub btnMoveAfter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMoveAfter.Click
        Dim iIndex As Int32
        Dim iListboxCount As Int32
        Dim iSelectedIndex As Int32

        iListboxCount = Me.lstToShow.Items.Count
        iSelectedIndex = vListBox(EnumListBox.Show).SelectedIndex
        If iSelectedIndex >= 0 AndAlso iSelectedIndex < iListboxCount Then
            'If we reach the end of the listbox, the loop restarts at the start of the listbox
            If (iSelectedIndex + 1) < iListboxCount Then
                iIndex = iSelectedIndex + 1
            Else
                iIndex = 0
            End If
            Call Me._ItemShift(lstToShow, vListBox(EnumListBox.Show).SelectedIndex, iIndex)
        End If
    End Sub

    ''' <summary>
    ''' Mirror of btnMoveToShow_Click: selected shown items are appended to lstToHide, then removed
    ''' from lstToShow from the highest index down.
    ''' </summary>
    Private Sub btnMoveToHide_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMoveToHide.Click
        Dim i As Int32

        For i = 0 To Me.lstToShow.SelectedIndices.Count - 1
            Me.lstToHide.Items.Add(Me.lstToShow.Items(Me.lstToShow.SelectedIndices(i)))
        Next i

        For i = Me.lstToShow.SelectedIndices.Count - 1 To 0 Step -1
            Me.lstToShow.Items.RemoveAt(Me.lstToShow.SelectedIndices(i))
        Next i
    End Sub
End Class
