' Supplies the sorting, hit-testing, record-counter and nested-row behaviour for a grid derived
' from DataGridView. The nested-row logic expands one row and places a child control
' (_NestedRowControl) in the extra space below the row's original content. A click on the nested
' column calls _Nested_Show with bPaint False, which records the row, enlarges it, marks its flag
' cell and sets bShowing. Later row pre-paints call _Nested_Show with bPaint True to position the
' control. _Nested_Hide reverses all of it. Shared state lives in stNested and stPrivate, whose
' freeze flags stop these routines from re-entering each other while they change the layout.
#Region " Imports "

Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel.Design
Imports ElriVo.Tools.Database
Imports ElriVo.Tools.StringManipulation
Imports ElreFen._Device
Imports ElreFen._Forms

#End Region ' Imports

Namespace _Grid

    Partial Public Class DataGridView_List
        Inherits DataGridView

#Region "Private Structures"

        ''' <summary>
        ''' Orders S_Element values by Title using String.Compare, which is culture-sensitive and
        ''' case-sensitive. If either argument cannot be converted, the exception is swallowed and 0
        ''' is returned, so the pair counts as equal.
        ''' </summary>
        Private Class ElementComparer
            Implements IComparer

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Dim result As Integer = Nothing
                Dim elem1 As ElementShowHideOrder.S_Element
                Dim elem2 As ElementShowHideOrder.S_Element

                Try
                    elem1 = x
                    elem2 = y

                    result = String.Compare(elem1.Title, elem2.Title)
                Catch ex As Exception
                    ' Do nothing!
                End Try

                Return result
            End Function
        End Class

        ''' <summary>
        ''' Sorts S_ColumnOrder entries ascending by DisplayIndex. Equal indices, or arguments that
        ''' fail to convert, give 0.
        ''' </summary>
        Private Class ColumnOrderComparer
            Implements IComparer

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Dim result As Integer = Nothing
                Dim col1 As S_ColumnOrder
                Dim col2 As S_ColumnOrder

                Try
                    col1 = x
                    col2 = y

                    result = 0
                    ' Example: DisplayIndex 2 against 5 gives -1, so col1 sorts first; 5 against 2
                    ' gives 1.
                    Select Case col1.DisplayIndex
                        Case Is < col2.DisplayIndex : result = -1
                        Case Is > col2.DisplayIndex : result = 1
                    End Select
                Catch ex As Exception
                    ' Do nothing!
                End Try

                Return result
            End Function
        End Class

        ''' <summary>
        ''' Same ascending DisplayIndex ordering as ColumnOrderComparer, but for S_Element values.
        ''' Unlike ElementComparer, it ignores Title.
        ''' </summary>
        Private Class LayoutELementOrderComparer
            Implements IComparer

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Dim result As Integer = Nothing
                Dim elem1 As ElementShowHideOrder.S_Element
                Dim elem2 As ElementShowHideOrder.S_Element

                Try
                    elem1 = x
                    elem2 = y

                    result = 0
                    Select Case elem1.DisplayIndex
                        Case Is < elem2.DisplayIndex : result = -1
                        Case Is > elem2.DisplayIndex : result = 1
                    End Select
                Catch ex As Exception
                    ' Do nothing!
                End Try

                Return result
            End Function
        End Class

#End Region ' Private Structures

#Region "Subroutines"

        ''' <summary>
        ''' Get the column and row index for the point type X/Y 
        ''' </summary>
        Private Sub _Grid_RowCol_Get(ByVal x As Integer, ByVal y As Integer, ByRef iRow As Integer, ByRef iCol As Integer, ByRef bFirstRow As Boolean)
            ' Both start at -1, which is also what HitTest reports when the point is not over a
            ' cell row or column, such as the header band or blank space.
            Dim iTempRow As Integer = -1, iTempCol As Integer = -1

            Try : iTempRow = Me.HitTest(x, y).RowIndex : Catch ex As Exception : End Try

            Try : iTempCol = Me.HitTest(x, y).ColumnIndex : Catch ex As Exception : End Try

            ' When no row was hit, a point above the column headers maps to row 0 and sets
            ' bFirstRow; any other point maps to the last row, or 0 on an empty grid. Example:
            ' with a header height of 23, y = 10 gives row 0 and bFirstRow True; y = 500 below 12
            ' rows gives row 11. bFirstRow is only ever set True here, so the caller must
            ' initialise it.
            If iTempRow = -1 Then
                Try
                    If y < Me.ColumnHeadersHeight Then
                        iTempRow = 0
                        bFirstRow = True
                    Else
                        iTempRow = Me.Rows.Count - 1
                        If iTempRow = -1 Then iTempRow = 0
                    End If

                    ' The column fallback runs only when the row also missed. It prefers the
                    ' current cell's column if that column is visible, otherwise the
                    ' lowest-indexed visible column (by collection index, not display order). With
                    ' no visible columns, the result stays -1.
                    If iTempCol < 0 Then
                        If Me.CurrentCell IsNot Nothing Then
                            iTempCol = Me.CurrentCell.ColumnIndex
                            If Me.Columns(iTempCol).Visible = False Then iTempCol = -1
                        End If

                        If iTempCol < 0 Then
                            For iLoopCol As Integer = 0 To Me.Columns.Count - 1
                                If Me.Columns(iLoopCol).Visible = True Then
                                    iTempCol = iLoopCol
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Catch ex As Exception
                    ' nothing to do!
                End Try
            End If

            ' Outputs are assigned in one place at the end, so the ByRef values are always written
            ' even when HitTest or the fallback threw.
            iRow = iTempRow
            iCol = iTempCol
        End Sub

        ''' <summary>
        ''' Display the record posistion
        ''' </summary>
        Private Sub _ShowRecordNumber(ByVal bForce As Boolean)
            Dim iActualRow As Long = 1, lMaxRows As Long = 0
            Dim sRes As String

            If _SearchShow = True Then
                If bForce = True Then
                    ' Runs only when the search UI is shown and the caller forces it. The bRunning
                    ' flag stops a nested call from recomputing while this one is in progress.
                    If stPrivate.bRunning_ShowRecordNumber = False Then

                        '-------------------------------------------------------------------------
                        ' Get the maximum number or rows
                        '-------------------------------------------------------------------------

                        stPrivate.bRunning_ShowRecordNumber = True
                        Try : lMaxRows = Me.Rows.Count : Catch ex As Exception : End Try
                        Try
                            If Me.CurrentRow IsNot Nothing Then iActualRow = Me.CurrentRow.Index
                        Catch ex As Exception
                        End Try
                        '-------------------------------------------------------------------------
                        ' Need to subtract the number of rows in the list that is not displayed?
                        '-------------------------------------------------------------------------
                        If vGridRowNotShow.Count > 0 Then
                            ' vGridRowNotShow holds indexes of rows that are not displayed. They
                            ' are removed from the total, and those before the current row are
                            ' removed from its position. Example: 10 rows, hidden {1,4,7}, current
                            ' index 5 gives a total of 7 and a position of 5-2=3, shown as "4 /
                            ' 7".
                            lMaxRows = lMaxRows - vGridRowNotShow.Count

                            ' Subtract the number of hidden rows in front of the actual row
                            iActualRow = iActualRow - vGridRowNotShow.FindAll(Function(iChecking As Long) iChecking < iActualRow).Count
                        End If

                        '-------------------------------------------------------------------------
                        ' Create the recorcd textbox data
                        '-------------------------------------------------------------------------
                        If stPrivate.oRecord.Row <> iActualRow OrElse stPrivate.oRecord.MaxRow <> lMaxRows Then
                            ' The event is raised only when the position or total differs from the
                            ' values cached in stPrivate.oRecord, so repeated forced calls with no
                            ' movement stay silent.
                            Try
                                stPrivate.oRecord.Row = iActualRow
                                stPrivate.oRecord.MaxRow = lMaxRows

                                ' The position is shown one-based. An empty (or fully hidden) list
                                ' shows "0 / 0".
                                If lMaxRows > 0 Then
                                    sRes = CStr(iActualRow + 1) & " / " & CStr(lMaxRows)
                                Else
                                    sRes = "0 / 0"
                                End If

                                RaiseEvent _evRecordText(sRes)
                            Catch ex As Exception
                            End Try
                        End If

                        '-------------------------------------------------------------------------

                        stPrivate.oRecord.dDate = Date.UtcNow
                        ' The timestamp is refreshed on every forced run, even when no event was
                        ' raised; clearing the guard then allows the next call to run.
                        stPrivate.bRunning_ShowRecordNumber = False
                    End If
                End If
            End If

            sRes = Nothing
        End Sub

        ''' <summary>
        ''' Control if the toolbox button hide/whows
        ''' </summary>
        Public Function _IsToolboxButtonsVisible() As Boolean
            ' True when the search UI is shown, search is enabled, or any button is visible.
            ' Otherwise the function ends without a Return and yields the default False.
            If _SearchShow = True OrElse _SearchEnable = True OrElse _IsButtonVisible() = True Then Return True
        End Function

#Region "Nested Row Control"

        ''' <summary>
        ''' Display a nested row 
        ''' </summary>
        Private Sub _Nested_Show(ByVal iRow As Integer, ByVal bPaint As Boolean)
            ' bPaint False is the opening pass (from a cell click): it records the row, computes
            ' heights and marks the flag cell. bPaint True is the positioning pass (from row
            ' pre-paint): it places and reveals the child control.
            Dim iHeight As Long, iOriginalHeight As Integer, oPoint As Point, oSize As Size, iFindCol As Integer, iCol As Integer, bSave As Boolean
            Dim oRect As Rectangle
            Dim iWidth As Long

            ' Freezing refresh stops height changes and Invalidate calls made here from
            ' re-entering through _Nested_RowPrePaint. The previous value is restored at the end,
            ' since every exception is caught inside.
            bSave = stNested.bFreezeRefresh : stNested.bFreezeRefresh = True

            Try
                If bPaint = True Then
                    stNested.bVisible = True
                    oRect = GetRowDisplayRectangle(iRow, True)

                    ' The control is moved only when the row's display rectangle has changed, so
                    ' repeated pre-paints of a row that has not moved do nothing.
                    If oRect.Equals(stNested.Rect) = False Then
                        stNested.Rect = oRect

                        ' Re-applies the expanded height in case it was reset since the opening
                        ' pass.
                        If Me.Rows(iRow).Height <> stNested.RowHeight Then Me.Rows(iRow).Height = stNested.RowHeight

                        ' Get the width of scroll bar
                        iWidth = Me.VerticalScrollBar.Width
                        ' Falls back to 20 pixels when the vertical scroll bar reports no width,
                        ' for example while it is hidden.
                        If iWidth <= 0 Then iWidth = 20

                        ' Width of column - size of scroll
                        oRect.Width = oRect.Width - iWidth

                        Dim iTop As Integer
                        With _NestedRowControl
                            Try
                                ' Set the location for the row
                                oPoint.Y = stNested.Rect.Top + stNested.RowHeightOriginal

                                If Me.RowHeadersVisible = True Then
                                    iWidth = Me.RowHeadersWidth
                                Else
                                    iWidth = 0
                                End If

                                ' X skips the row header and the nested column, which
                                ' _Nested_SetDisplayIndexColumn keeps at display index 0. Example:
                                ' left 0, nested column 24 wide, row header 41 gives X = 65. Y
                                ' starts just below the row's original content.
                                oPoint.X = stNested.Rect.Left + Columns(stNested.ColumnName).Width + iWidth

                                ' Size of row
                                oSize.Height = stNested.RowHeight - (stNested.RowHeightOriginal + 2)
                                ' Example: row width 800 minus a 17-pixel scroll bar gives 783;
                                ' minus X = 65 leaves a width of 718. The height is the expanded
                                ' row height less the original height and a 2-pixel gap.
                                oSize.Width = oRect.Width - oPoint.X

                                ' For a grid or grid-container child, the current top is compared
                                ' with a value moved down by the container's button band when its
                                ' toolbox buttons are visible.
                                If stNested.bGrid = True OrElse stNested.bGridContainer = True Then
                                    iTop = oPoint.Y

                                    If ._IsToolboxButtonsVisible Then
                                        If stNested.bGridContainer = True Then
                                            iTop = iTop + ._HeightButtons
                                        End If
                                    End If

                                    If .Location.X <> oPoint.X OrElse .Location.Y <> iTop Then
                                        .Location = oPoint
                                    End If
                                Else
                                    If .Location.Equals(oPoint) = False Then .Location = oPoint
                                End If

                                If .Width <> oSize.Width Then .Width = oSize.Width
                            Catch ex As Exception
                            End Try
                        End With

                        ' bShowing is true only on the first positioning after the opening pass.
                        ' That pass activates the child grid, makes the control (and a container's
                        ' inner grid) visible, sends it behind the grid and gives it focus.
                        If stNested.bShowing = True Then
                            If stNested.bGrid = True Then
                                Try
                                    _NestedRowControl._Activate = True
                                Catch ex As Exception
                                End Try
                            Else
                                If stNested.bGridContainer = True Then
                                    Try
                                        _NestedRowControl.oGrid._Activate = True
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If

                            Try
                                _NestedRowControl.SuspendLayout()
                                _NestedRowControl.Visible = True
                                If stNested.bGridContainer = True AndAlso Not _NestedRowControl.oGrid.Visible Then _NestedRowControl.oGrid.Visible = True
                            Catch ex As Exception
                            End Try

                            _NestedRowControl.SendToBack()
                            _NestedRowControl.Focus()

                            Try
                                _NestedRowControl.ResumeLayout()
                            Catch ex As Exception
                            End Try
                        End If

                        ' Raised whenever the rectangle changed, so handlers can follow the
                        ' child's new position and size after scrolling or resizing.
                        Try
                            RaiseEvent _evNestedResize(Me)
                        Catch ex As Exception
                        End Try

                        ' Clearing bShowing means later rectangle changes only reposition the
                        ' control; Invalidate repaints the grid around the newly shown child.
                        If stNested.bShowing = True Then
                            stNested.bShowing = False
                            Me.Invalidate()
                        End If
                    End If
                Else
                    ' The child kind is found by exact type comparison, so subclasses of either
                    ' grid type count as neither.
                    stNested.bShowing = True
                    stNested.bGridContainer = False : stNested.bGrid = False

                    Try
                        stNested.bGrid = _NestedRowControl.GetType Is GetType(DataGridView_List)
                    Catch ex As Exception
                    End Try
                    Try
                        If stNested.bGrid = False Then stNested.bGridContainer = _NestedRowControl.GetType Is GetType(DataGridView_ListButton)
                    Catch ex As Exception
                    End Try

                    ' The row's unexpanded height is captured before any change so _Nested_Hide
                    ' can restore it.
                    stNested.dRow = Me.Rows(iRow)

                    stNested.RowHeightOriginal = stNested.dRow.Height
                    stNested.bVisible = True

                    iOriginalHeight = _NestedRowControl.Height
                    ' Example: a child 150 high under a 22-pixel row gives 150 + 22 + 2 = 174.
                    iHeight = iOriginalHeight + stNested.RowHeightOriginal + 2


                    ' Event of nested row
                    RaiseEvent _evNestedShow_BeforeOpen(Me, stNested.dRow, iHeight)
                    ' The child's height is derived back from the stored row height, so with no
                    ' change it returns to 174 - (22 + 2) = 150.
                    stNested.RowHeight = iHeight

                    ' Set height of nested control
                    oSize.Height = stNested.RowHeight - (stNested.RowHeightOriginal + 2)
                    _NestedRowControl.Height = oSize.Height

                    ' Showing button
                    iFindCol = _ColumnIndexFromFieldname(stNested.ColumnName)
                    ' The flag cell is set True so that _Nested_RowPrePaint calls the positioning
                    ' pass for this row and the next click on it closes it.
                    If iFindCol >= 0 Then stNested.dRow.Cells(iFindCol).Value = True

                    ' Adjust column height
                    stNested.dRow.Height = iHeight

                    ' Resert aligment
                    For iCol = 0 To (Me.Columns.Count - 1)
                        ' Middle and bottom alignments become their top equivalents so the cell
                        ' text stays in the original band above the child instead of centring in
                        ' the tall row. Top and NotSet alignments are left alone.
                        Select Case Me.Columns(iCol).DefaultCellStyle.Alignment
                            Case DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.BottomCenter
                                stNested.dRow.Cells(iCol).Style.Alignment = DataGridViewContentAlignment.TopCenter

                            Case DataGridViewContentAlignment.MiddleLeft, DataGridViewContentAlignment.BottomLeft
                                stNested.dRow.Cells(iCol).Style.Alignment = DataGridViewContentAlignment.TopLeft

                            Case DataGridViewContentAlignment.MiddleRight, DataGridViewContentAlignment.BottomRight
                                stNested.dRow.Cells(iCol).Style.Alignment = DataGridViewContentAlignment.TopRight
                        End Select


                    Next

                    RaiseEvent _evNestedShow_AfterOpen(Me, stNested.dRow)
                End If
            Catch ex As Exception
            End Try

            stNested.bFreezeRefresh = bSave
        End Sub

        ''' <summary>
        ''' Hide nested row
        ''' </summary>
        Public Shadows Sub _Nested_Hide()
            ' Closes the open nested row; with nothing open it does nothing.
            Dim iCol As Integer, iFindCol As Integer, bGrid As Boolean, bGridContainer As Boolean

            If stNested.bVisible = True Then

                Try
                    ' Any nested row opened inside the child grid (or a container's inner grid) is
                    ' closed first, so deeper levels collapse before this one.
                    If If(stNested.bGridContainer, _NestedRowControl.oGrid, _NestedRowControl)._NestedRowControl IsNot Nothing Then
                        Try
                            bGrid = _NestedRowControl.GetType Is GetType(DataGridView_List)
                        Catch ex As Exception
                        End Try

                        If bGrid = False Then
                            Try
                                bGridContainer = _NestedRowControl.GetType Is GetType(DataGridView_ListButton)
                            Catch ex As Exception
                            End Try
                        End If

                        If bGrid = True Then
                            Try
                                _NestedRowControl._Nested_Hide()
                            Catch ex As Exception
                            End Try
                        Else
                            If bGridContainer = True Then
                                Try ' grid container
                                    _NestedRowControl.oGrid._Nested_Hide()
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try

                ' Clearing Rect forces the next positioning pass to treat the rectangle as changed
                ' and place the control again.
                stNested.bShowing = False : stNested.bVisible = False : stNested.Rect = Nothing
                ' Deactivation uses the child kind recorded by the opening pass, not the types
                ' just tested above.
                If stNested.bGrid = True Then
                    Try
                        _NestedRowControl._Activate = False
                    Catch ex As Exception
                    End Try
                Else
                    If stNested.bGridContainer = True Then
                        Try ' grid container
                            _NestedRowControl.oGrid._Activate = False
                        Catch ex As Exception
                        End Try
                    End If
                End If

                Try
                    iFindCol = _ColumnIndexFromFieldname(stNested.ColumnName)
                    ' Clearing the flag cell stops _Nested_RowPrePaint from reopening the row.
                    If iFindCol >= 0 Then stNested.dRow.Cells(iFindCol).Value = False

                    _NestedRowControl.Visible = False

                    ' Resert alignment
                    For iCol = 0 To (Me.Columns.Count - 1)
                        ' NotSet lets each column's default alignment apply again, undoing the top
                        ' alignment set on opening.
                        stNested.dRow.Cells(iCol).Style.Alignment = DataGridViewContentAlignment.NotSet
                    Next

                    stNested.dRow.Height = stNested.RowHeightOriginal
                Catch ex As Exception
                End Try

                ' After this, _Nested_Row returns Nothing until another row is opened.
                stNested.dRow = Nothing

                RaiseEvent _evNestedHide(Me)
            End If
        End Sub

        ''' <summary>
        ''' The row whose nested control is currently open, or Nothing when none is.
        ''' </summary>
        Public ReadOnly Property _Nested_Row() As System.Windows.Forms.DataGridViewRow
            Get
                _Nested_Row = stNested.dRow
            End Get
        End Property

        ''' <summary>
        ''' Someone have click on a cell, show the nested control 
        ''' </summary>
        ''' <remarks>
        ''' Check if the column is the nested columnd and toogle if the control is visible or not</remarks>
        Public Sub _Nested_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            Dim bChecked As Boolean

            Try
                ' Acts only on data cells whose column name matches the nested column, ignoring
                ' case; header clicks and an unset column name are ignored.
                If e.ColumnIndex >= 0 AndAlso e.RowIndex >= 0 AndAlso String.IsNullOrEmpty(stNested.ColumnName) = False Then
                    If String.Compare(Me.Columns(e.ColumnIndex).Name, stNested.ColumnName, True) = 0 Then
                        ' Check if the value is toggled when the cell is click

                        Try : bChecked = Me.Rows(e.RowIndex).Cells(e.ColumnIndex).Value : Catch ex As Exception : End Try

                        ' A flag value of False opens the row. Any other open row is closed first,
                        ' so only one row per grid is expanded. A True value just closes it.
                        If bChecked = False Then
                            ' Show
                            _Nested_Hide()
                            _Nested_Show(e.RowIndex, False)
                        Else
                            ' Hide
                            _Nested_Hide()
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' ' Check displayIndex to 0, the nested column must be column 0 
        ''' </summary>
        Private Sub _Nested_SetDisplayIndexColumn()
            ' Moves the nested column to display index 0 unless bFreezeNestedColumn is set.
            ' FreezeSaveView is raised during the move and restored afterwards, including in the
            ' Catch.
            Dim bSaveView As Boolean, iCol As Integer

            Try
                If stPrivate.bFreezeNestedColumn = False Then
                    bSaveView = stPrivate.FreezeSaveView

                    iCol = _ColumnIndexFromFieldname(stNested.ColumnName)
                    If iCol >= 0 Then
                        If Me.Columns(iCol).DisplayIndex <> 0 Then
                            stPrivate.FreezeSaveView = True

                            Me.Columns(iCol).DisplayIndex = 0

                            stPrivate.FreezeSaveView = bSaveView
                        End If
                    End If
                End If
            Catch ex As Exception
                stPrivate.FreezeSaveView = bSaveView
            End Try
        End Sub
#End Region ' Nested Row Control

#End Region ' Subroutines

#Region "Functions"

        ''' <summary>
        ''' Runs only while the grid is active and has a child control, and is guarded by
        ''' bFreezeRefresh against re-entry from the layout changes it causes. It first closes the
        ''' open row once that row has scrolled out of view, then positions the child for this row
        ''' if its flag cell is set.
        ''' </summary>
        Private Sub _Nested_RowPrePaint(ByVal sender As Object, ByVal RowIndex As Integer)
            If _Activate = True AndAlso Not _NestedRowControl Is Nothing Then
                If stNested.bFreezeRefresh = False Then
                    stNested.bFreezeRefresh = True

                    ' Check if the row to hide their nested?
                    If stNested.bVisible = True Then
                        Try
                            If stNested.dRow IsNot Nothing Then
                                If stNested.dRow.Displayed = False Then _Nested_Hide()
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    ' Show it?
                    Try
                        ' A flag value that cannot be converted, such as DBNull, throws here and
                        ' is skipped, so the row is treated as not open.
                        If CBool(Rows(RowIndex).Cells(stNested.ColumnName).Value) Then _Nested_Show(RowIndex, True)
                    Catch ex As Exception
                    End Try

                    stNested.bFreezeRefresh = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' Get the nested column index
        ''' </summary>
        Public Function _Nested_ColumnIndex() As Integer
            ' Scans the column definitions in oColumns for the first Nested type and converts its
            ' array position to a grid column index. Other types continue the loop; the result is
            ' -1 when none is found.
            Dim iCol As Integer
            Dim iColOut As Integer = -1
            For iCol = 0 To oColumns.Count - 1
                Select Case oColumns(iCol).Type
                    Case EnumGridColumnType.Nested : iColOut = _ColumnIndexFromArrayIndex(iCol)
                    Case Else : Continue For
                End Select

                Exit For
            Next

            Return iColOut
        End Function

#End Region ' Functions

#Region "Events"

        ''' <summary>
        ''' Stores the current row and cell references on every mouse click into the fields passed
        ''' to GetCurrentRowReference.
        ''' </summary>
        Private Sub DataGridView_List_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseClick
            GetCurrentRowReference(mouseClickRowReference, mouseClickCellIndexReference)
        End Sub

#End Region ' Events

    End Class ' DataGridView_List

End Namespace ' ElreFen._Grid
