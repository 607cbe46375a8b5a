Imports ElreFen._Grid
Imports WelsaLio_GP._Misc
Imports WelsaLio_GP._Time.modTime

Public Class GridTests
    <Fact>
    Public Sub Columns_ShowRows_FillerTakesSpareWidth_RefreshAndClear()
        ' NewGrid adds six columns over the default view of the five-row table. The grid also
        ' holds one column whose name starts with FALSE_COLUMN_, and Single expects exactly one.
        ' That column takes whatever width the other columns leave.
        Dim oGrid = NewGrid(NewTable().DefaultView)
        Using oForm = Host(oGrid)
            Assert.Equal(5, oGrid.Rows.Count)
            Assert.Equal("Carla", oGrid.Rows(0).Cells("Name").Value)
            Dim oFiller = oGrid.Columns.Cast(Of DataGridViewColumn).Single(Function(c) c.Name.StartsWith("FALSE_COLUMN_"))
            ' The filler must be as wide as the grid less the row headers and every other visible
            ' column. iUsed therefore sums the visible columns but skips the filler.
            Dim iUsed = oGrid.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible AndAlso c IsNot oFiller).Sum(Function(c) c.Width)
            Assert.True(oFiller.Visible)
            Assert.Equal(oGrid.Width - iUsed - oGrid.RowHeadersWidth, oFiller.Width)
            Assert.IsType(Of ElreFen._CalendarGridView.CalendarColumn)(oGrid.Columns("Born"))
            Assert.IsType(Of DataGridViewCheckBoxColumn)(oGrid.Columns("Active"))
            Assert.IsType(Of DataGridViewComboBoxColumn)(oGrid.Columns("Kind"))

            ' Widening the grid by 100 pixels and calling _Refresh must widen the filler by the
            ' same 100, because iUsed and the row header width stay unchanged.
            oGrid.Width = 700
            oGrid._Refresh()
            Assert.Equal(700 - iUsed - oGrid.RowHeadersWidth, oFiller.Width)

            ' _ColumnClear also removes the filler along with the added columns, so the collection
            ' ends empty.
            oGrid._ColumnClear()
            Assert.Equal(0, oGrid.Columns.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshLayout_KeepsItsPlaceAmongDockedControls()
        ' The asserts need the grid to end at child index 0. Docking handles the highest index
        ' first, so the Fill grid at index 0 gets the space left under the 40-pixel top panel.
        ' _RefreshLayout must not move it from that place.
        Dim oGrid = NewGrid(NewTable().DefaultView)
        oGrid.Dock = DockStyle.Fill
        Using oForm = Host(oGrid, New Panel With {.Dock = DockStyle.Top, .Height = 40})
            oGrid._RefreshLayout()
            Pump()
            Assert.Equal(0, oForm.Controls.GetChildIndex(oGrid))
            Assert.Equal(40, oGrid.Top)
        End Using
    End Sub

    <Fact>
    Public Sub CellFormatting_TimeLengthFramesDatesAndCodes()
        ' Four computed columns copy Length through a DataColumn expression, so each column shows
        ' the same millisecond value under a different time format. Amount is ID × 1.5.
        Dim oTable = NewTable()
        For Each sName In {"Trimmed", "Cut", "Pal", "Ntsc"}
            oTable.Columns.Add(sName, GetType(Long), "Length")
        Next
        oTable.Columns.Add("Amount", GetType(Double), "ID * 1.5")
        Dim oGrid = NewGrid(oTable.DefaultView)
        oGrid._ColumnAddTime("Cut", "Cut", 80, oFormat:=EnumTimeFormat.HoursMinutesSecondsMilliseconds_1, FormatDetail:=DataGridView_List.EnumFormatDetail.Length, WithoutMilliseconds:=True)
        oGrid._ColumnAddTime("Pal", "Pal", 80, oFormat:=EnumTimeFormat.HoursMinutesSecondsMilliseconds_1, FormatDetail:=DataGridView_List.EnumFormatDetail.LengthPal)
        oGrid._ColumnAddTime("Ntsc", "Ntsc", 80, oFormat:=EnumTimeFormat.HoursMinutesSecondsMilliseconds_1, FormatDetail:=DataGridView_List.EnumFormatDetail.LengthNtsc)
        oGrid._ColumnAdd("Amount", "Amount", 60, Format:="0.00")
        oGrid._ColumnAddTime("Trimmed", "Trimmed", 80, oFormat:=EnumTimeFormat.HoursMinutesSecondsMilliseconds_1, DeleteZeroUnnecessary:=True, FormatDetail:=DataGridView_List.EnumFormatDetail.TimeTwoDecimals)
        Using oForm = Host(oGrid)
            ' Length 3723450 ms is 1 h 2 min 3.450 s, shown as 01:02:03.450. Row 1 holds -1500 ms
            ' and shows a leading minus: -00:00:01.500.
            Assert.Equal("01:02:03.450", Formatted(oGrid, "Length", 0))
            Assert.Equal("-00:00:01.500", Formatted(oGrid, "Length", 1))
            ' DeleteZeroUnnecessary with two decimals drops the zero fields in front. Row 0 gives
            ' 1:02:03.45, row 2 (65000 ms) gives 1:05.00, and row 1 (-1500 ms) shrinks to -1.50.
            Assert.Equal("1:02:03.45", Formatted(oGrid, "Trimmed", 0))
            Assert.Equal("1:05.00", Formatted(oGrid, "Trimmed", 2))
            Assert.Equal("-1.50", Formatted(oGrid, "Trimmed", 1))
            Assert.Equal(#3/4/1990#.ToShortDateString(), Formatted(oGrid, "Born", 0))

            ' Cut drops the milliseconds. Pal and Ntsc turn the .450 s into whole frames: 11 at 25
            ' per second (11.25), and 13 at about 30 per second.
            Assert.Equal("01:02:03", Formatted(oGrid, "Cut", 0))
            Assert.Equal("01:02:03.11", Formatted(oGrid, "Pal", 0))
            Assert.Equal("01:02:03.13", Formatted(oGrid, "Ntsc", 0))
            ' Amount on row 0 is 1 × 1.5, formatted with 0.00 as 1.50.
            Assert.Equal("1.50", Formatted(oGrid, "Amount", 0))

            ' The grid's default property, indexed by the Kind column's position, takes CItem
            ' pairs of code and text. Row 1 holds Kind 2, so it must show Company.
            oGrid(oGrid.Columns("Kind").Index).Add(New CItem(1, "Person"))
            oGrid(oGrid.Columns("Kind").Index).Add(New CItem(2, "Company"))
            Assert.Equal("Company", Formatted(oGrid, "Kind", 1))
        End Using
    End Sub

    <Fact>
    Public Sub ImageColumn_EventSuppliesFile_CacheReleasesUnseenImages()
        ' Thirty 4×4 PNG files go into a fresh temporary folder. Each file's top-left pixel has
        ' red set to i × 8, at most 232, so that pixel tells which file an image came from.
        Dim sFolder = IO.Path.Combine(IO.Path.GetTempPath(), "grid_images_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(sFolder)
        Dim oTable As New DataTable()
        oTable.Columns.Add("ID", GetType(Integer))
        oTable.Columns.Add("Photo", GetType(String))
        For i = 0 To 29
            Using oBmp As New Bitmap(4, 4)
                oBmp.SetPixel(0, 0, Color.FromArgb(255, i * 8, 0, 0))
                oBmp.Save(IO.Path.Combine(sFolder, "img" & i & ".png"), Imaging.ImageFormat.Png)
            End Using
            ' Photo holds only the bare name, such as img7. The _evImage handler below turns it
            ' into a full path by adding the folder and .png.
            oTable.Rows.Add(i, "img" & i)
        Next
        Dim oGrid As New DataGridView_List With {.Name = "grdImages", .Width = 300, .Height = 150}
        oGrid._ColumnAdd("ID", "ID", 40)
        oGrid._ColumnAddImage("Photo", "Photo", 40)
        AddHandler oGrid._evImage, Sub(sender, iRow, ByRef sFile) sFile = IO.Path.Combine(sFolder, IO.Path.GetFileName(sFile) & ".png")
        oGrid._DataSource = oTable.DefaultView
        oGrid._Activate = True
        Using oForm = Host(oGrid)
            ' Scrolling to row 25 brings the last rows into view. Wait then lets the grid load
            ' their images before the formatted value is read.
            oGrid.FirstDisplayedScrollingRowIndex = 25
            Wait(100)
            Dim oLast As Image = Formatted(oGrid, "Photo", 29)
            ' Row 29 must come from img29, whose red value is 232. A second read must return the
            ' same Image object, so a loaded image is reused rather than reopened.
            Assert.Equal(29 * 8, CType(oLast, Bitmap).GetPixel(0, 0).R)
            Assert.Same(oLast, Formatted(oGrid, "Photo", 29))

            ' Back at the top, row 29 is out of view. After more than five seconds its image must
            ' be disposed, which GDI+ reports by throwing ArgumentException from Width. The image
            ' of visible row 1 stays usable.
            oGrid.FirstDisplayedScrollingRowIndex = 0
            Wait(100)
            Dim oFirst As Image = Formatted(oGrid, "Photo", 1)
            Wait(5600)
            Assert.Throws(Of ArgumentException)(Function() oLast.Width)
            Assert.Equal(4, oFirst.Width)
        End Using
        ' The folder is removed only after the Using block has disposed the form and the grid.
        IO.Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub Search_SeeksOnSortedColumn_StarFilters_UserAndSqlFilter_RecordText()
        ' Shown lists the Name of each visible row. Unbound search and filter hide rows rather
        ' than remove them, so the visible rows are the ones to check.
        Dim Shown = Function(oList As DataGridView) oList.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Visible).Select(Function(r) CStr(r.Cells("Name").Value)).ToArray()
        Dim oGrid = NewGrid(NewTable().DefaultView)
        Dim sRecord = ""
        Dim iSearches = 0
        AddHandler oGrid._evRecordText, Sub(sText) sRecord = sText
        AddHandler oGrid._evSearchExecuted, Sub(sender) iSearches += 1
        Using oForm = Host(oGrid)
            ' In Name order the rows are Anna, Bruno, Carla, Dario, Elena. Searching C seeks
            ' Carla, the third of five, so the record text is 3 / 5 and _evSearchExecuted fires
            ' once. Each Wait gives the grid 400 ms to carry out the search.
            oGrid._Sort = "Name"
            oGrid._btnSearch_Click(Nothing, "C")
            Wait(400)
            Assert.Equal("Carla", oGrid.CurrentRow.Cells("Name").Value)
            Assert.Equal("3 / 5", sRecord)
            Assert.Equal(1, iSearches)

            ' A text with * filters instead of seeking. Only Bruno, Carla and Dario contain r, so
            ' three rows remain, in Name order.
            oGrid._btnSearch_Click(Nothing, "*r*")
            Wait(400)
            Assert.Equal({"Bruno", "Carla", "Dario"}, oGrid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Name").Value)))
            Assert.EndsWith(" / 3", sRecord)

            ' Clearing the search and setting _SqlFilter to ID > 2 leaves Bruno, Dario and Elena.
            ' The user filter a then keeps the names containing a, Dario and Elena, so both
            ' filters apply together.
            oGrid._btnSearch_Click(Nothing, "")
            oGrid._SqlFilter = "ID > 2"
            Wait(400)
            Assert.Equal(3, oGrid.Rows.Count)
            oGrid._btnFilter_Click("a", False)
            Wait(400)
            Assert.Equal({"Dario", "Elena"}, oGrid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Name").Value)))
        End Using

        ' Unbound, a text with * hides the rows that don't match, and the current cell leaves them.
        Dim oFree As New DataGridView_List With {.Name = "grdFree", .Width = 400}
        ' The unbound grid gets its five names as plain cell values, in table order.
        oFree._ColumnAdd("Name", "Name", 80)
        For Each sName In {"Carla", "Anna", "Bruno", "Dario", "Elena"}
            oFree.Rows(oFree.Rows.Add()).Cells("Name").Value = sName
        Next
        oFree._Activate = True
        AddHandler oFree._evRecordText, Sub(sText) sRecord = sText
        Using oForm = Host(oFree)
            oFree._Sort = "Name"
            ' Row 4 in Name order is Elena, whom *r* hides. The current cell must therefore move
            ' to Bruno, the first of the three rows left, and the record text becomes 1 / 3.
            oFree.CurrentCell = oFree.Rows(4).Cells("Name")
            oFree._btnSearch_Click(Nothing, "*r*")
            Wait(400)
            Assert.Equal({"Bruno", "Carla", "Dario"}, Shown(oFree))
            Assert.Equal("Bruno", oFree.CurrentRow.Cells("Name").Value)
            Assert.Equal("1 / 3", sRecord)

            ' An inner * joins pieces that must all be there, as the bound LIKE terms.
            oFree._btnSearch_Click(Nothing, "*r*o")
            Wait(400)
            Assert.Equal({"Bruno", "Dario"}, Shown(oFree))
            ' The user filter *l*a keeps Carla and Elena, each with an l followed by an a. The
            ' later search *n* narrows inside them to Elena alone, so search and user filter
            ' combine.
            oFree._btnSearch_Click(Nothing, "")
            oFree._btnFilter_Click("*l*a", False)
            Wait(400)
            Assert.Equal({"Carla", "Elena"}, Shown(oFree))
            oFree._btnSearch_Click(Nothing, "*n*")
            Wait(400)
            Assert.Equal({"Elena"}, Shown(oFree))
        End Using

        ' Bound, with no sorted column a * search has no field: the user filter alone decides.
        Dim oView = NewTable().DefaultView
        Dim oBound = NewGrid(oView)
        Using oForm = Host(oBound)
            oBound._Sort = "Name"
            oBound._btnFilter_Click("a", False)
            ' Clearing the view's sort after filtering restores table order. The filter a keeps
            ' Anna and drops Bruno, which gives the expected list.
            oView.Sort = ""
            oBound._btnSearch_Click(Nothing, "*r*")
            Wait(400)
            Assert.Equal({"Carla", "Anna", "Dario", "Elena"}, Shown(oBound))
        End Using
    End Sub

    <Fact>
    Public Sub Sort_HeaderClicks_KeepCurrentRow_SortPropertyAndEvent()
        Dim oGrid = NewGrid(NewTable().DefaultView)
        Dim iChanged = 0
        AddHandler oGrid._evSortChanged, Sub() iChanged += 1
        Using oForm = Host(oGrid)
            ' In table order row 3 is Dario. A left click on the Name header sorts ascending,
            ' raises _evSortChanged once and keeps Dario as the current row.
            oGrid.CurrentCell = oGrid.Rows(3).Cells("Name")
            MouseClick(oGrid, CellPoint(oGrid, "Name", -1))
            Assert.Equal("Name", oGrid._Sort)
            Assert.Equal(1, iChanged)
            Assert.Equal("Dario", oGrid.CurrentRow.Cells("Name").Value)
            Assert.Equal(SortOrder.Ascending, oGrid.Columns("Name").HeaderCell.SortGlyphDirection)

            ' A right click on a header appends that column as a further sort key, giving Name,ID.
            ' A left click replaces the sort instead, as checked further down.
            MouseClick(oGrid, CellPoint(oGrid, "ID", -1), MouseButtons.Right)
            Assert.Equal("Name,ID", oGrid._Sort)
            Assert.Equal("Dario", oGrid.CurrentRow.Cells("Name").Value)

            ' Kind DESC puts the Kind 2 rows first, Anna then Dario by Name, followed by Bruno
            ' from Kind 1. Dario stays current, and Kind shows the descending arrow.
            oGrid._Sort = "Kind DESC, Name"
            Assert.Equal({"Anna", "Dario", "Bruno"}, oGrid.Rows.Cast(Of DataGridViewRow).Take(3).Select(Function(r) CStr(r.Cells("Name").Value)))
            Assert.Equal(SortOrder.Descending, oGrid.Columns("Kind").HeaderCell.SortGlyphDirection)
            Assert.Equal("Dario", oGrid.CurrentRow.Cells("Name").Value)
            ' Columns that leave the sort lose their arrows, by _Sort and by a header click alike.
            Dim Glyphs = Function() oGrid.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.HeaderCell.SortGlyphDirection <> SortOrder.None).Select(Function(c) c.Name).ToArray()
            Assert.Equal({"Name", "Kind"}, Glyphs())
            ' A plain left click on ID replaces the two-key sort, so only ID keeps an arrow.
            MouseClick(oGrid, CellPoint(oGrid, "ID", -1))
            Assert.Equal("ID", oGrid._Sort)
            Assert.Equal({"ID"}, Glyphs())
        End Using
    End Sub

    <Fact>
    Public Sub Sort_Unbound_SecondaryKeysKeepTheirDirection_SortCompareEvent()
        Dim oGrid As New DataGridView_List With {.Name = "grdFree", .Width = 400}
        oGrid._ColumnAdd("Name", "Name", 80)
        oGrid._ColumnAdd("Kind", "Kind", 40)
        ' Four unbound rows, named b, a, c and d with Kinds 1, 2, 1 and 2, let each sort key and
        ' its direction be checked on its own.
        For Each oRow In {New Object() {"b", 1}, New Object() {"a", 2}, New Object() {"c", 1}, New Object() {"d", 2}}
            Dim i = oGrid.Rows.Add()
            oGrid.Rows(i).Cells("Name").Value = oRow(0)
            oGrid.Rows(i).Cells("Kind").Value = oRow(1)
        Next
        Dim oOrder = Function() String.Join("", oGrid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Name").Value)))
        Using oForm = Host(oGrid)
            ' Kind DESC, Name gives a and d (Kind 2), then b and c. Reversing Name gives dacb.
            ' Kind ascending with Name DESC gives c and b, then d and a.
            oGrid._Sort = "Kind DESC, Name"
            Assert.Equal("adbc", oOrder())
            oGrid._Sort = "Kind DESC, Name DESC"
            Assert.Equal("dacb", oOrder())
            oGrid._Sort = "Kind, Name DESC"
            Assert.Equal("cbda", oOrder())

            Dim iPositions As New List(Of Integer)
            ' The handler receives the position of the key being compared. For position 0, Kind,
            ' it reverses the comparison and marks it handled. For any other position it leaves
            ' the comparison to the grid.
            AddHandler oGrid._evSortCompare, Sub(iColumn, ByRef e, iPosition, ByRef bHandled)
                                                  iPositions.Add(iPosition)
                                                  If iPosition = 0 Then
                                                      e.SortResult = -CInt(e.CellValue1).CompareTo(CInt(e.CellValue2))
                                                      bHandled = True
                                                  End If
                                              End Sub
            ' With Kind reversed by the handler and Name ascending, Kind, Name yields adbc, the
            ' same as Kind DESC, Name. Position 1 in the list shows the handler was also called
            ' for the Name key.
            oGrid._Sort = "Kind, Name"
            Assert.Equal("adbc", oOrder())
            Assert.Contains(1, iPositions)
        End Using
    End Sub

    <Fact>
    Public Sub Keyboard_CopyCutPasteDelete_EnterDoubleClick_CtrlFTogglesSearch()
        Dim oGrid = NewGrid(NewTable().DefaultView)
        ' _EnableFromKeyboard is switched on, and each command event appends its word to oSeen so
        ' the order of the raised events can be compared.
        oGrid._EnableFromKeyboard = True
        Dim oSeen As New List(Of String)
        AddHandler oGrid._evCopy, Sub() oSeen.Add("copy")
        AddHandler oGrid._evCut, Sub() oSeen.Add("cut")
        AddHandler oGrid._evPaste, Sub() oSeen.Add("paste")
        AddHandler oGrid._evDelete, Sub() oSeen.Add("delete")
        AddHandler oGrid.DoubleClick, Sub() oSeen.Add("open")
        Using oForm = Host(oGrid)
            oGrid.CurrentCell = oGrid.Rows(1).Cells("Name")
            ' Ctrl+C, Ctrl+X, Ctrl+V, Shift+Insert, Delete and Enter must raise copy, cut, paste
            ' twice, delete and a DoubleClick, in that order. Enter must not move the current row
            ' off row 1.
            For Each eKey In {Keys.Control Or Keys.C, Keys.Control Or Keys.X, Keys.Control Or Keys.V, Keys.Shift Or Keys.Insert, Keys.Delete, Keys.Enter}
                PressKey(oGrid, eKey)
            Next
            Assert.Equal({"copy", "cut", "paste", "paste", "delete", "open"}, oSeen)
            Assert.Equal(1, oGrid.CurrentRow.Index)

            ' Shift+Home is the grid's own selection key: it pastes nothing.
            PressKey(oGrid, Keys.Shift Or Keys.Home)
            Assert.Equal(6, oSeen.Count)
            ' Instead of pasting, the key moves the current cell to the ID column.
            Assert.Equal(oGrid.Columns("ID").Index, oGrid.CurrentCell.ColumnIndex)

            ' Ctrl+F must flip _SearchShow, whatever its starting value.
            Dim bShow = oGrid._SearchShow
            PressKey(oGrid, Keys.Control Or Keys.F)
            Assert.Equal(Not bShow, oGrid._SearchShow)
        End Using
    End Sub

    <Fact>
    Public Sub DragAndDrop_DragEvent_DropMoveAndDropOnRow_AutoScroll()
        Dim oTable = NewTable()
        ' Twenty-five extra rows make thirty, more than the 200-pixel grid shows, so the
        ' auto-scroll part has room to scroll.
        For i = 6 To 30
            oTable.Rows.Add(i, "Name" & i, 0L, Date.Today, False, 1)
        Next
        Dim oGrid = NewGrid(oTable.DefaultView)
        oGrid._AllowDrag = True
        oGrid._AllowDrop = True
        Dim iDragRow = -1, iDropRow = -1, iMoveRow = -1, bEnd = False
        ' The handler records the row the drag starts from and sets bStarted so the grid goes on
        ' with the drag.
        AddHandler oGrid._evDrag, Sub(sender, e, iRow, iCol, ByRef bStarted)
                                      iDragRow = iRow
                                      bStarted = True
                                  End Sub
        AddHandler oGrid._evDropMouseMove, Sub(sender, x, y, iRow, iCol) iMoveRow = iRow
        AddHandler oGrid._evDragDrop, Sub(sender, iRow, iCol, bFirst) iDropRow = iRow
        AddHandler oGrid._evDropEnd, Sub() bEnd = True
        Using oForm = Host(oGrid)
            ' The pointer stands where the drag goes before the button is down, as the X server
            ' tells its moves to the grid without the button held.
            Dim oFrom = CellPoint(oGrid, "Name", 1)
            Cursor.Position = oGrid.PointToScreen(CellPoint(oGrid, "Name", 3))
            Wait(100)
            MouseDown(oGrid, oFrom)
            ' A 20-pixel move with the button down starts the drag from row 1. Wait then lets the
            ' grid report the pointer over row 3 through _evDropMouseMove.
            MouseMove(oGrid, New Point(oFrom.X + 20, oFrom.Y))
            Assert.Equal(1, iDragRow)
            Wait(500)
            Assert.Equal(3, iMoveRow)
            ' Releasing over row 3 drops there and ends the drag with _evDropEnd.
            MouseUp(oGrid, CellPoint(oGrid, "Name", 3))
            Assert.Equal(3, iDropRow)
            Assert.True(bEnd)

            ' The second drag holds the pointer 5 pixels above the bottom edge. After 700 ms the
            ' grid must have scrolled down.
            Cursor.Position = oGrid.PointToScreen(New Point(oFrom.X, oGrid.Height - 5))
            Wait(100)
            MouseDown(oGrid, oFrom)
            MouseMove(oGrid, New Point(oFrom.X + 20, oFrom.Y))
            Wait(700)
            Assert.True(oGrid.FirstDisplayedScrollingRowIndex > 0)
            MouseUp(oGrid, New Point(oFrom.X, oGrid.Height - 5))
        End Using
    End Sub

    <Fact>
    Public Sub NestedRow_OpensUnderRowFromExpandCell_AndCloses()
        Dim oGrid = NewGrid(NewTable().DefaultView)
        ' The panel starts hidden and sits inside the grid. _NestedRowControl makes it the control
        ' shown under an opened row.
        Dim oPanel As New Panel With {.Height = 60, .Visible = False, .BackColor = Color.Orange}
        oGrid.Controls.Add(oPanel)
        oGrid._NestedRowControl = oPanel
        Dim oSeen As New List(Of String)
        ' BeforeOpen gets the row and, by reference, the height to add. Raising that height by 10
        ' must show in the row's final height.
        AddHandler oGrid._evNestedShow_BeforeOpen, Sub(sender, dRow, ByRef iHeight)
                                                       oSeen.Add("before " & dRow.Index)
                                                       iHeight += 10
                                                   End Sub
        AddHandler oGrid._evNestedShow_AfterOpen, Sub(sender, dRow) oSeen.Add("after " & dRow.Index)
        AddHandler oGrid._evNestedHide, Sub(sender) oSeen.Add("hide")
        Using oForm = Host(oGrid)
            Dim iHeight = oGrid.Rows(1).Height
            ' _Nested_ColumnIndex gives the expand column, whose cell is clicked to open and close
            ' the nested row.
            Dim sExpand = oGrid.Columns(oGrid._Nested_ColumnIndex()).Name
            Assert.True(oGrid.Columns(sExpand).Visible)
            MouseClick(oGrid, CellPoint(oGrid, sExpand, 1))
            Wait(100)
            Assert.Equal({"before 1", "after 1"}, oSeen)
            ' The opened row grows by the panel's 60 pixels, 2 more that the grid adds, and the 10
            ' from the handler. The panel must sit below the row's original height.
            Assert.Equal(iHeight + 60 + 2 + 10, oGrid.Rows(1).Height)
            Assert.True(oPanel.Visible)
            Assert.True(oPanel.Top >= oGrid.GetRowDisplayRectangle(1, False).Top + iHeight)

            ' A second click on the same expand cell closes the nested row: _evNestedHide fires,
            ' the row returns to its old height and the panel is hidden.
            MouseClick(oGrid, CellPoint(oGrid, sExpand, 1))
            Assert.Equal("hide", oSeen.Last())
            Assert.Equal(iHeight, oGrid.Rows(1).Height)
            Assert.False(oPanel.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Rows_AddDeletePosition_VirtualMode_OneRowHeight()
        Dim oTable = NewTable()
        Dim oGrid = NewGrid(oTable.DefaultView)
        Using oForm = Host(oGrid)
            ' _RowAdd with parallel lists of fields and values appends Fabio as the sixth row. It
            ' returns the same row that _Row(5) gives back.
            Dim oRow = oGrid._RowAdd(New List(Of String) From {"ID", "Name"}, New List(Of Object) From {6, "Fabio"})
            Assert.Equal(6, oGrid.Rows.Count)
            Assert.Same(oRow, oGrid._Row(5))
            ' A field the table lacks adds nothing, and leaves no pending row for the next add.
            Assert.Null(oGrid._RowAdd(New List(Of String) From {"Nope"}, New List(Of Object) From {1}))
            Assert.Equal({6, 6}, {oGrid.Rows.Count, oTable.Rows.Count})
            ' A row added by one field and value is deleted straight away, and _RowDelete reports
            ' success. Both counts return to six.
            Assert.True(oGrid._RowDelete(oGrid._RowAdd("ID", 7)))
            Assert.Equal({6, 6}, {oGrid.Rows.Count, oTable.Rows.Count})

            ' In Name order, grid row 0 is Anna, who is row 1 of the table. _CellSet(2) moves to
            ' Carla, and _CellGet reads row 2 back.
            oGrid._Sort = "Name"
            Assert.Equal(1, oGrid._RowIndex(0))
            oGrid._CellSet(2)
            Assert.Equal("Carla", oGrid._Row().Item("Name"))
            Dim iFirst, iRow, iCell As Integer
            oGrid._CellGet(iFirst, iRow, iCell)
            Assert.Equal(2, iRow)
            ' SelectRowCell both makes row 4 current and selects it.
            oGrid.SelectRowCell(4, oGrid.Columns("ID").Index)
            Assert.Equal(4, oGrid.CurrentCell.RowIndex)
            Assert.True(oGrid.Rows(4).Selected)

            ' Deleting Fabio through the row that _RowAdd returned leaves five rows.
            Assert.True(oGrid._RowDelete(oRow))
            Assert.Equal(5, oGrid.Rows.Count)

            ' Setting one row to 40 pixels spreads to every row once the message pump runs.
            oGrid.Rows(1).Height = 40
            Wait(50)
            Assert.True(oGrid.Rows.Cast(Of DataGridViewRow).All(Function(r) r.Height = 40))
            ' A user's drag of a row divider sets every row to the new height, the second one too.
            oGrid.AllowUserToResizeRows = True
            ' The divider drag starts 2 pixels above the bottom of row 1's header cell and moves
            ' up 10, so every row becomes 40 − 10 = 30 pixels.
            Dim oRect = oGrid.GetCellDisplayRectangle(-1, 1, False)
            XInput.Drag(oGrid, New Point(oRect.X + 5, oRect.Bottom - 2), oGrid, New Point(oRect.X + 5, oRect.Bottom - 12))
            Wait(50)
            Assert.True(oGrid.Rows.Cast(Of DataGridViewRow).All(Function(r) r.Height = 30))
        End Using

        ' A second grid uses a new, unsorted view of the same table, which is back to five rows.
        ' _MemoryDS fills it and leaves it in VirtualMode, and row 1 must read Anna both as a cell
        ' value and through _Row(1).
        Dim oVirtual As New DataGridView_List With {.Name = "grdVirtual"}
        oVirtual._ColumnAdd("ID", "ID", 40)
        oVirtual._ColumnAdd("Name", "Name", 100)
        oVirtual._Activate = True
        oVirtual._MemoryDS(New DataView(oTable))
        Using oForm = Host(oVirtual)
            Assert.True(oVirtual.VirtualMode)
            Assert.Equal(5, oVirtual.RowCount)
            Assert.Equal("Anna", oVirtual.Rows(1).Cells("Name").Value)
            Assert.Equal("Anna", oVirtual._Row(1).Item("Name"))
        End Using
    End Sub

    <Fact>
    Public Sub Dispose_FromForm_RunsTheGridsOwnRelease()
        ' Disposing the form that Host returned must also dispose the grid. After that, _Column()
        ' gives Nothing.
        Dim oGrid = NewGrid(NewTable().DefaultView)
        Dim oForm = Host(oGrid)
        oForm.Dispose()
        Assert.True(oGrid.IsDisposed)
        Assert.Null(oGrid._Column())
    End Sub
End Class
