' Extends the grid with keyboard shortcuts, drag and drop, uniform row heights, multi-key sorting
' and the mapping between grid columns and the oColumns list, which is matched by column Name
' equal to FieldName. Mouse down arms a drag, mouse move past the drag rectangle raises _evDrag
' and may enter drop mode, and the tmrMain tick then polls the pointer and auto-scrolls until
' mouse up, lost focus or a buttonless move ends it. Row heights flow through stPrivate.RowHeight
' and RowTemplate.Height, and the nested row is exempt throughout. Sorting ranks rows by raising
' SortCompare, whose handler walks the keys in stPrivate.oSort.oColumnIndex.
Imports System.ComponentModel

Namespace _Grid
Partial Public Class DataGridView_List
	Inherits DataGridView

#Region "Event private in"
	Private Sub DataGridView_List_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
		' Any Ctrl combination that also holds Shift or Alt is ignored, and so are Shift+Alt and
		' Alt alone, so each shortcut fires only with its exact modifiers.
		If e.Control Then
			If e.Shift OrElse e.Alt Then Return
			Select Case e.KeyCode
				' Ctrl+C and Ctrl+Insert both copy; Shift+Insert pastes. Handler exceptions are
				' swallowed and the key is still marked handled.
				Case Keys.C, Keys.Insert
					If _EnableFromKeyboard Then
						Try
							RaiseEvent _evCopy()
						Catch ex As Exception
						End Try
						e.Handled = True
					End If
				Case Keys.X
					If _EnableFromKeyboard Then
						Try
							RaiseEvent _evCut()
						Catch ex As Exception
						End Try
						e.Handled = True
					End If
				Case Keys.V
					If _EnableFromKeyboard Then
						Try
							RaiseEvent _evPaste()
						Catch ex As Exception
						End Try
						e.Handled = True
					End If
				' Ctrl+F toggles the search panel even when _EnableFromKeyboard is False.
				Case Keys.F
					_SearchShow = Not _SearchShow
					e.Handled = True
			End Select
		ElseIf e.Shift Then
			If e.Alt Then Return
			Select Case e.KeyCode
				Case Keys.Insert
					If _EnableFromKeyboard Then
						Try
							RaiseEvent _evPaste()
						Catch ex As Exception
						End Try
						e.Handled = True
					End If
			End Select
		Else
			If e.Alt Then Return
			Select Case e.KeyCode
				Case Keys.Delete
					If _EnableFromKeyboard Then
						Try
							RaiseEvent _evDelete()
						Catch ex As Exception
						End Try
						e.Handled = True
					End If
				Case Keys.Enter 'Enter puo essere utilizzato come edit della riga
					If _Activate Then
						Try
							' Calling the base OnDoubleClick raises DoubleClick, so Enter reaches
							' the same handlers as a double click on the row.
							MyBase.OnDoubleClick(e)
						Catch ex As Exception
						End Try
						e.Handled = True
					End If
			End Select
		End If
	End Sub

	Private Sub DataGridView_List_LostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus
		If disposed Then Return
		'Drag and drop
		If stPrivate.bDragStarted OrElse _DropStarted Then
			Try
				RaiseEvent _evDropEnd()
			Catch ex As Exception
			End Try
		End If
		stPrivate.bDragStarted = False
		_DropStarted = False
		Me.Cursor = Cursors.Default
	End Sub

	Private Sub DataGridView_List_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
		If disposed Then Return
		' A press with any button disarms a pending drag first; only a left press on a valid row
		' whose column is not nested arms it again.
		stPrivate.MouseDown.bMove = False
		Select Case e.Button
			Case Windows.Forms.MouseButtons.Left
				If Not _AllowDrag Then Return
				Dim iRow As Integer
				Dim iCol As Integer
				Try
					With sender.HitTest(e.X, e.Y)
						iRow = .RowIndex
						iCol = .ColumnIndex
						' HitTest gives -1 for headers and empty space, which this range test
						' rejects.
						If iRow >= 0 AndAlso iRow < sender.Rows.Count Then
							If Not _ColumnIsNested(iCol) Then
								stPrivate.MouseDown.iRow = iRow
								stPrivate.MouseDown.iCol = iCol
								stPrivate.MouseDown.e = e
								stPrivate.MouseDown.bMove = True
							End If
						End If
					End With
				Catch ex As Exception
				End Try
		End Select
	End Sub

	Private Sub DataGridView_List_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove 'Controllare
		If disposed Then Return
		Dim bDrag As Boolean = True 'Disabilita gridview.mouseup
		Select Case e.Button
			Case Windows.Forms.MouseButtons.Left
				If _AllowDrag Then
					If stPrivate.MouseDown.bMove Then 'Determine whether the mouse left the rectangular area centered at the point of the mouse down
						' The drag rectangle has SystemInformation.DragSize and is centred on the
						' press point: if the size were 4x4 and the press at (100,50), the
						' rectangle spans 98 to 101 in X, so moving to X=103 starts the drag.
						Dim rD As New Rectangle(New Point(stPrivate.MouseDown.e.X - (SystemInformation.DragSize.Width / 2), stPrivate.MouseDown.e.Y - (SystemInformation.DragSize.Height / 2)), SystemInformation.DragSize)
						If Not rD.Contains(e.X, e.Y) Then 'Proceed with the drag and drop, passing in the list item that was clicked
							' Disarming first means _evDrag is raised once per press.
							stPrivate.MouseDown.bMove = False
							RaiseEvent _evDrag(Me, stPrivate.MouseDown.e, stPrivate.MouseDown.iRow, stPrivate.MouseDown.iCol, stPrivate.bDragStarted)
							' bDragStarted is read right after the event; drop mode, the drop
							' timer and the hand cursor start only when it is True and drops are
							' allowed.
							If stPrivate.bDragStarted AndAlso _AllowDrop Then
								_DropStarted = True
								_TimerStart_DropInternal()
								Me.Cursor = Cursors.Hand
								RaiseEvent _evCursor(Me)
							End If
						End If
					End If
				End If
				' A left-button move never ends drop mode; a move with any other button (or none)
				' falls to the block below and cancels it.
				bDrag = False
			Case Else
				stPrivate.MouseDown.bMove = False
		End Select
		If bDrag Then
			If _AllowDrop AndAlso _DropStarted Then
				_DropStarted = False
				Me.Cursor = Cursors.Default
			Else 'CursorDefault
				If Not _DropStarted AndAlso Not Me.Cursor.Equals(Cursors.Default) Then Me.Cursor = Cursors.Default
			End If
		End If
	End Sub

	Private Sub DataGridView_List_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
		stPrivate.MouseDown.bMove = False
		If _AllowDrop AndAlso _DropStarted Then
			' The drop lands at the release point; drop mode and the cursor are reset afterwards
			' whatever the drop did.
			_Execute_DragDrop(sender, e.X, e.Y)
			_DropStarted = False
			Me.Cursor = Cursors.Default
		End If
	End Sub

	Private Sub DataGridView_List_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
		'Non capisco perche però sembra fondametale!!!
		'Non è possibile che nel repaint della griglia la colonna fantoccio vada in errore!!!
		If stPrivate.bChangeNestedColumn Then
			' The flag is cleared before the call, so a repaint caused by changing display indexes
			' does not run it again.
			stPrivate.bChangeNestedColumn = False
			_Nested_SetDisplayIndexColumn()
		End If
	End Sub

	Private Sub DataGridView_List_Resize(sender As Object, e As EventArgs) Handles Me.Resize
		If disposed Then Return
		If _AddFalseColumn Then _SetWidthFalseColumn()
	End Sub

	''' <summary>
	''' Clears the grid columns and the oColumns list; each element with ValueItems is copied out,
	''' emptied and stored back, the pattern needed when the list holds structures.
	''' </summary>
	Public Sub _ColumnClear()
		Try
			Columns.Clear()
			For I As Integer = 0 To oColumns.Count - 1
				If oColumns(I).ValueItems IsNot Nothing Then
					oColumns(I).ValueItems.Clear()
					Dim S As S_GridColumn = oColumns(I)
					S.ValueItems = Nothing
					oColumns(I) = S
				End If
			Next
			oColumns.Clear()
		Catch ex As Exception
		End Try
	End Sub

#Region "RowSize"
	' Under Mono a user's resize raises no RowHeightInfoPushed, and RowHeightInfoNeeded is asked
	' before RowHeightChanged: the new height is stored here, before the base method raises it.
	Protected Overrides Sub OnRowHeightChanged(e As DataGridViewRowEventArgs)
		' The nested row keeps its own height and must not overwrite the shared height used for
		' every other row.
		If Not _IsNestedRow(e.Row.Index) Then stPrivate.RowHeight = e.Row.Height
		MyBase.OnRowHeightChanged(e)
	End Sub

	Private Sub DataGridView_List_RowHeightChanged(sender As Object, e As DataGridViewRowEventArgs) Handles Me.RowHeightChanged
		If _IsNestedRow(e.Row.Index) Then Return
		' Only a change away from the template height is stored, so re-applying the same height
		' does not save the view again.
		If RowTemplate.Height <> e.Row.Height Then
			RowTemplate.Height = e.Row.Height
			If stPrivate.FreezeSaveView = False AndAlso String.IsNullOrEmpty(_ViewLastFile) = False Then
				_Perform_SaveLastFile()
			End If
			' Passing True makes the grid re-query height info from row 0 to the end, so
			' RowHeightInfoNeeded spreads the new height to every row.
			If RowCount > 0 Then UpdateRowHeightInfo(0, True)
		End If
	End Sub

	Private Sub DataGridView_List_RowHeightInfoNeeded(sender As Object, e As DataGridViewRowHeightInfoNeededEventArgs) _
			Handles Me.RowHeightInfoNeeded
		If Not _Activate OrElse _IsNestedRow(e.RowIndex) Then Return
		Try
			' Zero means no height has been stored yet, and the grid keeps its own value.
			If stPrivate.RowHeight > 0 AndAlso stPrivate.RowHeight <> e.Height Then
				e.Height = stPrivate.RowHeight
			End If
		Catch ex As Exception
		End Try
	End Sub

	Private Sub DataGridView_List_RowHeightInfoPushed(sender As Object, e As DataGridViewRowHeightInfoPushedEventArgs) _
			Handles Me.RowHeightInfoPushed
		If Not _Activate OrElse _IsNestedRow(e.RowIndex) Then Return
		Try
			stPrivate.RowHeight = e.Height
			Invalidate()
		Catch ex As Exception
		End Try
	End Sub
#End Region

	''' <summary>
	''' Returns True only while the nested row is shown and has this index; any other case, or an
	''' error reading it, falls through to False.
	''' </summary>
	Private Function _IsNestedRow(RowIndex As Integer) As Boolean
		Try
			If stNested.bVisible Then
				If RowIndex = stNested.dRow.Index Then Return True
			End If
		Catch ex As Exception
		End Try
	End Function

	Private Sub DataGridView_List_RowPrePaint(sender As Object, e As DataGridViewRowPrePaintEventArgs) _
			Handles Me.RowPrePaint
		' Setting a row's Height inside RowPrePaint can repaint rows again; this flag stops that
		' re-entry.
		If stPrivate.bFreezeRowPrePaint Then Return
		stPrivate.bFreezeRowPrePaint = True
		Try
			_Nested_RowPrePaint(sender, e.RowIndex)
		Catch ex As Exception
		End Try
		Try
			' Every row is forced to the template height, except the nested row, which is held at
			' its current height.
			Dim iRowHeigth As Integer = RowTemplate.Height
			If stNested.bVisible Then
				Dim iNestedRowHeigth As Integer = stNested.dRow.Height
				If e.RowIndex = stNested.dRow.Index Then
					iRowHeigth = iNestedRowHeigth
				End If
			End If
			If Not (Rows(e.RowIndex).Height = iRowHeigth) Then Rows(e.RowIndex).Height = iRowHeigth
		Catch ex As Exception
		End Try
		stPrivate.bFreezeRowPrePaint = False
	End Sub

	Private Sub DataGridView_List_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles Me.RowsAdded
		If Not _Activate OrElse disposed Then Return
		_ShowRecordNumber(True)
	End Sub

	Private Sub DataGridView_List_RowsRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs) _
			Handles Me.RowsRemoved
		If Not _Activate OrElse disposed Then Return
		_ShowRecordNumber(True)
	End Sub

	Private Sub _Fire_SortCompare()
		Try
			If stPrivate.oSort.oColumnIndex.Count > 0 Then
				Dim eDirection As ListSortDirection
				Select Case Columns(stPrivate.oSort.oColumnIndex(0)).HeaderCell.SortGlyphDirection
					Case SortOrder.Descending
						eDirection = ListSortDirection.Descending
					Case Else
						eDirection = ListSortDirection.Ascending
				End Select
				' Example of the ranking below, ascending, primary values 5, 2, 9 in rows 0 to 2:
				' the ordered indexes are 1, 0, 2, so vRank becomes (1, 0, 2) and Sort reorders
				' the rows by those ranks.
				If VirtualMode = False Then
					' The primary sort key's glyph chooses the direction; with no key the grid
					' sorts ascending on column 0; in virtual mode nothing is sorted.
					' Sort(column, direction) raises no SortCompare under Mono: the order is taken
					' from SortCompare over the row indexes first, then given to the rows.
					Dim oCol As DataGridViewColumn = Columns(stPrivate.oSort.oColumnIndex(0))
					Dim vRank(Rows.Count - 1) As Integer, iPos As Integer = 0
					For Each iRow As Integer In Enumerable.Range(0, Rows.Count).OrderBy(Function(i) i, Comparer(Of Integer).Create(
						Function(i1, i2)
							Dim e As New DataGridViewSortCompareEventArgs(oCol, Rows(i1).Cells(oCol.Index).Value, Rows(i2).Cells(oCol.Index).Value, i1, i2)
							OnSortCompare(e)
							' When the SortCompare handler leaves Handled False (for instance when
							' _DataSource is set) the two primary cell values are compared with
							' the default comparer; the sign is then flipped for a descending
							' primary key.
							Return If(e.Handled, e.SortResult, Comparer.Default.Compare(e.CellValue1, e.CellValue2)) * If(eDirection = ListSortDirection.Descending, -1, 1)
						End Function))
						vRank(iRow) = iPos : iPos += 1
					Next
					' OrderBy is a stable sort, so rows comparing equal keep their previous
					' relative order in the ranks.
					Sort(Comparer(Of DataGridViewRow).Create(Function(r1, r2) vRank(r1.Index).CompareTo(vRank(r2.Index))))
				End If
			Else
				If VirtualMode = False Then
					Sort(Columns(0), ListSortDirection.Ascending)
				End If
			End If
		Catch ex As Exception
		End Try
	End Sub
#End Region

	''' <summary>
	''' A cellIndex of -1 leaves the current cell alone; the two Try blocks let the row be selected
	''' and scrolled to even if moving the current cell fails.
	''' </summary>
	Public Sub SelectRowCell(rowIndex As Integer, Optional cellIndex As Integer = -1, Optional updateView As Boolean = True)
		Try
			'''''''''''''''''''''''''''''''''''''''''
			'   Posiziona sulla cella selezionata   '
			'''''''''''''''''''''''''''''''''''''''''
			If cellIndex >= 0 Then
				Me.CurrentCell = Me.Rows(rowIndex).Cells(cellIndex)
			End If
		Catch
		End Try

		Try
			Me.ClearSelection()
			Me.Rows(rowIndex).Selected = True
			' Scrolling makes the row the first displayed one, not merely visible.
			If updateView Then Me.FirstDisplayedScrollingRowIndex = rowIndex
		Catch
		End Try
	End Sub

	''' <summary>
	''' Works with GetCurrentRowReference: the reference value saved before a sort is looked up
	''' again after it, so the same record and column become current.
	''' </summary>
	Private Sub TryRestorePositionAfterSort(rowReference As Object, currCellIndex As Integer)
		Try
			If rowReference Is Nothing OrElse currCellIndex < 0 OrElse GetValueCallback Is Nothing Then
				Return
			End If

			Dim rowColl As IEnumerable(Of DataGridViewRow) = New UnsafeSharedRowAccessEnumerable(Rows)
			Dim iRefCol As Integer = Columns(AfterSortingReferenceCol).Index
			' The filter reports each row's position through iRow and tests the row's
			' reference-column value, read through GetValueCallback, against the saved value; its
			' first result is taken as the target row, and an empty result throws into the Catch,
			' leaving the selection as it is.
			Dim targetRow As Integer = rowColl.SelectWhere(Function(r As DataGridViewRow, i As Integer, ByRef iRow As Integer)
															   iRow = i
															   Return rowReference.Equals(GetValueCallback(r.Cells(iRefCol), i))
														   End Function).First()
			SelectRowCell(targetRow, currCellIndex, updateView:=True)

		Catch
		End Try
	End Sub

	Private Sub GetCurrentRowReference(ByRef rowReference As Object, ByRef currCellIndex As Integer)
		' With these defaults TryRestorePositionAfterSort returns at once when there is no current
		' cell or no usable reference column.
		rowReference = Nothing
		currCellIndex = -1

		If CurrentCell IsNot Nothing AndAlso Not String.IsNullOrEmpty(AfterSortingReferenceCol) AndAlso
			Columns.Contains(AfterSortingReferenceCol) Then
			currCellIndex = CurrentCell.ColumnIndex
			rowReference = Rows(CurrentCell.RowIndex).Cells(AfterSortingReferenceCol).Value
		End If
	End Sub

	Private Sub DataGridView_List_RowStateChanged(sender As Object, e As DataGridViewRowStateChangedEventArgs) _
			Handles Me.RowStateChanged
		' Only visibility changes matter: vGridRowNotShow holds the index of each hidden row
		' exactly once, removed when the row is shown again.
		If e.StateChanged <> DataGridViewElementStates.Visible Then Return
		If e.Row Is Nothing OrElse e.Row.Index < 0 Then Return

		Dim cmpPos As Integer
		If e.Row.Visible Then
			cmpPos = vGridRowNotShow.IndexOf(e.Row.Index)
			If cmpPos >= 0 Then
				vGridRowNotShow.RemoveAt(cmpPos)
			End If
		Else
			cmpPos = vGridRowNotShow.IndexOf(e.Row.Index)
			If cmpPos < 0 Then
				vGridRowNotShow.Add(e.Row.Index)
			End If
		End If
	End Sub

	Private Sub DataGridView_List_Scroll(sender As Object, e As ScrollEventArgs) Handles Me.Scroll
		If (stNested.bVisible) Then
			Try
				' The nested row is placed again on every scroll so it follows its host row.
				Dim iRow As Integer = stNested.dRow.Index
				_Nested_RowPrePaint(sender, iRow)
				Invalidate()
			Catch ex As Exception
			End Try
		End If
	End Sub

	Private Sub DataGridView_List_SortCompare(sender As Object, e As DataGridViewSortCompareEventArgs) _
			Handles Me.SortCompare
		Try
			' With a data source bound, the event is left unhandled and the comparison falls back
			' to the default.
			If _DataSource IsNot Nothing Then Return

			Dim iOrd As Integer
			Dim iKey As Integer

			Dim oValue1 As Object
			Dim iDirection As Integer
			For iOrd = 0 To stPrivate.oSort.oColumnIndex.Count - 1
				Dim bHandler As Boolean = False
				iKey = stPrivate.oSort.oColumnIndex(iOrd)
				' A handler that sets bHandler owns this key's result; a non-zero result ends the
				' walk and zero moves on to the next key.
				RaiseEvent _evSortCompare(iKey, e, iOrd, bHandler)
				If bHandler = False Then
					Select Case Columns(iKey).HeaderCell.SortGlyphDirection
						Case SortOrder.Descending
							' A descending primary key still yields an ascending result here
							' because _Fire_SortCompare negates the final result for it.
							If iOrd = 0 Then
								iDirection = 1
							Else
								iDirection = -1
							End If
						Case Else
							iDirection = 1
					End Select
					' That reversal also falls on the later keys, so under a descending primary
					' key they are compared the other way round to keep their own direction.
					If iOrd > 0 AndAlso Columns(stPrivate.oSort.oColumnIndex(0)).HeaderCell.SortGlyphDirection = SortOrder.Descending Then iDirection = -iDirection
					oValue1 = Rows(e.RowIndex1).Cells(iKey).Value
					' Equal values leave SortResult 0 and continue to the next key; the first
					' unequal key decides.
					If oValue1 = Rows(e.RowIndex2).Cells(iKey).Value Then
						e.SortResult = 0
					ElseIf oValue1 < Rows(e.RowIndex2).Cells(iKey).Value Then
						e.SortResult = -1 * iDirection
						Exit For
					ElseIf oValue1 > Rows(e.RowIndex2).Cells(iKey).Value Then
						e.SortResult = 1 * iDirection
						Exit For
					End If
				Else
					If e.SortResult <> 0 Then
						Exit For
					End If
				End If
			Next

			e.Handled = True
		Catch ex As Exception
		End Try
	End Sub

	Private Sub DataGridView_List_UserAddedRow(sender As Object, e As DataGridViewRowEventArgs) Handles Me.UserAddedRow
		If disposed Then Return
		_ShowRecordNumber(True)
	End Sub

	Private Sub DataGridView_List_UserDeletedRow(sender As Object, e As DataGridViewRowEventArgs) _
			Handles Me.UserDeletedRow
		If disposed Then Return
		_ShowRecordNumber(True)
	End Sub

	Private Sub DataGridView_List_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
		If disposed Then Return
		If Me.Visible Then
			_PanelButtonShowHide()
			If _Activate Then _Refresh()
		Else
			' The button flag is cleared before the panel update so a hidden grid also hides its
			' button panel.
			stPrivate.bButtonVisible = False
			_PanelButtonShowHide()
		End If
	End Sub

	''' <summary>
	''' iIndex is a grid column index translated to the oColumns position by name; no match gives
	''' -1, the list access throws, and the default value is returned.
	''' </summary>
	Public Overloads Function _Column(ByVal iIndex As Integer) As S_GridColumn
		Try
			iIndex = _ArrayIndexFromColumnIndex(iIndex)
			Return oColumns(iIndex)
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	Public Overloads Function _Column() As S_GridColumn()
		Try
			Return oColumns.ToArray
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	Private Sub _SetWidthFalseColumn()
		Dim indexFalse As Integer = -1
		Dim totalWitdh As Long = 0
		Dim arrayIndex As Integer
		Dim gridIndex As Integer
		Dim vScrollVisible As Long
		Dim bGoodVisible As Boolean = False

		Dim dispIndex As Integer() = Nothing

		Dim vScroll As VScrollBar = Nothing

		' bFreeze blocks re-entry, since changing display index, width or visibility can raise
		' Resize and call this again.
		If Not stPrivate.oFalseColumn.bFreeze Then
			stPrivate.oFalseColumn.bFreeze = True
			Try
				vScroll = Me.Controls.OfType(Of VScrollBar)().SingleOrDefault()

				' Find False column
				For rep As Integer = 0 To Columns.Count - 1
					' The search follows grid column order and stops at the first column whose
					' oColumns entry has type EnumGridColumnType.False.
					gridIndex = _ArrayIndexFromColumnIndex(rep)
					If oColumns.Item(gridIndex).Type = EnumGridColumnType.False Then
						indexFalse = rep
						Exit For
					End If
				Next
				If indexFalse > -1 Then
					Try
						totalWitdh = Columns(indexFalse).Width
						If Columns(indexFalse).DisplayIndex < Columns.Count - 1 Then
							' The column is moved last by shifting every column after it one place
							' left: with display indexes 0,1,2,3 and the column at 1, the others
							' become 0,1,2 and it takes 3. Any failure sets indexFalse to -1 so
							' nothing below touches it.
							ReDim dispIndex(oColumns.Count - 1)
							For rep As Integer = 0 To dispIndex.Count - 1
								dispIndex(rep) = Columns(rep).DisplayIndex
							Next
							For rep As Integer = 0 To dispIndex.Count - 1
								If dispIndex(rep) > dispIndex(indexFalse) Then
									dispIndex(rep) -= 1
								End If
							Next
							dispIndex(indexFalse) = Columns.Count - 1
							For rep As Integer = 0 To dispIndex.Count - 1
								Columns(rep).DisplayIndex = dispIndex(rep)
							Next
						End If
					Catch ex As Exception
						indexFalse = -1
					End Try
				End If

				If _AddFalseColumn AndAlso indexFalse > -1 Then

					'Check visible column
					totalWitdh = 0
					For rep As Integer = 0 To oColumns.Count - 1
						gridIndex = _ArrayIndexFromColumnIndex(rep)

						If Me.Columns.Item(rep).Visible AndAlso
						Not (oColumns.Item(gridIndex).Type = EnumGridColumnType.False) Then
							totalWitdh += Me.Columns.Item(rep).Width
						End If
					Next
					vScrollVisible = 0
					Try
						If vScroll IsNot Nothing AndAlso vScroll.Visible Then vScrollVisible = vScroll.Width
					Catch
					End Try
					'Set Width
					If Me.Width - totalWitdh - vScrollVisible - RowHeadersWidth > 0 Then
						Me.Columns.Item(indexFalse).Width = Me.Width - totalWitdh - vScrollVisible - RowHeadersWidth
						Me.Columns.Item(indexFalse).Resizable = DataGridViewTriState.NotSet
						bGoodVisible = True
					End If
				End If
				' bGoodVisible stays False when the space is zero or negative or _AddFalseColumn
				' is off, so the column is then hidden rather than given a bad width.
				If indexFalse > -1 Then
					Try
						Me.Columns.Item(indexFalse).Visible = bGoodVisible
					Catch ex As Exception
					End Try
				End If
			Catch
			End Try
			vScroll = Nothing
			stPrivate.oFalseColumn.bFreeze = False
		End If
		dispIndex = Nothing
	End Sub

	Private Function _ArrayIndexFromFieldname(Name As String) As Integer
		' Gives -1 when no entry has this FieldName.
		Return oColumns.FindIndex(Function(F As S_GridColumn) _
			F.FieldName = Name)
	End Function

	''' <summary>
	''' Gives -1 for an out-of-range index or a column name with no matching FieldName.
	''' </summary>
	Private Function _ArrayIndexFromColumnIndex(ByVal iIndex As Integer) As Integer
		Dim Name As String = ""
		Dim I As Integer = -1
		Try
			If iIndex >= 0 AndAlso iIndex < Columns.Count Then
				Name = Me.Columns(iIndex).Name
				I = _ArrayIndexFromFieldname(Name)
			End If
		Catch ex As Exception
		End Try
		Name = Nothing
		Return I
	End Function

	''' <summary>
	''' Gives -1 when the grid has no columns, the name is empty, or no column has that name.
	''' </summary>
	Private Function _ColumnIndexFromFieldname(Name As String) As Integer
		Dim I As Integer = -1
		Try
			If Not Columns.Count = 0 AndAlso Not String.IsNullOrEmpty(Name) Then
				If Not Columns(Name) Is Nothing Then I = Columns(Name).Index
			End If
		Catch ex As Exception
		End Try
		Return I
	End Function

	Private Function _ColumnIndexFromArrayIndex(ByVal iIndex As Integer) As Integer
		Try
			Return _ColumnIndexFromFieldname(oColumns(iIndex).FieldName)
		Catch ex As Exception
			Return -1
		End Try
	End Function

	Private Sub tmrMain_Tick(sender As Object, e As EventArgs) Handles tmrMain.Tick
		_Perform_Timer()
	End Sub

	Public Sub _Perform_Timer()
		' While drop mode lasts each tick polls the pointer and may auto-scroll.
		If _DropStarted Then _Execute_TimerDrop()
		Try
			If stPrivate.oAsyncSearch.bEnabled Then
				' A search request is consumed once: both flags are cleared before _ThreadSearch
				' runs, and the search runs only if bSearch was also set.
				stPrivate.oAsyncSearch.bEnabled = False
				If stPrivate.oAsyncSearch.bSearch Then
					stPrivate.oAsyncSearch.bSearch = False
					_ThreadSearch()
				End If
			End If
		Catch ex As Exception
		End Try
	End Sub

	Private Sub _Perform_SaveLastFile()
		Try
			' Nothing is saved without a file path or while views are disabled.
			If Not String.IsNullOrEmpty(_ViewLastFile) AndAlso _ViewEnable Then
				_Perform_ViewSave(_ViewLastFile)
			End If
		Catch ex As Exception
		End Try
	End Sub

	Private Sub _Execute_TimerDrop()
		Dim MS As Point
		Dim MV As Point
		Dim X As Integer
		Dim Y As Integer
		Dim Row As Integer = -1
		Dim Col As Integer = -1
		Dim Over As Boolean = False

		Try
			MS = New Point(MousePosition.X, MousePosition.Y)
			' MousePosition is in screen coordinates and is converted to grid client coordinates
			' for the hit test and the scroll bands.
			MV = PointToClient(MS)
			X = MV.X
			Y = MV.Y
		Catch ex As Exception
		End Try
		If _AllowDrop AndAlso _DropStarted Then
			_Grid_RowCol_Get(X, Y, Row, Col, Over)
			Try
				RaiseEvent _evDropMouseMove(Me, X, Y, Row, Col)
			Catch ex As Exception
			End Try
		End If
		Try
			' Auto-scroll moves one row per tick inside a band of template height plus 10 pixels
			' at either edge: with 22-pixel rows and a 400-pixel grid, Y up to 32 scrolls up and Y
			' from 368 scrolls down.
			If Y <= RowTemplate.Height + 10 Then
				If FirstDisplayedScrollingRowIndex > 0 Then
					FirstDisplayedScrollingRowIndex -= 1
				End If
			ElseIf Y >= Me.Height - RowTemplate.Height - 10 Then
				If FirstDisplayedScrollingRowIndex < Rows.Count - 1 Then
					FirstDisplayedScrollingRowIndex += 1
				End If
			End If
		Catch ex As Exception
		End Try
	End Sub
End Class
End Namespace
