' Extends the WinForms ListView with two features. One sets the collapse state or footer text of
' its groups through the native LVM_SETGROUPINFO message. The other tracks mouse clicks on cells
' so a caller can show something over the clicked cell. A mouse-up computes the cell's rectangle
' in parent coordinates and raises _evShow; if no handler cancels, the hit and column are kept in
' stPrivate. A later scroll, selection change or mouse-up raises _evHide with that stored hit and
' clears it. _Hide clears the stored state without raising _evHide.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace ListViewGroupCollapse
    Public Class ListViewGroupCollapse
        Inherits ListView

#Region "Declarations"

        ''' <summary>
        ''' Shared click state: bShow is True while a shown cell awaits its _evHide, and hitInfo and
        ''' iColumn are what _evHide will report.
        ''' </summary>
        Private Structure S_Private
            Public bShow As Boolean
            Public hitInfo As ListViewHitTestInfo
            Public iColumn As Integer
        End Structure
        Private stPrivate As S_Private

        ''' <summary>
        ''' Delegates that let the group setters re-invoke themselves on the list's UI thread
        ''' through Invoke.
        ''' </summary>
        Private Delegate Sub CallBackSetGroupState(ByVal lstvwgrp As ListViewGroup, ByVal state As ListViewGroupState)
        Private Delegate Sub CallbackSetGroupString(ByVal lstvwgrp As ListViewGroup, ByVal value As String)


#End Region

#Region "Win32"

        Private Const LVM_FIRST As Int32 = &H1000
        ''' <summary>
        ''' Sets group properties; wParam is the group id, lParam an LVGROUP whose Mask says which
        ''' fields apply.
        ''' </summary>
        Private Const LVM_SETGROUPINFO As Int32 = (LVM_FIRST + 147)
        Private Const WM_LBUTTONUP As Int32 = &H202
        Private Const WM_VSCROLL As Int32 = &H115

        <DllImportAttribute("User32.dll"), Description("Sends the specified message to a window or windows. The SendMessage function calls the window procedure for the specified window and does not return until the window procedure has processed the message. To send a message and return immediately, use the SendMessageCallback or SendNotifyMessage function. To post a message to a thread's message queue and return immediately, use the PostMessage or PostThreadMessage function.")>
        Private Shared Function SendMessage(ByVal hWnd As IntPtr, _
                                            ByVal Msg As Integer, _
                                            ByVal wParam As Integer, _
                                            ByRef lParam As LVGROUP) As Integer
        End Function

#End Region

#Region "Public Functions"

        ''' <summary>
        ''' Raised on a mouse-up over an item, with the cell rectangle in parent coordinates and the
        ''' column index; setting bCancel to True keeps the click from being tracked for a later
        ''' _evHide.
        ''' </summary>
        Public Event _evShow(ByVal hitInfo As ListViewHitTestInfo, ByVal ClickedItem As Rectangle, ByVal iColumn As Integer, ByRef bCancel As Boolean)

        Public Event _evHide(ByVal hitInfo As ListViewHitTestInfo, ByVal iColumn As Integer)


#End Region

#Region "Private Procedures "

        ''' <summary>
        ''' Reads the group's non-public ID property by reflection; returns Nothing when the
        ''' property is absent or null, and callers then fall back to the group's index in Groups.
        ''' </summary>
        Private Shared Function GetGroupID(ByVal lstvwgrp As ListViewGroup) As Integer?
            GetGroupID = Nothing
            Dim t As Type = lstvwgrp.GetType()
            If t IsNot Nothing Then
                Dim pi As System.Reflection.PropertyInfo = t.GetProperty("ID", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
                If Not pi Is Nothing Then
                    Dim v As Object = pi.GetValue(lstvwgrp, Nothing)
                    If v IsNot Nothing Then
                        GetGroupID = CInt(v)
                    End If
                End If
            End If
        End Function
        ''' <summary>
        ''' Below OS major version 6 this returns without doing anything, and a group not attached
        ''' to a list is skipped; calls from another thread are re-run on the list's thread before
        ''' the message is sent.
        ''' </summary>
        Sub _Perform_SetGrpState(ByVal lstvwgrp As ListViewGroup,
                                 ByVal state As ListViewGroupState)
            If System.Environment.OSVersion.Version.Major < 6 Then Return
            If lstvwgrp Is Nothing OrElse lstvwgrp.ListView Is Nothing Then Return

            If lstvwgrp.ListView.InvokeRequired Then
                lstvwgrp.ListView.Invoke(New CallBackSetGroupState(AddressOf _Perform_SetGrpState), {lstvwgrp, state})
            Else
                Dim id? As Integer = GetGroupID(lstvwgrp)
                Dim idgroup As Integer
                Dim grpParams As New LVGROUP
                grpParams.CbSize = Marshal.SizeOf(grpParams)
                grpParams.State = state
                ' Only the state bits named in StateMask change: those given, and always the
                ' collapse bits, so a state without Collapsed expands the group again.
                grpParams.StateMask = state Or ListViewGroupState.Collapsed Or ListViewGroupState.Collapsible
                grpParams.Mask = ListViewGroupMask.State

                If id IsNot Nothing Then
                    idgroup = CInt(id)
                Else
                    idgroup = lstvwgrp.ListView.Groups.IndexOf(lstvwgrp)
                End If

                grpParams.IGroupId = idgroup
                SendMessage(lstvwgrp.ListView.Handle, LVM_SETGROUPINFO, idgroup, grpParams)
                ' Refresh repaints the list so the changed collapse state shows at once.
                lstvwgrp.ListView.Refresh()
            End If
        End Sub
        ''' <summary>
        ''' Works like _Perform_SetGrpState but sets only the footer text; the group index is read
        ''' up front but is used only when no ID can be read.
        ''' </summary>
        Private Shared Sub _Perform_SetGrpFooter(ByVal lstvwgrp As ListViewGroup,
                                                 ByVal footer As String)

            If System.Environment.OSVersion.Version.Major < 6 Then Return
            If lstvwgrp Is Nothing OrElse lstvwgrp.ListView Is Nothing Then Return

            If lstvwgrp.ListView.InvokeRequired Then
                lstvwgrp.ListView.Invoke(New CallbackSetGroupString(AddressOf _Perform_SetGrpFooter), {lstvwgrp, footer})
            Else

                Dim id? As Integer = GetGroupID(lstvwgrp)
                Dim idgroup As Integer = lstvwgrp.ListView.Groups.IndexOf(lstvwgrp)
                Dim grppars As New LVGROUP

                grppars.CbSize = Marshal.SizeOf(grppars)
                grppars.PszFooter = footer
                grppars.Mask = ListViewGroupMask.Footer

                If id IsNot Nothing Then
                    grppars.IGroupId = CInt(id)
                    SendMessage(lstvwgrp.ListView.Handle, LVM_SETGROUPINFO, CInt(id), grppars)
                Else
                    grppars.IGroupId = idgroup
                    SendMessage(lstvwgrp.ListView.Handle, LVM_SETGROUPINFO, idgroup, grppars)
                End If
            End If
        End Sub

#End Region

#Region "Public Subs "

        ''' <summary>
        ''' Applies the same state to every group in turn, each through the version, null and thread
        ''' checks of _Perform_SetGrpState.
        ''' </summary>
        Public Sub SetGroupState(state As ListViewGroupState)
            For Each grp As ListViewGroup In Groups
                _Perform_SetGrpState(grp, state)
            Next
        End Sub
        Public Sub SetGroupFooter(lvg As ListViewGroup,
                                  footerText As String)
            _Perform_SetGrpFooter(lvg, footerText)
        End Sub

#End Region

#Region "Override Wndproc()"

        Protected Overrides Sub WndProc(ByRef m As Message)
            'capture the following events that are raised...

            Select Case m.Msg
                'Vertical scrollbar moved
                Case Is = WM_VSCROLL
                    ' A vertical scroll moves rows away from any shown cell, so a tracked show is
                    ' hidden first.
                    If stPrivate.bShow Then ListViewExtended_SelectedIndexChanged(Me, Nothing)

                Case Is = WM_LBUTTONUP
                    ' The button-up goes through the default window procedure before the normal
                    ' processing below.
                    MyBase.DefWndProc(m)
            End Select

            MyBase.WndProc(m)
        End Sub

#End Region

#Region "ExtendList Events"

        Private Sub ListViewExtended_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp

            Dim hitInfo As ListViewHitTestInfo
            ' The right limit keeps a computed cell 22 pixels short of the control's right edge;
            ' at Width 300 it is 278.
            Dim iRightLimit As Integer = Me.Width - 22
            hitInfo = Me.HitTest(e.X, e.Y)
            Dim selItem As Rectangle
            Dim selIndex As Integer = 0
            Dim iLeft As Integer
            Dim bCancel As Boolean

            ' Clicks on no item raise nothing and leave any tracked show alone.
            If hitInfo.Item IsNot Nothing Then

                If hitInfo.SubItem IsNot Nothing Then
                    selItem = hitInfo.SubItem.Bounds
                Else
                    selItem = hitInfo.Item.Bounds
                End If

                ' The row's left edge is the horizontal scroll offset (0 or less), so the click
                ' is measured against the header widths from the row start.
                selIndex = getClickedColumn(e.X - hitInfo.Item.Bounds.Left, iLeft)

                'Scroll Case
                If selItem.Left < 0 Then
                    selItem.Width += selItem.Left
                End If

                ' X becomes the column's left edge as summed from the header widths, moved by
                ' the horizontal scroll.
                selItem.X = iLeft + hitInfo.Item.Bounds.Left

                'First Cell Case
                If selItem.Left = 0 Then
                    ' A cell starting exactly at the left edge is nudged 2 pixels right and
                    ' narrowed to match.
                    selItem.X = 2
                    selItem.Width -= 2
                End If

                'It`s on the Check box
                If selItem.Left + selItem.Width < 0 Then Return

                If selItem.Left < 0 Then

                    ' A partly scrolled-off cell whose right end passes the limit takes the whole
                    ' control width; otherwise its width is reduced to the visible part of the
                    ' column.
                    If selItem.Left + Me.Columns(selIndex).Width > iRightLimit Then
                        selItem.Width = Me.Width
                        selItem.X = 0

                    Else
                        selItem.Width = Me.Columns(selIndex).Width + selItem.Left
                        selItem.X = 2

                    End If
                Else

                    ' Example: a column starting at 200 with width 120 ends at 320, past the limit
                    ' of 278, so the width becomes 78.
                    If selItem.Left + Me.Columns(selIndex).Width > iRightLimit Then
                        selItem.Width = iRightLimit - selItem.Left

                    Else
                        If selItem.Width > Me.Columns(selIndex).Width Then selItem.Width = Me.Columns(selIndex).Width

                    End If
                End If

                ' Offsetting by the control's own Top and Left turns the rectangle into
                ' coordinates of the parent control.
                selItem.Y += Me.Top
                selItem.X += Me.Left

                ' Any earlier show is hidden before the new one is offered, so _evHide always
                ' comes before the next _evShow.
                If stPrivate.bShow Then ListViewExtended_SelectedIndexChanged(Me, Nothing)

                ' An _evShow handler that throws counts as a canceled show.
                Try
                    RaiseEvent _evShow(hitInfo, selItem, selIndex, bCancel)
                Catch ex As Exception
                    bCancel = True
                End Try

                If bCancel = False Then
                    stPrivate.bShow = True
                    stPrivate.hitInfo = hitInfo
                    stPrivate.iColumn = selIndex

                End If

            End If

            hitInfo = Nothing

        End Sub
        ''' <summary>
        ''' Builds the running right edge of each column and returns the first column whose edge
        ''' reaches pMouseX, with iLeft set to that column's left edge. For widths 100, 80, 120 the
        ''' edges are 100, 180, 300, so x = 150 gives column 1 and iLeft 100. Past the last edge, or
        ''' with no columns, it returns 0 with iLeft 0.
        ''' </summary>
        Private Function getClickedColumn(ByVal pMouseX As Integer,
                                          ByRef iLeft As Integer) As Integer

            Dim iCol As Integer = 0
            Dim iWidth As Integer
            Dim iPos As Integer
            iLeft = 0

            Dim ltciRightEdge As New List(Of Integer)
            Dim ltciwidth As New List(Of Integer)

            For Each col As ColumnHeader In MyBase.Columns
                ltciwidth.Add(col.Width)

                iWidth = 0

                For a As Integer = 0 To ltciwidth.Count - 1
                    iWidth += ltciwidth(a)
                Next

                ltciRightEdge.Add(iWidth)
            Next

            Dim iCount As Integer = 0

            For Each iItem As Integer In ltciRightEdge
                If pMouseX <= iItem Then

                    iCol = iCount
                    iLeft = iItem - ltciwidth(iCount)
                    Exit For

                End If
                iCount += 1
            Next

            ltciRightEdge.Clear()
            ltciwidth.Clear()

            Return iCol

        End Function
        ''' <summary>
        ''' Fires _evHide only once per tracked show, because bShow is cleared before the event is
        ''' raised.
        ''' </summary>
        Private Sub ListViewExtended_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Me.SelectedIndexChanged

            If stPrivate.bShow Then
                stPrivate.bShow = False
                RaiseEvent _evHide(stPrivate.hitInfo, stPrivate.iColumn)
                stPrivate.hitInfo = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Forgets the tracked show without raising _evHide, for callers that have already hidden
        ''' it themselves.
        ''' </summary>
        Public Sub _Hide()
            stPrivate.bShow = False
            stPrivate.hitInfo = Nothing
        End Sub

#End Region

    End Class
End Namespace
