' Maps between grid rows and the rows of the bound table, deletes rows, saves and restores the
' current cell and scroll position, writes the column layout to an XML view file, and locates rows
' for a seek value. The row lookups go through _DataSource directly in virtual mode and through
' each row's DataBoundItem otherwise. _CellGet records a position in an S_Position (by default the
' shared stPrivate.oPosition), and _CellSet puts it back, so the two are meant to be called in
' that order around anything that rebinds the grid. _RowDelete uses _RowIndex to find the table
' row and _CellSet to fix the selection afterwards. _SeekMoveOnGrid can be stopped from outside
' through stPrivate.oAsyncSearch.bAbort.
Namespace _Grid
Partial Public Class DataGridView_List
    Inherits DataGridView
    Implements IDisposable

#Region "Declare"

    ' Varibili accessibili SOLO DALL'INTERNO della classe

#End Region

#Region "New"

#End Region

#Region "Dispose"

#End Region

#Region "User"

#Region "Row"

    ' http://www.vbforums.com/showthread.php?348787-DataGridView-and-Delete-a-row-from-DataTable
    Public Function _RowDelete(ByVal oRow As DataRow) As Boolean
        Dim bReturn As Boolean = False

        Try
            ' IndexOf gives -1 when the row is not in the table, so a foreign or detached row
            ' leaves the result False. The index found is a position in the table, which is what
            ' the other overload expects.
            Dim iRow As Long = _DataSource.Table.Rows.IndexOf(oRow)
            If iRow >= 0 Then bReturn = _RowDelete(iRow)

        Catch ex As Exception
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' iIndex is a position in _DataSource.Table.Rows, not a grid row index. The default of -1
    ''' turns the current grid row into that position through _RowIndex. Any exception from Delete
    ''' or from repositioning makes the result False.
    ''' </summary>
    Public Function _RowDelete(Optional ByVal iIndex As Long = -1) As Boolean
        Dim bReturn As Boolean = False
        Dim iRowCount As Integer

        If iIndex < 0 Then iIndex = _RowIndex()
        If iIndex >= 0 Then
            Try
                _DataSource.Table.Rows(iIndex).Delete()
                ' Example: 10 rows with the current row at index 9; after the delete Rows.Count is
                ' 9 and 9 >= 8, so _CellSet(8) moves to the new last row and keeps the current
                ' column.
                iRowCount = Rows.Count
                ' Costringo ad impostare la riga corrente se l'eliminazione fa saltare la riga corrente stessa.
                If iRowCount > 0 AndAlso CurrentRow.Index >= iRowCount - 1 Then _CellSet(iRowCount - 1)

                bReturn = True
            Catch ex As Exception
            End Try
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' In virtual mode the grid row index is used as an index into _DataSource. Otherwise the
    ''' DataRow is reached late-bound through the row's DataBoundItem. With no current row, an index
    ''' out of range or no bound item, the exception is caught and Nothing is returned.
    ''' </summary>
    Public Function _Row(Optional ByVal iRow As Long = -1) As DataRow
        ' Non impostando Raise Event questo evento (SelectionChanged) NON viene richiamato.
        Try
            If VirtualMode Then
                If iRow >= 0 Then
                    _Row = _DataSource(iRow).Row
                Else
                    _Row = _DataSource(CurrentRow.Index).Row
                End If
            Else
                If iRow >= 0 Then
                    _Row = Rows(iRow).DataBoundItem.Row
                Else
                    _Row = CurrentRow.DataBoundItem.Row
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts a grid row (the current one when iRow &lt; 0) into its position in the underlying
    ''' table's Rows collection. This can differ from the grid index when the source is sorted or
    ''' filtered, and it is the index that _RowDelete needs. It returns -1 when the row cannot be
    ''' resolved or is not in the table.
    ''' </summary>
    Public Function _RowIndex(Optional ByVal iRow As Long = -1) As Long
        Dim oTableRows As Object

        ' Non impostando Raise Event questo evento (SelectionChanged) NON viene richiamato.
        Try
            oTableRows = _DataSource.Table.Rows
            Try
                If VirtualMode Then
                    If iRow >= 0 Then
                        _RowIndex = oTableRows.IndexOf(_DataSource(iRow).Row)
                    Else
                        _RowIndex = oTableRows.IndexOf(_DataSource(CurrentRow.Index).Row)
                    End If
                Else
                    If iRow >= 0 Then
                        _RowIndex = oTableRows.IndexOf(Rows(iRow).DataBoundItem.Row)
                    Else
                        _RowIndex = oTableRows.IndexOf(CurrentRow.DataBoundItem.Row)
                    End If
                End If
            Catch exR As Exception
                _RowIndex = -1
            End Try
            oTableRows = Nothing
        Catch ex As Exception
            Return -1
        End Try
    End Function

#End Region

#End Region

#Region "Sub"

#Region "View"

    ''' <summary>
    ''' Salva i settaggi correnti della griglia:
    ''' Ordine colonne (Visibili e Nascoste)
    ''' Larghezza colonne (Visibili e Nascoste)
    ''' Stato visibile colonne
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub _Perform_ViewSave(ByVal sViewFile As String)
        Dim iColumn As Integer
        Dim iArr As Integer
        Dim oConfig As New WelsaLio_GP._Config.CConfig
        Dim sSection As String = ""
        Dim sSectionID As String

        ' The FreezeSaveView flag stops a second save from starting while one is running. The flag
        ' is cleared at the end of this block. A disabled grid saves nothing.
        If Not stPrivate.FreezeSaveView AndAlso Me.Enabled Then
            stPrivate.FreezeSaveView = True

            ' Determina la cartella di salvataggio
            If Not String.IsNullOrEmpty(sViewFile) Then
                ' A name with no folder part is stored in _ViewFolder. A name that has a folder is
                ' split into that folder and the file name. In both cases ".xml" is appended
                ' below.
                sSection = WelsaLio_GP._File.modFile._GetFolder(sViewFile)
                If String.IsNullOrEmpty(sSection) Then
                    ' Imposta la cartella di default
                    sSection = WelsaLio_GP._Folder.modFolder._BackslashAdd(_ViewFolder)
                Else
                    sSection = WelsaLio_GP._Folder.modFolder._BackslashAdd(sSection)
                    sViewFile = WelsaLio_GP._File.modFile._GetFileName(sViewFile, True)
                End If
                WelsaLio_GP._Folder.modFolder._Create(sSection)

                oConfig._FileName = sSection & sViewFile & ".xml"
                ' The configuration is put into manual write mode and cleared first, so the file
                ' ends up holding only the keys written in this call.
                oConfig._WhenWrite = WelsaLio_GP._Config.EnumWhenWriteMode.Manual
                oConfig._ClearAll()

                ' Salva l'ordinamento
                Try
                    ' The live sort of the data source refreshes the stored stPrivate.oSort. If
                    ' there is no data source, or reading it fails, the sort stored earlier is
                    ' written instead.
                    If Not _DataSource Is Nothing Then stPrivate.oSort.Sort = _DataSource.Sort
                Catch ex As Exception
                End Try
                oConfig._Write("Sort", "Value", stPrivate.oSort.Sort)

                ' Scrive altezza delle righe e dell'intestazione
                Try
                    ' Heights are written as plain text. A failure here skips only the two height
                    ' keys and does not stop the column section.
                    oConfig._Write("Row", "Height", RowTemplate.Height.ToString)
                    oConfig._Write("ColumnHeader", "Height", ColumnHeadersHeight.ToString)
                Catch ex As Exception
                End Try

                ' Salvo le colonne, escluse quelle di tipo False e Nested
                Try
                    ' Section names use the grid column index, so skipped columns leave gaps.
                    ' Example: if column 2 is Nested, the sections are Column0, Column1, Column3.
                    ' DisplayIndex keeps the on-screen order apart from that numbering.
                    For iColumn = 0 To Columns.Count - 1
                        ' Maps the grid column to its entry in oColumns, whose Type decides
                        ' whether the column is saved.
                        iArr = _ArrayIndexFromColumnIndex(iColumn)

                        ' Switch
                        Select Case oColumns(iArr).Type
                            Case EnumGridColumnType.False, EnumGridColumnType.Nested
                                Continue For
                            Case Else

                        End Select

                        With Columns(iColumn)
                            sSectionID = "Column" & iColumn
                            oConfig._Write(sSectionID, "Name", .Name)
                            oConfig._HeaderSelect(sSectionID)
                            oConfig._Write(sSectionID, "DisplayIndex", .DisplayIndex.ToString)
                            oConfig._Write(sSectionID, "Width", .Width.ToString)
                            oConfig._Write(sSectionID, "Visible", If(.Visible, "1", "0"))
                            sSectionID = Nothing
                        End With


                    Next
                Catch ex As Exception
                End Try

                ' Seleziono il gruppo File generale
                oConfig._HeaderSelect(0)
                ' Restores the After write mode and detaches the file name before the shared
                ' cleanup below.
                oConfig._WhenWrite = WelsaLio_GP._Config.EnumWhenWriteMode.After
                oConfig._FileName = ""
            End If

            stPrivate.FreezeSaveView = False
        End If
        ' -------------------------------------------
        '#### GarbageCollector
        ' -------------------------------------------
        sSection = Nothing
        ' The cleanup runs even when the guard skipped the save, so oConfig is disposed on every
        ' call.
        sSectionID = Nothing
        oConfig._FileName = ""
        oConfig.Dispose()
        oConfig = Nothing
    End Sub

#End Region

#Region "Cell"

    Public Sub _CellGet()
        ' Stores into the shared stPrivate.oPosition, which the parameterless _CellSet later reads
        ' back.
        _Execute_CellGet(stPrivate.oPosition)
    End Sub

    ''' <summary>
    ''' This overload lets callers keep their own position. The incoming values seed the structure,
    ''' so any field that cannot be read (no current cell, no current row) comes back unchanged.
    ''' </summary>
    Public Sub _CellGet(ByRef iFirstDisplayedRow As Integer,
                        ByRef iRow As Integer,
                        ByRef iCell As Integer)
        Dim oP As S_Position

        oP.FirstDisplayedRow = iFirstDisplayedRow
        oP.Row = iRow
        oP.Cell = iCell
        _Execute_CellGet(oP)
        iFirstDisplayedRow = oP.FirstDisplayedRow
        iRow = oP.Row
        iCell = oP.Cell
    End Sub

    Private Sub _Execute_CellGet(ByRef oPosition As S_Position)
        Dim iHeight As Long

        ' Salva la prima riga visualizzata (es.: durante la ricerca modalità C++)
        Try
            ' Reading the first displayed row can throw when the grid has no rows. In that case
            ' the earlier value is kept.
            oPosition.FirstDisplayedRow = FirstDisplayedScrollingRowIndex
        Catch ex As Exception
        End Try

        ' Salva la cella corrente (durante il rebind dei dati perde il focus)
        Try
            ' Seleziona la cella corrente purchè la riga corrente sia visibile (fix)
            If Not CurrentCell Is Nothing Then oPosition.Cell = CurrentCell.ColumnIndex
        Catch ex As Exception
        End Try

        ' Salva la riga corrente (durante il rebind dei dati perde il focus)
        Try
            ' Salva la riga selezionata
            If Not CurrentRow Is Nothing Then oPosition.Row = CurrentRow.Index

        Catch ex As Exception
        End Try

        ' Estimates how many rows fit under the header and the horizontal scrollbar. Example:
        ' Height 400, header 40 and scrollbar 17 give (400-57)/22 + 1 ≈ 16.6 rows at a row height
        ' of 22. With row 30 current and row 10 first displayed, 20 > 16.6, so the first displayed
        ' row becomes 30 and restoring puts the current row at the top.
        iHeight = 0
        Try
            If HorizontalScrollBar.Visible Then iHeight = HorizontalScrollBar.Height
            iHeight += ColumnHeadersHeight
            If _
                (oPosition.Row - oPosition.FirstDisplayedRow) >
                ((Height - iHeight) / RowTemplate.Height) + 1 Then
                oPosition.FirstDisplayedRow = oPosition.Row
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Sets oSeekInfo.iRow to the first row whose value is at or past ValueToFind in the column's
    ''' sort direction. Values are compared as text. In virtual mode with an in-memory copy, the
    ''' copy is scanned, with the column looked up by its lower-cased name. Otherwise the grid cells
    ''' are scanned.
    ''' </summary>
    Private Function _SeekMoveOnGrid(ByRef oSeekInfo As S_SeekInfo, ByVal oFieldToFind As S_GridSortField) As Boolean
        Dim iR As Integer
        Dim bFound As Boolean = False
        Dim cSort As SortOrder

        ' The flag is cleared before scanning, so only an abort raised during this search stops
        ' it.
        stPrivate.oAsyncSearch.bAbort = False
        ' ------------------- DATAVIEW -------------------
        If Not stPrivate.MemoryDS Is Nothing AndAlso VirtualMode Then
            Try
                Dim sF As String
                Dim iCol As Integer

                sF = Columns.Item(oSeekInfo.iColumn).Name
                iCol = stPrivate.MemoryDS_Column.IndexOf(sF.ToLower)
                If iCol >= 0 Then

                    ' The bound covers only rows present both in the memory copy and in the grid,
                    ' so the row index found is always valid in the grid.
                    For iR = 0 To Math.Min(stPrivate.MemoryDS.Count, Rows.Count) - 1
                        ' Interrompo il ciclo se è stato premuto ESC.
                        If stPrivate.oAsyncSearch.bAbort Then Exit For

                        Try
                            cSort = oFieldToFind.iSortOrder
                            If cSort = SortOrder.Descending Then
                                sF = stPrivate.MemoryDS.Item(iR).Item(iCol)
                                If String.Compare(sF, oSeekInfo.ValueToFind) <= 0 Then
                                    bFound = True
                                    ' In descending order the first value that is not greater
                                    ' matches. When it is strictly smaller, the previous row is
                                    ' taken. Example: values "D","C","A" and target "B": row 2
                                    ' ("A") is smaller, so the result is row 1 ("C").
                                    If iR > 0 AndAlso String.Compare(sF, oSeekInfo.ValueToFind) < 0 Then iR -= 1
                                End If
                            Else
                                If String.Compare(stPrivate.MemoryDS.Item(iR).Item(iCol) _
                                    , oSeekInfo.ValueToFind) >= 0 Then
                                    bFound = True
                                End If
                            End If
                        Catch
                        End Try

                        If bFound Then Exit For
                    Next
                End If
            Catch
            End Try

            ' ------------------- DATAGRID -------------------
        Else
            Try
                For iR = 0 To Rows.Count - 1
                    ' Interrompo il ciclo se è stato premuto ESC.
                    If stPrivate.oAsyncSearch.bAbort Then Exit For

                    With Rows(iR).Cells(oSeekInfo.iColumn)
                        Try
                            cSort = oFieldToFind.iSortOrder
                            If cSort = SortOrder.Descending Then
                                If oSeekInfo.bFieldString Then
                                    If String.Compare(.Value, oSeekInfo.ValueToFind) <= 0 Then
                                        bFound = True
                                        If iR > 0 AndAlso String.Compare(.Value, oSeekInfo.ValueToFind) < 0 _
                                          Then iR -= 1
                                    End If
                                Else
                                    If String.Compare(.Value, oSeekInfo.ValueToFind) <= 0 _
                                        Then
                                        bFound = True
                                        If iR > 0 AndAlso String.Compare(.Value, oSeekInfo.ValueToFind) < 0 _
                                          Then iR -= 1
                                    End If
                                End If
                            Else
                                If oSeekInfo.bFieldString Then
                                    If String.Compare(.Value, oSeekInfo.ValueToFind) >= 0 Then
                                        bFound = True
                                    End If
                                Else
                                    If String.Compare(.Value, oSeekInfo.ValueToFind) >= 0 Then
                                        bFound = True
                                    End If
                                End If
                            End If
                        Catch
                        End Try
                    End With
                    If bFound Then Exit For
                Next
            Catch ex As Exception
            End Try
        End If
        ' A search that finished without a match lands on the last row and still reports success.
        ' An aborted search returns False and leaves oSeekInfo.iRow unchanged.
        If Not stPrivate.oAsyncSearch.bAbort Then
            If Not bFound Then
                iR = Rows.Count - 1
                bFound = True
            End If
        End If
        If bFound Then oSeekInfo.iRow = iR
        Return bFound
    End Function

    Public Sub _CellSet()
        _Execute_CellSet(stPrivate.oPosition)
    End Sub

    ''' <summary>
    ''' A FirstDisplayedRow of -1 leaves the scroll position alone. A Cell of -1 keeps the current
    ''' column.
    ''' </summary>
    Public Sub _CellSet(ByVal iRow As Integer)
        Dim oP As S_Position

        oP.FirstDisplayedRow = -1
        oP.Row = iRow
        oP.Cell = -1
        _Execute_CellSet(oP)
    End Sub

    Public Sub _CellSet(ByVal iFirstDisplayedRow As Integer,
                          ByVal iRow As Integer,
                          ByVal iCell As Integer)
        Dim oP As S_Position

        oP.FirstDisplayedRow = iFirstDisplayedRow
        oP.Row = iRow
        oP.Cell = iCell
        _Execute_CellSet(oP)
    End Sub

    Private Sub _Execute_CellSet(ByVal oPosition As S_Position)
        Try
            ' Considera solo le righe comprese tra 0 e Rows.Count - 1
            If oPosition.Row >= 0 AndAlso oPosition.Row < Rows.Count Then
                Dim i As Integer

                If oPosition.Cell = -1 Then
                    ' Assegna a iCell la colonna selezionata
                    Try
                        ' Seleziona la cella corrente purchè la riga corrente sia visibile (fix)
                        If Not CurrentCell Is Nothing Then oPosition.Cell = CurrentCell.ColumnIndex
                    Catch ex As Exception
                    End Try
                End If

                ' Clamps the column into range. Example: Cell 7 with 5 columns becomes 4, and -1
                ' with no current cell becomes 0.
                oPosition.Cell = Math.Min(oPosition.Cell, Columns.Count - 1)
                oPosition.Cell = Math.Max(0, oPosition.Cell)

                ' RIPRISTINO COLONNA
                ' Parte dalla colonna calcolata verso destra alla ricerca di una
                ' colonna visibile
                For i = oPosition.Cell To Columns.Count - 1
                    If Columns(i).Visible Then Exit For
                Next i
                ' Example: 5 columns with only column 1 visible and Cell 3. The right-hand search
                ' tries 3 and 4 and ends at 5, the left-hand search stops at 1, so column 1 is
                ' selected.
                If i >= Columns.Count Then
                    ' Se non l'ha trovata cerca verso sinistra
                    For i = oPosition.Cell - 1 To 0 Step -1
                        If Columns(i).Visible Then Exit For
                    Next i
                    ' Se non l'ha trovata lascia invariata cella mancante
                    If i < 0 Then i = oPosition.Cell
                End If

                ' Scrolling is applied before the selection, so SelectRowCell acts on the restored
                ' view.
                If oPosition.FirstDisplayedRow > -1 Then FirstDisplayedScrollingRowIndex = CInt(oPosition.FirstDisplayedRow)
                SelectRowCell(CInt(oPosition.Row), i, False)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when no column has that name, because Columns.Item throws. In that case only
    ''' bFieldString is reset. For date- and time-formatted columns, the seek value is rewritten as
    ''' a number times 1000 and filtering is switched off.
    ''' </summary>
    Private Function _SeekInfoForColumn(ByVal sField As String,
                                          ByRef oSeekInfo As S_SeekInfo) As Boolean
        Dim bField As Boolean = False
        Dim iArr As Integer
        Dim iFormat As Integer

        oSeekInfo.bFieldString = False
        Try
            oSeekInfo.iColumn = Columns.Item(sField).Index
            bField = True
        Catch ex As Exception
        End Try

        If bField Then
            iArr = _ArrayIndexFromColumnIndex(oSeekInfo.iColumn)
            ' Il formato viene gestito solo se la colonna è presente nell'elenco delle colonne.
            If iArr >= 0 Then
                ' Formato
                ' Per gestire -> prd#
                Select Case oColumns(iArr).FormatDetail
                    Case EnumFormatDetail.Date, EnumFormatDetail.Time, EnumFormatDetail.Year, EnumFormatDetail.YearMonth, EnumFormatDetail.YearMonthDay, EnumFormatDetail.YearWeek
                        ' Se il risultato non è numerico lo considero zero.
                        If Double.TryParse(oSeekInfo.ValueToFind, iFormat) = False Then iFormat = 0
                        ' Example: "12" becomes "12000", and a value that is not numeric becomes
                        ' "0".
                        oSeekInfo.ValueToFind = CStr(iFormat * 1000)
                        oSeekInfo.bFilter = False
                End Select
            End If
            Try
                ' Char and String columns set bFieldString, which _SeekMoveOnGrid reads in its
                ' grid branch.
                Select Case Type.GetTypeCode(Columns.Item(sField).ValueType)
                    Case TypeCode.Char, TypeCode.String
                        oSeekInfo.bFieldString = True
                    Case Else
                        oSeekInfo.bFieldString = False
                End Select

            Catch ex As Exception
                oSeekInfo.bFieldString = False
            End Try
        End If

        ' Return di funzione
        Return bField
    End Function

#End Region

#End Region

#Region "Events"

    Private Sub DataGridView_List_AllowUserToOrderColumnsChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.AllowUserToOrderColumnsChanged
        ' Any change to whether users may reorder columns refreshes the buttons through
        ' _ShowHideButton.
        _ShowHideButton(True)
    End Sub

    Private Sub DataGridView_List_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles Me.CellClick
        ' Every cell click is passed on to the nested-grid handler.
        _Nested_CellClick(sender, e)
    End Sub

#End Region

End Class
End Namespace
