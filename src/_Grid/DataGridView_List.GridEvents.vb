' Reacts to the grid's own WinForms events. On a right click it selects a row, and in column
' headers it paints numbers that show sort priority. In virtual mode it supplies cell values from
' stPrivate.MemoryDS, it handles multi-column sorting on header clicks, and it saves and loads the
' column layout to and from an XML view file. State is shared through stPrivate (the sort column
' list, the header font, the freeze flags and the in-memory rows) and through fields such as
' _ViewLastFile, _Activate and disposed. The layout handlers save only when the grid holds mouse
' capture and FreezeSaveView is False. _Execute_ViewUsed raises that flag around
' _Perform_ViewLoad, so the loader's own column changes do not trigger saves.
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace _Grid
    Partial Public Class DataGridView_List : Inherits DataGridView : Implements IDisposable


#Region "Event"

#End Region

        '   @  conversió a partir de DataGridView_Grid
        Private Sub DataGridView_List_CellMouseDown(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles _
            Me.CellMouseDown

            ' bSelect decides whether the right-clicked row becomes the current row and the only
            ' selected row. It starts False, so every path that does not set it leaves the
            ' selection as it was.
            Dim i As Integer
            Dim bSelect As Boolean = False


            ' Only the right button does any work here; left, middle and any other button fall
            ' through with no action.
            Select Case e.Button
                Case Windows.Forms.MouseButtons.Left

                Case Windows.Forms.MouseButtons.Middle

                Case Windows.Forms.MouseButtons.Right
                    Try
                        ' no permet botó dret si es el "Select All" de les columnes     ' ComboBox de les columnes
                        If Not (e.ColumnIndex = -1 And e.RowIndex = -1) Then
                            ' 12.527.23

                            ' canvi posició row o col
                            If (My.Computer.Keyboard.CtrlKeyDown = False) AndAlso (My.Computer.Keyboard.AltKeyDown = False) AndAlso (My.Computer.Keyboard.ShiftKeyDown = False) Then
                                ' This is reached only when no Ctrl, Alt or Shift key is held.
                                ' Even then, only FullRowSelect and RowHeaderSelect can set
                                ' bSelect, so in other selection modes a right click never moves
                                ' the selection.
                                Select Case Me.SelectionMode
                                    Case DataGridViewSelectionMode.FullRowSelect, DataGridViewSelectionMode.RowHeaderSelect
                                        'el que passa es que si fem ctrl + shift seonma en rowselct i no entra pq fa un highlight i de les rows no

                                        If (e.RowIndex >= 0) AndAlso (e.RowIndex < Me.Rows.Count) Then
                                            ' The clicked row must be a real data row; a header
                                            ' row (-1) or an index past Rows.Count leaves bSelect
                                            ' False.
                                            bSelect = True

                                            Try
                                                ' When there is no current row, bSelect stays True.
                                                ' Otherwise a click on the current row or on any
                                                ' already selected row keeps the selection: with
                                                ' rows 2, 3 and 5 selected and row 3 right-clicked,
                                                ' all three stay selected.
                                                If Me.CurrentRow IsNot Nothing Then
                                                    If Me.CurrentRow.Index = e.RowIndex Then
                                                        ' es la mateixa
                                                        bSelect = False
                                                        ' 12.528.1 a no se sell la mateixa que la current"
                                                    Else
                                                        ' selezt row
                                                        For i = 0 To Me.SelectedRows.Count - 1
                                                            If Me.SelectedRows(i).Index = e.RowIndex Then
                                                                ' es la mateixa
                                                                bSelect = False
                                                                ' 12.528.1 a no sel sel "
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    Case Else
                                End Select
                            End If
                            If bSelect Then
                                Try
                                    ' The current cell moves first. On the row header, ColumnIndex
                                    ' is -1, so Cells(-1) throws and the error is swallowed, but
                                    ' the row selection below still runs.
                                    Me.CurrentCell = Me.Rows(e.RowIndex).Cells(e.ColumnIndex)
                                Catch ex As Exception
                                End Try

                                ' per a que colgui en click dret
                                Try
                                    ' The selection is cleared before the clicked row is selected,
                                    ' so the right-clicked row ends up as the only selected row.
                                    Me.ClearSelection()
                                    Me.Rows(e.RowIndex).Selected = True
                                Catch ex As Exception
                                End Try
                            End If
                            ' -------------
                        End If
                    Catch EX As Exception

                    End Try
                Case Else

            End Select
        End Sub

        Private Sub DataGridView_List_CellPainting(sender As Object, e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles Me.CellPainting
            Dim fw As Single
            Dim i As Integer
            Dim rectSortGlyph As RectangleF

            If disposed = False Then
                Try
                    ' Only column header cells (RowIndex -1) with a real column index are custom
                    ' painted; all other cells use default painting.
                    If (e.RowIndex = -1) AndAlso (e.ColumnIndex >= 0) Then
                        Try
                            Select Case Me.Columns.Item(e.ColumnIndex).HeaderCell.SortGlyphDirection
                                Case Windows.Forms.SortOrder.Ascending, Windows.Forms.SortOrder.Descending

                                    ' IndexOf gives this column's position in the sort list, and
                                    ' +1 makes it 1-based. A column missing from the list gives -1
                                    ' + 1 = 0, which fails the range check. Example: with
                                    ' oColumnIndex = {4, 1}, painting column 1 gives i = 2.
                                    i = stPrivate.oSort.oColumnIndex.IndexOf(e.ColumnIndex) + 1

                                    If (i >= 1) AndAlso (i <= stPrivate.oSort.oColumnIndex.Count) Then
                                        ' fw is the width left over after the number's text,
                                        ' clamped at 0, so the number's rectangle is the rightmost
                                        ' strip of the cell. Example: a cell 100 wide and text 7
                                        ' wide give fw = 93, so the rectangle is moved 93 right
                                        ' and is 7 wide.
                                        fw = Math.Max(0, e.CellBounds.Width - e.Graphics.MeasureString(i.ToString(), stPrivate.oFont).Width)
                                        rectSortGlyph = e.CellBounds
                                        rectSortGlyph.X += fw
                                        rectSortGlyph.Width -= fw

                                        ' The cell is painted in full first, sort glyph included,
                                        ' and then the number is drawn on top. Handled = True then
                                        ' stops the default painting from drawing over the number.
                                        e.PaintBackground(e.CellBounds, False)
                                        e.Paint(e.CellBounds, DataGridViewPaintParts.All)
                                        e.Graphics.DrawString(i.ToString(), stPrivate.oFont, Brushes.Black, rectSortGlyph)
                                        e.Handled = True
                                    End If
                            End Select

                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try

            Else
                ' After disposal, every cell's painting is marked handled, so nothing is drawn.
                e.Handled = True
            End If
        End Sub

        Private Sub DataGridView_List_CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs) Handles Me.CellValueNeeded
            Try
                ' getting value for... (ex)
                ' 03.090.20
                If stPrivate.MemoryDS IsNot Nothing Then
                    Dim i As Integer
                    Dim sColumn As String
                    sColumn = Me.Columns.Item(e.ColumnIndex).Name 'ColumnName porta el ColumnIndex

                    Select Case sColumn
                        ' The false column gets no value at all.
                        Case stPrivate.oFalseColumn.Name
                        ' The nested column acts as a row marker: it is True only on the row whose
                        ' index equals stNested.dRow.Index, and only while stNested.bVisible is
                        ' set. Every other row gets False.
                        Case stNested.ColumnName
                            If stNested.bVisible Then
                                If stNested.dRow.Index = e.RowIndex Then
                                    e.Value = True
                                Else
                                    e.Value = False
                                End If
                            Else
                                e.Value = False
                            End If

                        Case Else
                            ' 04.072.91
                            If (e.RowIndex >= 0) AndAlso (e.RowIndex < stPrivate.MemoryDS.Count) Then
                                ' MemoryDS_Column is searched with the lower-cased grid column
                                ' name. When a match is found the value is read by position;
                                ' otherwise it is read from the row by the column's own name.
                                i = stPrivate.MemoryDS_Column.IndexOf(sColumn.ToLower()) ' camps en minúscules ( de tornar-los a posar minúscules)
                                If i >= 0 Then
                                    e.Value = stPrivate.MemoryDS(e.RowIndex).Item(i)
                                Else
                                    e.Value = stPrivate.MemoryDS(e.RowIndex).Item(sColumn)
                                End If
                            End If
                    End Select
                Else
                    ' per error 
                    If _DataSource Is Nothing Then
                        RaiseEvent _evCellValueNeeded(sender, e)
                    End If
                End If
            Catch ex As Exception
                ' event fire when massively refresh 07.108
            End Try
        End Sub

        Private Sub DataGridView_List_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs) Handles Me.ColumnAdded
            Try
                ' When sorting is disabled, every newly added column is made NotSortable, so a
                ' header click does not sort it.
                If Not _SortEnable Then
                    Columns.Item(e.Column.Index).SortMode = DataGridViewColumnSortMode.NotSortable
                End If
            Catch ex As Exception

            End Try
        End Sub

        Private Sub DataGridView_List_ColumnDisplayIndexChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles Me.ColumnDisplayIndexChanged
            If disposed = False Then
                ' Only display-index changes made while the grid holds mouse capture are saved.
                ' Changes made from code, such as those made by _Perform_ViewLoad, do not save the
                ' view.
                If Me.Capture Then

                    If stPrivate.FreezeSaveView = False Then
                        If String.IsNullOrEmpty(_ViewLastFile) = False Then
                            _Perform_SaveLastFile()
                        End If
                    End If
                End If
            End If
        End Sub

        Private Sub DataGridView_List_ColumnHeaderMouseClick(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles Me.ColumnHeaderMouseClick
            Dim bMouseRight As Boolean
            Dim iCount As Integer
            Dim iTemp As Integer
            Dim strSort As String = ""
            Dim oAuxColumn As Windows.Forms.DataGridViewColumn
            Dim oSortOrder As New List(Of String)
            Dim oSortDirection As New List(Of System.Windows.Forms.SortOrder)

            ' When sorting is disabled, the handler only clears its local lists.
            If _SortEnable Then
                Try
                    ' A button other than left or right leaves bMouseRight at its default False,
                    ' so it is passed on the same way as a left click.
                    Select Case e.Button
                        Case Windows.Forms.MouseButtons.Left
                            bMouseRight = False
                        ' The right button passes bMouseRight = True to
                        ' _Update_ColumnSortDueToHeaderClick; the left button passes False.
                        Case Windows.Forms.MouseButtons.Right
                            bMouseRight = True
                    End Select

                    ' Everything after this call works from stPrivate.oSort.oColumnIndex and from
                    ' the header glyphs as they stand once this call returns.
                    _Update_ColumnSortDueToHeaderClick(bMouseRight, e.ColumnIndex)


                    ' In virtual mode, the first pass clears the glyph of any column that is no
                    ' longer in the sort list, so stale arrows do not feed the sort expression.
                    If Me.VirtualMode Then
                        For iCount = 0 To Me.Columns.Count - 1
                            oAuxColumn = Me.Columns.Item(iCount)
                            Select Case oAuxColumn.HeaderCell.SortGlyphDirection
                                Case Windows.Forms.SortOrder.Ascending, Windows.Forms.SortOrder.Descending
                                    If stPrivate.oSort.oColumnIndex.IndexOf(iCount) < 0 Then
                                        oAuxColumn.HeaderCell.SortGlyphDirection = SortOrder.None


                                    End If
                                Case Else
                            End Select
                            oAuxColumn = Nothing
                        Next

                        ' The sort expression is built in sort-list order. A listed column that
                        ' has no glyph yet is added by name as ascending. Example: list {2, 0},
                        ' with column 2 Descending and column 0 None, gives "Name2 DESC,Name0" and
                        ' directions Descending then Ascending.
                        For iCount = 0 To stPrivate.oSort.oColumnIndex.Count - 1
                            oAuxColumn = Me.Columns.Item(stPrivate.oSort.oColumnIndex.Item(iCount))
                            Select Case oAuxColumn.HeaderCell.SortGlyphDirection
                                Case Windows.Forms.SortOrder.Ascending, Windows.Forms.SortOrder.Descending
                                Case Else
                                    oSortOrder.Add(oAuxColumn.Name)
                                    oSortDirection.Add(Windows.Forms.SortOrder.Ascending)
                                    Continue For
                            End Select
                            oSortOrder.Add(String.Format("{0}{1}", oAuxColumn.Name, If(oAuxColumn.HeaderCell.SortGlyphDirection = Windows.Forms.SortOrder.Descending, " DESC", "")))
                            oSortDirection.Add(oAuxColumn.HeaderCell.SortGlyphDirection)
                            oAuxColumn = Nothing
                        Next
                    Else
                        ' In bound mode each glyph is taken as it is, so a listed column with no
                        ' glyph contributes its bare name and the direction None.
                        For iCount = 0 To stPrivate.oSort.oColumnIndex.Count - 1
                            oAuxColumn = Me.Columns.Item(stPrivate.oSort.oColumnIndex.Item(iCount))
                            oSortOrder.Add(String.Format("{0}{1}", oAuxColumn.Name, If(oAuxColumn.HeaderCell.SortGlyphDirection = Windows.Forms.SortOrder.Descending, " DESC", "")))
                            oSortDirection.Add(oAuxColumn.HeaderCell.SortGlyphDirection)
                            oAuxColumn = Nothing
                        Next
                    End If
                    ' The entries are joined with commas; an empty sort list leaves strSort as "".
                    If oSortOrder.Count > 0 Then
                        strSort = String.Join(",", oSortOrder)
                    End If


                    Try
                        ' The sort the data source actually holds is read back first, so the
                        ' comparison below is made against the source and not against a possibly
                        ' stale stored value.
                        If Me._DataSource IsNot Nothing Then
                            stPrivate.oSort.Sort = Me._DataSource.Sort
                        End If
                    Catch ex As Exception

                    End Try


                    ' The data source is assigned only when the expression has changed, so clicks
                    ' that produce the same sort do not re-sort the data.
                    If String.Compare(stPrivate.oSort.Sort, strSort) <> 0 Then
                        Try
                            ' DataBinding sort link
                            If Me._DataSource IsNot Nothing Then
                                Me._DataSource.Sort = strSort
                            End If


                            stPrivate.oSort.Sort = strSort
                        Catch ex As Exception
                            ' A sort the data source rejects is not stored, and the glyphs, the
                            ' event and the view save below are skipped.
                            Throw
                        End Try
                    End If

                    ' Bound grids too: Mono's reset of a bound grid leaves the glyphs of columns
                    ' outside the sort.
                    For iCount = 0 To Me.Columns.Count - 1
                        ' oColumnIndex and oSortDirection were filled in the same order, so a
                        ' column's position in the sort list is also its index into
                        ' oSortDirection.
                        oAuxColumn = Me.Columns.Item(iCount)
                        iTemp = stPrivate.oSort.oColumnIndex.IndexOf(iCount)
                        If iTemp < 0 Then
                            If oAuxColumn.HeaderCell.SortGlyphDirection <> SortOrder.None Then
                                oAuxColumn.HeaderCell.SortGlyphDirection = SortOrder.None
                            End If
                        Else
                            ' Setting a sort glyph on a NotSortable column raises
                            ' InvalidOperationException, so the column's SortMode is switched to
                            ' Automatic before its glyph is set.
                            oAuxColumn.SortMode = DataGridViewColumnSortMode.Automatic
                            oAuxColumn.HeaderCell.SortGlyphDirection = oSortDirection.Item(iTemp)
                        End If

                        oAuxColumn = Nothing
                    Next


                    strSort = stPrivate.oSort.Sort
                    ' Subscribers are notified only after the glyphs reflect the final sort.
                    RaiseEvent _evSortChanged()

                    ' An unbound grid with columns sorts its own rows through _Fire_SortCompare; a
                    ' bound grid is left to the data source.
                    If Me._DataSource Is Nothing Then
                        If Me.Columns.Count > 0 Then
                            _Fire_SortCompare()
                        End If
                    End If


                    ' A successful sort is saved to the last view file whenever one is set; unlike
                    ' the layout handlers, this save does not check capture or FreezeSaveView.
                    If String.IsNullOrEmpty(_ViewLastFile) = False Then
                        _Perform_SaveLastFile()
                    End If

                Catch ex As Exception

                End Try

                ' This runs even when the sorting block above failed, because that block swallows
                ' its exceptions.
                TryRestorePositionAfterSort(Me.mouseClickRowReference, Me.mouseClickCellIndexReference)

                Try
                    ' In virtual mode the grid is refreshed so that the rows repaint and their
                    ' values are requested again in the new order.
                    If Me.VirtualMode Then
                        Me.Refresh()
                    End If
                Catch ex As Exception

                End Try
            End If

            ' The local lists are cleared and released on every path, including when sorting is
            ' disabled.
            oSortDirection.Clear()
            oSortDirection = Nothing
            oSortOrder.Clear()
            oSortOrder = Nothing
            strSort = Nothing
        End Sub

        Private Sub DataGridView_List_ColumnHeadersHeightChanged(sender As Object, e As EventArgs) Handles Me.ColumnHeadersHeightChanged
            ' Header height changes are saved only when _Activate is set and the grid holds
            ' capture; this handler does not check disposed.
            If _Activate Then
                If Me.Capture Then
                    If stPrivate.FreezeSaveView = False Then
                        If String.IsNullOrEmpty(_ViewLastFile) = False Then
                            _Perform_SaveLastFile()
                        End If
                    End If
                End If
            End If
        End Sub

        Private Sub DataGridView_List_ColumnSortModeChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles Me.ColumnSortModeChanged
            If disposed = False Then
                If Me.Capture AndAlso _Activate Then
                    If stPrivate.FreezeSaveView = False Then
                        If String.IsNullOrEmpty(_ViewLastFile) = False Then
                            _Perform_SaveLastFile()
                        End If
                    End If
                End If
            End If
        End Sub

        Private Sub DataGridView_List_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles Me.ColumnWidthChanged
            If disposed = False Then
                If Me.Capture AndAlso _Activate Then
                    ' After a user resize, the false column's width and the nested column's
                    ' display index are adjusted before the view is saved.
                    If _AddFalseColumn Then
                        _SetWidthFalseColumn()
                    End If

                    _Nested_SetDisplayIndexColumn()

                    If stPrivate.FreezeSaveView = False Then
                        If String.IsNullOrEmpty(_ViewLastFile) = False Then
                            _Perform_SaveLastFile()
                        End If
                    End If
                End If
            End If
        End Sub

        Private Sub _Execute_ViewUsed(ByVal sViewFile As String)
            Dim sFile As String
            Dim sView As String = ""
            Dim bDefault As Boolean

            ' FreezeSaveView both blocks a second load from starting and stops the layout handlers
            ' from saving while the load changes columns. It is cleared again once the load
            ' returns.
            If stPrivate.FreezeSaveView = False AndAlso Me.Enabled AndAlso _Activate Then
                stPrivate.FreezeSaveView = True

                ' The last saved view takes priority whenever it is not frozen, views are enabled
                ' and its .xml file exists.
                If (stPrivate.oView.bFreezeLastFile = False) AndAlso _ViewEnable AndAlso (String.IsNullOrEmpty(_ViewLastFile) = False) AndAlso WelsaLio_GP._File.modFile._Exist(_ViewLastFile & ".xml") Then
                    sView = _ViewLastFile

                Else
                    ' (i.Next) existeix en el defecte ?  First Check 
                    If String.IsNullOrEmpty(sViewFile) Then
                        sFile = stPrivate.oView.DefaultFile

                        If WelsaLio_GP._File.modFile._Exist(sFile & ".xml") Then
                            sView = sFile
                        Else
                            bDefault = True
                        End If
                    Else
                        ' A named view is resolved inside _ViewFolder. Paths are kept without the
                        ' extension, which _Perform_ViewLoad appends.
                        sView = WelsaLio_GP._Folder.modFolder._BackslashAdd(_ViewFolder) & sViewFile
                    End If
                End If

                _Perform_ViewLoad(sView, bDefault)

                stPrivate.FreezeSaveView = False
            End If

            sFile = Nothing
            sView = Nothing
        End Sub

        '   definitiu --> column, row i sort
        Public Sub _Perform_ViewLoad()
            ' The view named in stPrivate.oView.Used is loaded through the selection rules of
            ' _Execute_ViewUsed.
            _Execute_ViewUsed(stPrivate.oView.Used)
        End Sub

        '   definitiu --> column, row i sort
        Public Sub _Perform_ViewLoad(ByVal sViewFile As String, ByVal bDesign As Boolean)
            Dim i As Integer
            Dim j As Integer
            Dim x As Integer
            Dim sValue As String
            Dim strVisibleIndex_key As String = ""
            Dim sData As String = ""
            Dim sColumn As String
            Dim iPosColum As Integer
            Dim iHeight_Row As Integer
            Dim iHeight_Header As Integer
            Dim cConfig As New WelsaLio_GP._Config.CConfig()
            Dim oColumnOrderComparer As DataGridView_List.ColumnOrderComparer = New ColumnOrderComparer
            ' ColumnOrder has one slot per grid column. Slots that never get filled keep
            ' ColumnIndex -1 from the loop below and are skipped when the layout is applied.
            Dim ColumnOrder As S_ColumnOrder() = New S_ColumnOrder(Me.Columns.Count - 1) {}
            ' Both freeze flags are saved and forced True for the whole load. They are restored at
            ' the end, after which _SetWidthFalseColumn and _Nested_SetDisplayIndexColumn each run
            ' once.
            Dim bBackFalseColumnFreeze As Boolean = stPrivate.oFalseColumn.bFreeze
            Dim bBackNestedFreeze As Boolean = stPrivate.bFreezeNestedColumn


            stPrivate.oFalseColumn.bFreeze = True
            stPrivate.bFreezeNestedColumn = True

            Try
                If String.IsNullOrEmpty(sViewFile) = False Then
                    ' Heights are read from the ColumnHeader and Row sections. An unparsable or
                    ' missing value becomes 0, which means the current height is left unchanged.
                    cConfig._FileName = sViewFile & ".xml"

                    Try
                        sValue = cConfig._Read("ColumnHeader", "Height")

                        If Int32.TryParse(sValue, iHeight_Header) = False Then
                            iHeight_Header = 0
                        End If
                    Catch ex As Exception
                    End Try

                    Try
                        sValue = cConfig._Read("Row", "Height")

                        If Int32.TryParse(sValue, iHeight_Row) = False Then
                            iHeight_Row = 0
                        End If
                    Catch ex As Exception
                    End Try
                End If


                Try
                    If bDesign Then
                        iHeight_Row = Me.ColumnHeadersHeight
                        iHeight_Header = 0
                    End If

                    ' A positive row height goes to RowTemplate and to stPrivate.RowHeight, and
                    ' UpdateRowHeightInfo(0, True) carries it to the existing rows. With no
                    ' height, stPrivate.RowHeight simply mirrors the template.
                    If iHeight_Row > 0 Then
                        Me.RowTemplate.Height = iHeight_Row
                        stPrivate.RowHeight = iHeight_Row


                        If Me.RowCount > 0 Then
                            Me.UpdateRowHeightInfo(0, True)
                        End If
                    Else
                        stPrivate.RowHeight = Me.RowTemplate.Height
                    End If
                Catch ex As Exception
                End Try

                Try
                    ' The header height is assigned only when it is positive and differs from the
                    ' current height.
                    If iHeight_Header > 0 AndAlso (Me.ColumnHeadersHeight <> iHeight_Header) Then
                        Me.ColumnHeadersHeight = iHeight_Header
                    End If
                Catch ex As Exception

                End Try

                For j = 0 To ColumnOrder.Length - 1
                    ColumnOrder(j).ColumnIndex = -1
                Next

                x = -1
                Try
                    ' For each slot j, the column name comes from the "Column" & j section of the
                    ' file, or from oColumns(j).FieldName in design mode.
                    For j = 0 To Me.Columns.Count - 1
                        sColumn = ""

                        strVisibleIndex_key = "Column" & j

                        If bDesign Then
                            If j < oColumns.Count Then
                                sColumn = oColumns(j).FieldName
                            End If
                        Else
                            Call cConfig._HeaderSelect(strVisibleIndex_key)


                            sColumn = cConfig._Read(strVisibleIndex_key, "Name")
                        End If


                        ' (i.Part)  Llegeix i obte l'ordre de les columnes

                        iPosColum = Me._ColumnIndexFromFieldname(sColumn)

                        ' Only names that map to an existing grid column take the next slot x, so
                        ' filled entries sit together at the front. Example: with three columns
                        ' and Column1 naming a missing field, slots 0 and 1 are filled and slot 2
                        ' stays -1.
                        If iPosColum >= 0 Then
                            x = x + 1
                            ColumnOrder(x).ColumnIndex = iPosColum
                            If bDesign Then
                                i = Me._ArrayIndexFromColumnIndex(iPosColum)
                                ColumnOrder(x).Width = oColumns(i).Width
                                ColumnOrder(x).DisplayIndex = j
                                ColumnOrder(x).Visible = If(oColumns(i).Visible, -1, 0)

                            Else
                                ' A missing width reads as "0", and a missing DisplayIndex falls
                                ' back to the section number j. Only "1" in Visible counts as
                                ' visible, stored as -1 and otherwise 0.
                                If Int32.TryParse(cConfig._Read(strVisibleIndex_key, "Width", "0"), ColumnOrder(x).Width) = False Then
                                    ColumnOrder(x).Width = 0
                                End If
                                sValue = cConfig._Read(strVisibleIndex_key, "DisplayIndex")

                                If Int32.TryParse(sValue, ColumnOrder(x).DisplayIndex) = False Then
                                    ColumnOrder(x).DisplayIndex = j
                                End If

                                ColumnOrder(x).Visible = If(cConfig._Read(strVisibleIndex_key, "Visible") = "1", -1, 0)

                            End If

                        End If

                        strVisibleIndex_key = Nothing

                        sValue = Nothing

                    Next
                Catch ex As Exception

                End Try


                cConfig._HeaderSelect(0)

                ' end read columns
                Try
                    ' The entries are ordered with ColumnOrderComparer before being applied, so
                    ' display indexes are assigned in the comparer's order rather than in file
                    ' order.
                    Array.Sort(ColumnOrder, oColumnOrderComparer)
                Catch ex As Exception

                End Try

                Try
                    For i = 0 To ColumnOrder.Length - 1
                        If ColumnOrder(i).ColumnIndex >= 0 Then
                            iPosColum = ColumnOrder(i).ColumnIndex

                            Try
                                Me.Columns.Item(iPosColum).Width = ColumnOrder(i).Width


                                ' A stored display index past the last column is clamped to
                                ' Columns.Count - 1.
                                If ColumnOrder(i).DisplayIndex < Me.Columns.Count Then
                                    _DisplayIndexSet(Me.Columns.Item(iPosColum), ColumnOrder(i).DisplayIndex)
                                Else
                                    _DisplayIndexSet(Me.Columns.Item(iPosColum), Me.Columns.Count - 1)
                                End If

                                ' A Visible value of 0 hides the column; any other value shows it.
                                Me.Columns.Item(iPosColum).Visible = If(ColumnOrder(i).Visible = 0, False, True)

                            Catch ez As Exception

                            End Try
                        End If
                    Next

                    For i = 0 To Me.Columns.Count - 1
                        j = _ArrayIndexFromColumnIndex(i)

                        ' Any visible column in Image format turns row resizing on; this loop
                        ' never turns it back off.
                        If oColumns(j).Visible AndAlso (oColumns(j).FormatDetail = EnumFormatDetail.Image) Then
                            Me.AllowUserToResizeRows = True
                        End If
                    Next
                Catch ex As Exception

                End Try

                ' ( i.Sort)
                If String.IsNullOrEmpty(sViewFile) = False Then
                    ' The sort is read only when a file was given and is applied through _Sort
                    ' only when it is non-empty. Otherwise the current sort is kept.
                    sData = cConfig._Read("Sort", "Value")
                    If String.IsNullOrEmpty(sData) = False Then
                        _Sort = sData
                    End If
                End If
            Catch ex As Exception

            End Try

            ' The freeze flags get back their values from before the load, not simply False, so a
            ' load started while frozen stays frozen.
            stPrivate.oFalseColumn.bFreeze = bBackFalseColumnFreeze
            stPrivate.bFreezeNestedColumn = bBackNestedFreeze

            _SetWidthFalseColumn()
            _Nested_SetDisplayIndexColumn()


            ColumnOrder = Nothing
            oColumnOrderComparer = Nothing

            strVisibleIndex_key = Nothing

            sData = Nothing
            sColumn = Nothing

            cConfig._FileName = ""
            cConfig.Dispose()
            cConfig = Nothing
        End Sub

        '   4.048.1
        Private Sub DataGridView_List_CurrentCellChanged(sender As Object, e As EventArgs) Handles Me.CurrentCellChanged
            If disposed = False Then
                Try
                    If Me.CurrentCell IsNot Nothing Then
                        ' Work is done only when the current cell moves to a row other than
                        ' stPrivate.oRecord.Row; moving between columns of the same row does
                        ' nothing.
                        If Me.CurrentCell.RowIndex <> stPrivate.oRecord.Row Then
                            _ThreadStart_Image()        '   canvi d'index de Row
                            '   4.074.2
                            _ShowRecordNumber(True)
                        End If
                    End If

                Catch ex As Exception

                End Try
            End If
        End Sub

        Private Sub DataGridView_List_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles Me.DataError
            ' Every data error is cancelled here and nothing else is done with it.
            e.Cancel = True

        End Sub

        Private Sub DataGridView_List_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
            ' DragEventArgs gives screen coordinates, so the point is converted to client
            ' coordinates before the grid cell is looked up.
            Dim sc As Point = New Point(e.X, e.Y)
            Dim cc As Point = Me.PointToClient(sc)

            _Execute_DragDrop(sender, cc.X, cc.Y)
        End Sub

        Private Sub _Execute_DragDrop(ByVal sender As Object, ByVal X As Integer, ByVal Y As Integer)
            Dim iRow As Integer
            Dim iCol As Integer
            Dim bFirstRow As Boolean

            If _AllowDrop Then
                Try

                    ' Both drag flags are cleared before the drop target is resolved. _evDragDrop
                    ' then gets the row, the column and the first-row flag, and it is always
                    ' followed by _evDropEnd unless the first event throws.
                    stPrivate.bDragStarted = False
                    _DropStarted = False
                    Me._Grid_RowCol_Get(X, Y, iRow, iCol, bFirstRow)

                    RaiseEvent _evDragDrop(sender, iRow, iCol, bFirstRow)

                    RaiseEvent _evDropEnd()

                    Me.Cursor = Cursors.Default
                Catch ex As Exception

                End Try

            End If
        End Sub

        Private Sub DataGridView_List_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
            If _AllowDrop Then
                ' DragEnter and DragOver do the same work, so the Copy effect, the hand cursor and
                ' _TimerStart_DropInternal are applied again on every DragOver while the pointer
                ' moves.
                e.Effect = DragDropEffects.Copy
                _DropStarted = True

                _TimerStart_DropInternal()

                Me.Cursor = Cursors.Hand
                RaiseEvent _evCursor(Me)
            End If
        End Sub

        Private Sub DataGridView_List_DragOver(sender As Object, e As DragEventArgs) Handles Me.DragOver
            Try
                If _AllowDrop Then
                    e.Effect = DragDropEffects.Copy
                    _DropStarted = True

                    _TimerStart_DropInternal()

                    Me.Cursor = Cursors.Hand
                    RaiseEvent _evCursor(Me)
                End If
            Catch ex As Exception

            End Try
        End Sub

        Private Sub DataGridView_List_EnabledChanged(sender As Object, e As EventArgs) Handles Me.EnabledChanged
            Dim bEnabled As Boolean

            bEnabled = Me.Enabled

            If disposed = False Then
                Try
                    ' _evButtonEnable is raised for both enabling and disabling, but
                    ' _ShowHideButton(True) is called only when the grid becomes enabled.
                    RaiseEvent _evButtonEnable(bEnabled)

                    If bEnabled Then
                        _ShowHideButton(True)

                    End If

                Catch ex As Exception

                End Try
            End If
        End Sub

        Private Sub DataGridView_List_FontChanged(sender As Object, e As EventArgs) Handles Me.FontChanged
            If disposed = False Then
                Try
                    ' The small font used to draw sort numbers in the headers is rebuilt at 6
                    ' points in the grid's new font family, so the numbers follow the grid's font.
                    stPrivate.oFont.Dispose()
                    stPrivate.oFont = Nothing
                    stPrivate.oFont = New System.Drawing.Font(Me.Font.Name, 6, FontStyle.Regular)

                Catch ex As Exception

                End Try
            End If
        End Sub

        Private Sub DataGridView_List_GiveFeedback(sender As Object, e As GiveFeedbackEventArgs) Handles Me.GiveFeedback

            ' The hand cursor is used only while the effect is Copy; any other effect goes back to
            ' the default drag cursors.
            Select Case e.Effect

                Case DragDropEffects.None
                    e.UseDefaultCursors = True
                Case DragDropEffects.Copy
                    e.UseDefaultCursors = False
                    Me.Cursor = Cursors.Hand
                    RaiseEvent _evCursor(Me)

                Case Else
                    e.UseDefaultCursors = True
            End Select
        End Sub


    End Class
End Namespace
