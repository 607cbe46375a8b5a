' DataGridView_ListBase: the reduced grid.
Imports ElreFen._Grid

Public Class ListBaseTests
    ''' <summary>
    ''' A ListBase over the people table with ID, Name and Born columns.
    ''' </summary>
    Private Shared Function NewBase(Optional oTable As DataTable = Nothing) As DataGridView_ListBase
        ' The base grid gets plain text columns bound by DataPropertyName instead of the list
        ' grid's column helpers. When no table is passed, a fresh people table is used.
        Dim oGrid As New DataGridView_ListBase With {.Width = 400, .Height = 200}
        For Each sName In {"ID", "Name", "Born"}
            oGrid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = sName, .HeaderText = sName, .DataPropertyName = sName, .Width = 80})
        Next
        oGrid.DataSource = If(oTable, NewTable()).DefaultView
        oGrid._Activate = True
        Return oGrid
    End Function

    <Fact>
    Public Sub Keyboard_CopyCutPasteDelete_EnterDoubleClicks()
        Dim oGrid = NewBase()
        ' This is the same key sequence as for the list grid. Each command event records its word,
        ' and Enter must arrive as a DoubleClick without moving off row 1.
        oGrid._EnableFromKeyboard = True
        Dim oSeen As New List(Of String)
        AddHandler oGrid._evCopy, Sub() oSeen.Add("copy")
        AddHandler oGrid._evCut, Sub() oSeen.Add("cut")
        AddHandler oGrid._evPaste, Sub() oSeen.Add("paste")
        AddHandler oGrid._evDelete, Sub() oSeen.Add("delete")
        AddHandler oGrid.DoubleClick, Sub() oSeen.Add("open")
        Using oForm = Host(oGrid)
            oGrid.CurrentCell = oGrid.Rows(1).Cells("Name")
            For Each eKey In {Keys.Control Or Keys.C, Keys.Control Or Keys.X, Keys.Control Or Keys.V, Keys.Shift Or Keys.Insert, Keys.Delete, Keys.Enter}
                PressKey(oGrid, eKey)
            Next
            Assert.Equal({"copy", "cut", "paste", "paste", "delete", "open"}, oSeen)
            Assert.Equal(1, oGrid.CurrentRow.Index)

            ' Shift+Home is the grid's own selection key: it pastes nothing.
            PressKey(oGrid, Keys.Shift Or Keys.Home)
            Assert.Equal(6, oSeen.Count)
            ' Instead of pasting, Shift+Home moves the current cell to ID, the first column.
            Assert.Equal(oGrid.Columns("ID").Index, oGrid.CurrentCell.ColumnIndex)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshLayout_KeepsItsPlaceAmongDockedControls()
        ' The grid must stay at child index 0, which docking handles last, so Fill places it below
        ' the 40-pixel top panel.
        Dim oGrid = NewBase()
        oGrid.Dock = DockStyle.Fill
        Using oForm = Host(oGrid, New Panel With {.Dock = DockStyle.Top, .Height = 40})
            oGrid._RefreshLayout()
            Pump()
            Assert.Equal(0, oForm.Controls.GetChildIndex(oGrid))
            Assert.Equal(40, oGrid.Top)
        End Using
    End Sub

    <Fact>
    Public Sub DragAndDrop_DragEvent_DropMoveAndDropOnRow()
        ' The base table's five rows are enough here, since this test has no auto-scroll part.
        Dim oGrid = NewBase()
        oGrid._AllowDrag = True
        oGrid._AllowDrop = True
        Dim iDragRow = -1, iDropRow = -1, iMoves = 0, bEnd = False
        AddHandler oGrid._evDrag, Sub(sender, e, iRow, iCol, ByRef bStarted)
                                      iDragRow = iRow
                                      bStarted = True
                                  End Sub
        ' Only the number of drop moves is counted here, not which row the pointer was over.
        AddHandler oGrid._evDropMouseMove, Sub(sender, x, y, iRow, iCol) iMoves += 1
        AddHandler oGrid._evDragDrop, Sub(sender, iRow, iCol, bFirst) iDropRow = iRow
        AddHandler oGrid._evDropEnd, Sub() bEnd = True
        Using oForm = Host(oGrid)
            ' The pointer stands where the drag goes first: the X server tells the grid of its moves.
            Dim oFrom = CellPoint(oGrid, "Name", 1)
            Cursor.Position = oGrid.PointToScreen(CellPoint(oGrid, "Name", 3))
            Wait(100)
            MouseDown(oGrid, oFrom)
            ' The 20-pixel move with the button down starts the drag from row 1. Releasing over
            ' row 3 drops there and raises _evDropEnd.
            MouseMove(oGrid, New Point(oFrom.X + 20, oFrom.Y))
            Assert.Equal(1, iDragRow)
            Wait(500)
            Assert.True(iMoves > 0)
            MouseUp(oGrid, CellPoint(oGrid, "Name", 3))
            Assert.Equal(3, iDropRow)
            Assert.True(bEnd)
        End Using
    End Sub

    <Fact>
    Public Sub Rows_AddFindDelete_CellGetAndSet()
        Dim oTable = NewTable()
        Dim oGrid = NewBase(oTable)
        Using oForm = Host(oGrid)
            ' _RowAdd with one field sets ID to 9, returns the DataRow and adds a sixth grid row.
            ' In table order, _Row(2) is the table's own third row.
            Dim dRow = oGrid._RowAdd("ID", 9)
            Assert.Equal(9, dRow("ID"))
            Assert.Equal(6, oGrid.Rows.Count)
            Assert.Same(oTable.Rows(2), oGrid._Row(2))
            Assert.True(oGrid._RowDelete(dRow))
            ' A field the table lacks adds nothing, and leaves no pending row for the next add.
            Assert.Null(oGrid._RowAdd(New List(Of String) From {"Nope"}, New List(Of Object) From {1}))
            Assert.Equal({5, 5}, {oGrid.Rows.Count, oTable.Rows.Count})
            Assert.True(oGrid._RowDelete(oGrid._RowAdd("ID", 7)))
            Assert.Equal({5, 5}, {oGrid.Rows.Count, oTable.Rows.Count})

            ' Sorting the view by Name puts Anna, table row 1, at grid row 0. With no argument,
            ' _RowIndex and _Row give the current row's table position and DataRow, and _RowDelete
            ' removes that row.
            CType(oGrid.DataSource, DataView).Sort = "Name"
            oGrid._CellSet(0)
            Assert.Equal(1, oGrid._RowIndex())
            Assert.Same(oTable.Rows(1), oGrid._Row())
            Assert.True(oGrid._RowDelete())
            Assert.Equal(4, oGrid.Rows.Count)

            ' The position kept by _CellGet comes back with _CellSet.
            oGrid._CellSet(0, 3, 1)
            oGrid._CellGet()
            oGrid._CellSet(1)
            Assert.Equal(1, oGrid.CurrentRow.Index)
            oGrid._CellSet()
            Assert.Equal(3, oGrid.CurrentRow.Index)
            Dim iFirst = -1, iRow = -1, iCell = -1
            oGrid._CellGet(iFirst, iRow, iCell)
            Assert.Equal({0, 3, 1}, {iFirst, iRow, iCell})
        End Using
    End Sub

    <Fact>
    Public Sub View_SavedAndLoadedByColumnPosition()
        ' The view file goes into a new folder under the temporary path, named with a GUID so that
        ' runs never share it.
        Dim sFile = IO.Path.Combine(IO.Path.GetTempPath(), "elrefen_base_" & Guid.NewGuid().ToString("N"), "view")
        Dim oGrid = NewBase()
        Dim vOrder As Integer() = Nothing
        Using oForm = Host(oGrid)
            ' Name widened to 130, ID hidden and Born moved to display position 0 give a column
            ' order other than 0, 1, 2. vOrder records that order by column index.
            oGrid.Columns("Name").Width = 130
            oGrid.Columns("ID").Visible = False
            oGrid.Columns("Born").DisplayIndex = 0
            oGrid.RowTemplate.Height = 30
            vOrder = oGrid.Columns.Cast(Of DataGridViewColumn).OrderBy(Function(c) c.DisplayIndex).Select(Function(c) c.Index).ToArray()
            Assert.NotEqual({0, 1, 2}, vOrder)
            oGrid._Perform_ViewSave(sFile)
        End Using

        ' Another grid takes the layout by the place of its columns, whatever their names.
        oGrid = New DataGridView_ListBase With {.Width = 400, .Height = 200}
        For Each sName In {"A", "B", "C"}
            oGrid.Columns.Add(sName, sName)
        Next
        Using oForm = Host(oGrid)
            oGrid._Perform_ViewLoad(sFile)
            Assert.Equal(130, oGrid.Columns("B").Width)
            Assert.False(oGrid.Columns("A").Visible)
            Assert.Equal(vOrder, oGrid.Columns.Cast(Of DataGridViewColumn).OrderBy(Function(c) c.DisplayIndex).Select(Function(c) c.Index))
            Assert.Equal(30, oGrid.RowTemplate.Height)
        End Using
    End Sub

    <Fact>
    Public Sub Dispose_FromForm_RunsItsCleanup()
        ' Disposing the hosting form must run the grid's cleanup, which leaves _Activate False and
        ' no columns.
        Dim oGrid = NewBase()
        Host(oGrid).Dispose()
        Assert.False(oGrid._Activate)
        Assert.Equal(0, oGrid.Columns.Count)
    End Sub
End Class
