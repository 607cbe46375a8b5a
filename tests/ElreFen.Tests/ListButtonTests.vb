' DataGridView_ListButton: the button bar over a DataGridView_List.
Imports ElreFen._Grid

Public Class ListButtonTests
    ''' <summary>
    ''' Builds a 620x300 bar around the grid. The tests reach the bar again only through
    ''' oGrid.Parent, so _Add must leave the bar as the grid's parent.
    ''' </summary>
    Private Shared Function NewBar(oGrid As DataGridView_List) As DataGridView_ListButton
        Dim oBar As New DataGridView_ListButton With {.Width = 620, .Height = 300}
        oBar._Add(oGrid)
        Return oBar
    End Function

    Private Shared Function Names(oGrid As DataGridView) As String()
        ' Reads the Name cell of each row in display order, so after a sort or filter the array
        ' shows which rows remain and in what order.
        Return oGrid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Name").Value)).ToArray()
    End Function

    <Fact>
    Public Sub SearchFilterTypingAndRecord()
        Dim oGrid = NewGrid(NewTable().DefaultView)
        Using oForm = Host(NewBar(oGrid))
            Dim oBar = DirectCast(oGrid.Parent, DataGridView_ListButton)
            oGrid._Sort = "Name"
            Wait(300)
            ' The label reads position / row count: after sorting by Name, the current row is the
            ' third of five rows.
            Assert.Equal("3 / 5", oBar.lblRecord.Text)

            oBar.txtSearch.Text = "D"
            oBar.btnSearch.PerformClick()
            Wait(400)
            ' "D" lands on Dario, the fourth name in sorted order, which gives "4 / 5".
            Assert.Equal("Dario", oGrid.CurrentRow.Cells("Name").Value)
            Assert.Equal("4 / 5", oBar.lblRecord.Text)

            ' A key typed in the grid starts a new search in the box.
            XInput.Click(oGrid, CellPoint(oGrid, "ID", 0))
            XInput.Type("b")
            Wait(400)
            Assert.Equal("b", oBar.txtSearch.Text)
            ' The typed "b" replaces the earlier "D" rather than being appended. The match is on
            ' Name even though the clicked cell is in the ID column.
            Assert.Equal("Bruno", oGrid.CurrentRow.Cells("Name").Value)

            oBar.txtFilter.Text = "a"
            oBar.btnFilter.PerformClick()
            Wait(400)
            ' Bruno, the only name without an a, drops out. The remaining rows keep the Name sort,
            ' and the count falls to 4.
            Assert.Equal({"Anna", "Carla", "Dario", "Elena"}, Names(oGrid))
            Assert.EndsWith(" / 4", oBar.lblRecord.Text)
        End Using
    End Sub

    <Fact>
    Public Sub LocationAndButtonsFollowTheGrid()
        Dim oGrid = NewGrid(NewTable().DefaultView)
        Using oForm = Host(NewBar(oGrid))
            Dim oBar = DirectCast(oGrid.Parent, DataGridView_ListButton)
            ' By default the button panel sits above the grid, and the grid starts at the panel's
            ' bottom edge.
            Assert.Equal(oBar.pnlButton.Bottom, oGrid.Top)
            oBar._SearchLocation = DataGridView_ListButton.EnumGridSearchLocation.Bottom
            Assert.Equal(0, oGrid.Top)
            Assert.Equal(oBar.pnlButton.Top, oGrid.Bottom)

            ' Disabling the grid disables the bar's buttons and boxes with it, and re-enabling the
            ' grid restores them.
            oGrid.Enabled = False
            Assert.False(oBar.btnViewSave.Enabled)
            Assert.False(oBar.txtFilter.Enabled)
            oGrid.Enabled = True
            Assert.True(oBar.btnViewSave.Enabled)

            ' No views, no column order, no search: the bar goes and the grid takes its place.
            oGrid._ViewEnable = False
            oGrid.AllowUserToOrderColumns = False
            oGrid._SearchShow = False
            Assert.False(oBar.pnlButton.Visible)
            Assert.Equal(oBar.Height, oGrid.Height)
        End Using
    End Sub

    <Fact>
    Public Sub AsNestedRow_SitsUnderItsRowText_AndClosesItsOwnNestedRow()
        Dim oOuter = NewGrid(NewTable().DefaultView)
        Dim oInner = NewGrid(NewTable().DefaultView)
        oInner.Name = "grdInner"
        Dim oBar = NewBar(oInner)
        oBar.Height = 150
        ' The bar and the panel start hidden, so expanding a row must be what shows the nested
        ' control.
        oBar.Visible = False
        oOuter.Height = 400
        oOuter.Controls.Add(oBar)
        ' oOuter hosts the bar as its nested row control, while the bar's own grid hosts oPanel,
        ' which gives two levels of nesting.
        oOuter._NestedRowControl = oBar
        Dim oPanel As New Panel With {.Height = 30, .Visible = False}
        oInner.Controls.Add(oPanel)
        oInner._NestedRowControl = oPanel
        Using oForm = Host(oOuter)
            ' The row height is taken before expanding, because expanding makes the row taller.
            Dim iHeight = oOuter.Rows(1).Height
            Dim sExpand = oOuter.Columns(oOuter._Nested_ColumnIndex()).Name
            MouseClick(oOuter, CellPoint(oOuter, sExpand, 1))
            Wait(300)
            Assert.True(oBar.Visible)
            ' The row grows by the bar's whole height + 2, so the bar sits right under the row's
            ' text and leaves the next row in view.
            Assert.Equal(oOuter.GetRowDisplayRectangle(1, True).Top + iHeight, oBar.Top)
            Assert.True(oBar.Bottom <= oOuter.GetRowDisplayRectangle(2, True).Top)

            ' Expands row 0 of the inner grid so that it has a nested row open before the outer
            ' row closes.
            MouseClick(oInner, CellPoint(oInner, oInner.Columns(oInner._Nested_ColumnIndex()).Name, 0))
            Wait(300)
            Assert.NotNull(oInner._Nested_Row)
            ' Collapsing the outer row hides the bar and also closes the nested row of the grid
            ' inside it.
            MouseClick(oOuter, CellPoint(oOuter, sExpand, 1))
            Assert.False(oBar.Visible)
            Assert.Null(oInner._Nested_Row)
        End Using
    End Sub

    <Fact>
    Public Sub Dispose_ReleasesTheBarsControls()
        Dim oGrid = NewGrid(NewTable().DefaultView)
        Dim oBar = NewBar(oGrid)
        Host(oBar).Dispose()
        ' Disposing the form disposes the bar, which sets its control fields to Nothing.
        Assert.Null(oBar.btnSearch)
        Assert.Null(oBar.pnlButton)
    End Sub
End Class
