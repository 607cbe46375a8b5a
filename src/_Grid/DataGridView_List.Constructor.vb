' Extends the standard grid with list behaviour: the constructor fills the private state held in
' stPrivate and stNested, sets fixed visual defaults and pre-sizes the text slots, and only then
' starts the 200 ms timer. Local_Finalize undoes this in order: it lowers the activity flags,
' stops the image, drop and search workers, disposes images, the font and the data source, and
' sets the lists to Nothing. _Execute_Sort applies a sort string to the bound data source, or runs
' a manual compare when there is none, then syncs header glyphs, saves the view and restores the
' current row. Layout refreshes re-parent the grid through _Thread_Object_Set, which marshals onto
' the UI thread. The column-add helpers all pass a fixed format detail and column type to
' _Execute_ColumnAdd.
Imports System.ComponentModel

Imports System.Data
Imports WelsaLio_GP

Namespace _Grid
    Partial Public Class DataGridView_List
        Inherits DataGridView

#Region "Declare - Variable"
        ''' <summary>Tutti i dati da visualizzare per ciascun Colonna presente nella griglia</summary>
        Private oText As New List(Of String)
        ''' <summary>
        ''' Emptied in the constructor; Local_Finalize runs _ColumnClear and then sets it to
        ''' Nothing, so it cannot be used after teardown.
        ''' </summary>
        Private oColumns As New List(Of S_GridColumn)
        ''' <summary>
        ''' Local_Finalize disposes the oImage of each entry that has one before clearing the list
        ''' and dropping it.
        ''' </summary>
        Private vImageLoaded As New List(Of S_ImageLoaded)
        ''' <summary>
        ''' Cleared and then set to Nothing in Local_Finalize, together with vImageLoaded.
        ''' </summary>
        Private vImageLoadedColumn As New List(Of String)
        ''' <summary>
        ''' Local_Finalize clears this list first, before any worker is stopped.
        ''' </summary>
        Private vGridRowNotShow As New List(Of Integer)
        ''' <summary>
        ''' Starts at -1, a value no grid cell index can take.
        ''' </summary>
        Private mouseClickCellIndexReference As Integer = -1
#End Region

#Region "Constructor - Destructor"
        ' Static Constructor
        Shared Sub New()
            ' Runs once for the type, before the first instance is built. GetValueCallback is left
            ' Nothing when PrepareGetValueCallback cannot bind the method.
            GetValueCallback = PrepareGetValueCallback()
        End Sub

        ' To avoid the TypeInitializationException due to a potential security exception in the Partial Trust applications
        Private Shared Function PrepareGetValueCallback() As GetValueDelegate
            ' The lookup is made on the base cell type, so the delegate works for every cell
            ' subclass.
            Dim CellType As Type = GetType(DataGridViewCell)
            Try
                ' Asks for the non-public instance GetValue of DataGridViewCell. If no such method
                ' exists, mi is Nothing and the next line throws into the Catch.
                Dim mi As System.Reflection.MethodInfo = CellType.GetMethod("GetValue", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
                ' Passing Nothing as the target makes an open-instance delegate: the cell to read
                ' becomes the delegate's first argument instead of being fixed here.
                Return CType([Delegate].CreateDelegate(GetType(GetValueDelegate), Nothing, mi), GetValueDelegate)
            Catch
                ' Not Full Trust - no good way to avoid the exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Setup order matters: state fields first, then grid properties, then text slots and font,
        ''' and the timer is enabled last, once everything it could touch exists.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            ' Painting everything inside WM_PAINT and using the optimized double buffer reduces
            ' flicker on large redraws; DoubleBuffered is set again below.
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)

            ' Lists and filter strings start empty rather than Nothing, so later Clear and Add
            ' calls have an object to work on.
            stPrivate.MemoryDS_Column = New List(Of String)
            stPrivate.SqlFilter = "" : stPrivate.SqlFilterUser = "" : stPrivate.oSearch.Text = ""
            stNested.RowControl = Nothing
            stPrivate.oSort.oColumnIndex = New List(Of Integer)
            stPrivate.bButtonVisible = False

            With stPrivate.oRecord
                ' One day before the current UTC time, so the record date is already older than
                ' the present. MaxRow and Row at -1 lie outside any valid row index.
                .dDate = Date.UtcNow.AddDays(-1)
                .MaxRow = -1
                .Row = -1
            End With

            ' The suffix from _Guid_Get is new for each instance, so this internal column name is
            ' unlikely to match a data field name.
            stNested.ColumnName = "NESTED_COLUMN_" & _Misc.modMiscellaneous._Guid_Get()

            With stPrivate.oFalseColumn
                ' The false column gets its own generated name in the same way and is flagged to
                ' be added.
                .Name = "FALSE_COLUMN_" & _Misc.modMiscellaneous._Guid_Get()
                .bAdd = True
            End With

            stPrivate.oView.bEnable = True
            ' Set one day in the past, like the record date above. Both view file names start
            ' empty.
            stPrivate.oView.dLastCheck = Date.UtcNow.AddDays(-1)
            stPrivate.oView.DefaultFile = "" : stPrivate.oView.Used = ""

            stPrivate.SortEnable = True

            ' Both stopwatches exist from construction; Local_Finalize resets them and sets them
            ' to Nothing.
            stPrivate.swFireSortCompare = New Stopwatch
            stPrivate.swImageRemove = New Stopwatch

            Try
                ' The timer is created with a 200 ms interval but is not enabled until the end of
                ' the constructor.
                tmrMain = New Timer
                tmrMain.Interval = 200
            Catch ex As Exception

            End Try

            Try
                Me.DoubleBuffered = True
                Me.StandardTab = True
                ' Clears both the grid's own column collection and the private column list, so the
                ' grid starts with no columns.
                Me.Columns.Clear()

                Me.oColumns.Clear()
                ' Error glyphs, the editing icon and cell tooltips are hidden, leaving the row
                ' header as a plain marker.
                ShowRowErrors = False : ShowCellErrors = False : ShowEditingIcon = False : ShowCellToolTips = False
                Me.AllowDrop = False : Me.MultiSelect = True : Me.ReadOnly = True : Me.AutoGenerateColumns = False
                ' Users may reorder columns but not add or delete rows. Because
                ' AllowUserToOrderColumns is True, _IsButtonVisible returns True by default.
                Me.AllowUserToAddRows = False : Me.AllowUserToDeleteRows = False : Me.AllowUserToOrderColumns = True
                Me.AllowUserToResizeRows = False : Me.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing

                ' The same selection colours are set on both DefaultCellStyle and
                ' RowsDefaultCellStyle, so the row-level style does not override them.
                Me.DefaultCellStyle.SelectionBackColor = Color.LightBlue
                Me.DefaultCellStyle.SelectionForeColor = Color.Black
                Me.RowsDefaultCellStyle.SelectionBackColor = Color.LightBlue
                Me.RowsDefaultCellStyle.SelectionForeColor = Color.Black
                Me.AlternatingRowsDefaultCellStyle.BackColor = Color.LightYellow
                Me.SelectionMode = DataGridViewSelectionMode.FullRowSelect

                Me.RowHeadersWidth = 21
                ' Header visual styles must be off for the LightGray header BackColor on the next
                ' two lines to take effect.
                Me.EnableHeadersVisualStyles = False
                Me.ColumnHeadersDefaultCellStyle.BackColor = Color.LightGray
                Me.RowHeadersDefaultCellStyle.BackColor = Color.LightGray
            Catch ex As Exception

            End Try

            ' The nested column is as wide as a row is tall, which gives it square cells.
            stNested.ColumnWidth = Me.RowTemplate.Height

            Try
                ' iMax is the highest EnumGridText value plus one, and the loop runs 0 To iMax.
                ' For example, a maximum of 5 gives iMax 6 and seven empty strings at indexes 0 to
                ' 6.
                Dim iMax As Integer = _Misc.modMiscellaneous._Enum_GetMax(GetType(EnumGridText)) + 1

                Dim i As Integer
                For i = 0 To iMax
                    oText.Add("")
                Next

                ' A 6-point font in the grid's own family. Local_Finalize disposes it.
                stPrivate.oFont = New Font(Me.Font.Name, 6, FontStyle.Regular)

                stPrivate.oSearch.bShow = True
            Catch ex As Exception

            End Try

            ' Enabled only here, after all state above has been set up.
            tmrMain.Enabled = True
        End Sub

        ''' <summary>
        ''' Called by other code for teardown. The activity and exit flags are set first, then the
        ''' workers are stopped, and only then are shared images and lists disposed. Each risky step
        ''' sits in its own Try, so one failure does not skip the others.
        ''' </summary>
        Private Sub Local_Finalize()
            _Activate = False : stPrivate.bExit = True : stPrivate.bDragStarted = False : _DropStarted = False

            Try
                vGridRowNotShow.Clear()
            Catch ex As Exception

            End Try

            '
            ' Stoppo il thread in operazioni sulle immagini e rimuovo informazioni associate all'elemento
            '
            Call _ThreadStop_Image()

            '
            ' Thread Drop Interno
            '
            Call _TimerStop_DropInternal()
            ' The search worker is stopped after the image worker and the drop timer, and before
            ' any image is disposed.
            Call _ThreadStop_Search()

            Try
                If vImageLoaded IsNot Nothing Then
                    Dim iCnt As Integer
                    For iCnt = vImageLoaded.Count - 1 To 0 Step -1
                        If vImageLoaded(iCnt).oImage IsNot Nothing Then
                            vImageLoaded(iCnt).oImage.Dispose()
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try

            If vImageLoadedColumn IsNot Nothing Then vImageLoadedColumn.Clear()
            If vImageLoaded IsNot Nothing Then vImageLoaded.Clear()

            Try
                ' Reset comes before the reference is released. If the field is already Nothing,
                ' the call throws into the empty Catch and teardown goes on.
                stPrivate.swImageRemove.Reset() : stPrivate.swImageRemove = Nothing
            Catch ex As Exception

            End Try

            Try
                stPrivate.swFireSortCompare.Reset() : stPrivate.swFireSortCompare = Nothing
            Catch ex As Exception

            End Try

            Try
                ' The timer is disabled before it is disposed, so no further Tick is raised.
                tmrMain.Enabled = False : tmrMain.Dispose() : tmrMain = Nothing

            Catch ex As Exception

            End Try

            Try
                '
                ' Oggetti Finale
                '
                vImageLoaded = Nothing : vImageLoadedColumn = Nothing

                ' These steps share one Try, so a failure here skips the rest of the block,
                ' including the data source and column cleanup.
                stPrivate.oFont.Dispose() : stPrivate.oFont = Nothing

                '
                ' Cancella le colonne
                '
                If _DataSource IsNot Nothing Then _DataSource.Dispose() : _DataSource = Nothing
                ' _ColumnClear runs while oColumns still exists; only after that is the list
                ' dropped.
                Call _ColumnClear() : oColumns = Nothing

                stPrivate.oSort.oColumnIndex.Clear() : stPrivate.oSort.oColumnIndex = Nothing
                oText.Clear() : oText = Nothing
            Catch ex As Exception

            End Try
        End Sub
#End Region

#Region "Public Events"

#End Region

#Region "Private Routines"
        ''' <summary>
        ''' DoubleBuffered is protected on Control. Reflection with NonPublic and Instance finds the
        ''' inherited property on the runtime type and sets it to True. If the property is not
        ''' found, pi is Nothing and SetValue throws.
        ''' </summary>
        Private Sub MakeMeDoubleBuffered()
            Dim dgvType As Type = Me.[GetType]()
            Dim pi As System.Reflection.PropertyInfo = dgvType.GetProperty("DoubleBuffered", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            pi.SetValue(Me, True, Nothing)
        End Sub

        ''' <summary>
        ''' Applies a sort string such as "Name ASC" and mirrors it onto the header glyphs. The
        ''' current row is captured first and restored last, and saving the view is held off until
        ''' the glyphs are settled.
        ''' </summary>
        Private Sub _Execute_Sort(sSort As String)
            Dim vSort As New List(Of S_GridSortField)
            Dim cnt As Integer
            Dim bSaveView As Boolean
            Dim oCurrent As Object = Nothing
            Dim iRowIndex As Integer = -1

            Try
                '
                ' 26/06/2013
                ' Variazioni sulla posizione del dataset
                '
                Call GetCurrentRowReference(oCurrent, iRowIndex)

                bSaveView = stPrivate.FreezeSaveView
                stPrivate.FreezeSaveView = False

                stPrivate.oSort.oColumnIndex.Clear()

                If _DataSource IsNot Nothing Then
                    ' Reads back the sort the data source actually has, so the comparison below
                    ' tests against the applied state and not a cached one.
                    stPrivate.oSort.Sort = _DataSource.Sort     ' Sort già inserito
                End If

                ' String.Compare is case-sensitive, so "name ASC" and "Name ASC" count as
                ' different and the sort is reassigned.
                If String.Compare(stPrivate.oSort.Sort, sSort) = 0 Then
                    ' Ciclo le colonne senza tirare la select al DB in quanto l'istruzione sSort è uguale
                Else
                    stPrivate.oSort.Sort = sSort

                    If _DataSource IsNot Nothing Then _DataSource.Sort = stPrivate.oSort.Sort
                End If

                ' Parses the string into field and order pairs, then walks them in order.
                Call _SortStringToList(sSort, vSort)

                For cnt = 0 To vSort.Count - 1
                    Dim oColumn As DataGridViewColumn

                    ' A sort field with no column of the same name has no glyph to show, so it
                    ' is skipped here and the later steps still run.
                    oColumn = Columns(vSort(cnt).Fieldname)
                    If oColumn Is Nothing Then Continue For

                    ' With sorting disabled the column becomes NotSortable with no glyph.
                    ' Otherwise it is Automatic and shows the parsed order.
                    If Not _SortEnable Then
                        oColumn.SortMode = DataGridViewColumnSortMode.NotSortable
                        oColumn.HeaderCell.SortGlyphDirection = SortOrder.None
                    Else
                        oColumn.SortMode = DataGridViewColumnSortMode.Automatic
                        oColumn.HeaderCell.SortGlyphDirection = vSort(cnt).iSortOrder
                    End If

                    ' Collects the index of every column taking part in the sort; the next loop
                    ' uses this list to find the columns to reset.
                    stPrivate.oSort.oColumnIndex.Add(oColumn.Index)
                    oColumn = Nothing
                Next

                ' Stale glyphs on columns outside the sort are cleared (Mono's reset of a bound grid
                ' leaves them). Without a data source the grid sorts itself, so the compare is run
                ' by hand.
                For cnt = 0 To Columns.Count - 1
                    If stPrivate.oSort.oColumnIndex.IndexOf(cnt) < 0 Then
                        Dim oColumn As DataGridViewColumn
                        oColumn = Columns(cnt)
                        ' The glyph enum converts to Boolean: None is 0 and so False, while
                        ' Ascending or Descending is nonzero and so True. Only columns that
                        ' actually show a glyph are reset.
                        If oColumn.HeaderCell.SortGlyphDirection Then oColumn.HeaderCell.SortGlyphDirection = SortOrder.None
                        oColumn = Nothing
                    End If
                Next

                If _DataSource Is Nothing Then
                    If Columns.Count > 0 Then
                        ' The manual compare runs only when there is no data source and at least
                        ' one column exists.
                        Call _Fire_SortCompare()
                    End If
                End If

                stPrivate.FreezeSaveView = bSaveView

                If Not stPrivate.FreezeSaveView Then
                    ' The last view file is saved only when the view is not frozen and a file name
                    ' is set.
                    If Not String.IsNullOrEmpty(_ViewLastFile) Then Call _Perform_SaveLastFile()
                End If

                Call TryRestorePositionAfterSort(oCurrent, iRowIndex)
            Catch ex As Exception

            End Try

            ' This runs after the Try, so the temporary list is released even when an exception
            ' was swallowed.
            vSort.Clear() : vSort = Nothing
        End Sub

        ''' <summary>
        ''' True when users can reorder columns or views are enabled. With the constructor defaults,
        ''' this is True.
        ''' </summary>
        Private Function _IsButtonVisible() As Boolean
            Dim bVisible As Boolean = False

            If Me.AllowUserToOrderColumns OrElse _ViewEnable Then bVisible = True

            Return bVisible
        End Function

        ''' <summary>Visualizza o meno la Barra di Ricerca</summary>
        Private Sub _SearchControlShowHide(bVisible As Boolean)
            Try
                If Not String.IsNullOrEmpty(Me.Name) Then
                    If stPrivate.bButtonSearchVisible <> bVisible Then
                        stPrivate.bButtonSearchVisible = bVisible

                        Call _PanelButtonShowHide()

                        RaiseEvent _evRecordVisible(bVisible)
                    Else
                        Call _PanelButtonShowHide()
                    End If
                End If
            Catch ex As Exception

            End Try

        End Sub

        Private Sub _PanelButtonShowHide()
            Try
                Dim bVisible As Boolean

                ' The panel shows only while the grid is visible and at least one kind of button
                ' is shown. A hidden grid always gives False.
                bVisible = (Me.Visible AndAlso (stPrivate.bButtonSearchVisible OrElse stPrivate.bButtonVisible))

                RaiseEvent _evButtonVisible(bVisible)
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Re-parents the grid to force the parent to lay it out again. The Invalidate variant
        ''' below only repaints the grid.
        ''' </summary>
        Public Sub _RefreshLayout()
            Call _Execute_RefreshLayout(True)
        End Sub

        Public Sub _RefreshLayout_Invalidate()
            Call _Execute_RefreshLayout(False)
        End Sub

        ''' <summary>Intercetto eventuali modifiche sulle proprietà del oggetto da entrambi i thread</summary>
        Private Sub _Thread_Object_Set(Obj As Object, What As EnumThreadOperation, ParamArray vValue() As Object)
            Dim d As Delegate_Thread_Object_Set = Nothing

            ' Se l'oggetto con cui si interagisce, qualsiasi, è allocato nel thread MAIN è necessario fare uso della proprietà "InvokeRequired".
            ' In caso contrario anche se i parametri dell'oggetto sono relativi alla qualsiasi proprietà, possono essere settati correttamente.
            If Me.InvokeRequired Then
                d = New Delegate_Thread_Object_Set(AddressOf _Thread_Object_Set)
                Me.Invoke(d, New Object() {Obj, What, vValue})
            Else
                Try
                    Select Case What
                        Case EnumThreadOperation.Visible
                            ' Obj is typed Object, so Visible and Parent are resolved by late
                            ' binding at run time.
                            Obj.Visible = vValue(0)

                        Case EnumThreadOperation.Parent
                            Dim iIndex As Integer = -1
                            Try
                                ' Detaching before re-attaching makes the parent lay the grid out
                                ' again, even when the new parent is the same control. The grid
                                ' then goes back to its place among the parent's controls, so the
                                ' z-order and docking order stay as they were.
                                iIndex = Obj.Parent.Controls.GetChildIndex(Obj)
                                Obj.Parent = Nothing
                            Catch ex As Exception

                            End Try

                            Try
                                Obj.Parent = vValue(0)
                                If iIndex >= 0 Then Obj.Parent.Controls.SetChildIndex(Obj, iIndex)
                            Catch ex As Exception

                            End Try

                            Try
                                ' Pairs with the SuspendLayout in _Execute_RefreshLayout when
                                ' bParent is True. Here the layout is resumed and _evRefreshDone
                                ' is raised, not in the caller.
                                Me.ResumeLayout()
                            Catch ex As Exception

                            End Try

                            RaiseEvent _evRefreshDone(Me)
                    End Select
                Catch ex As Exception

                End Try
            End If

            d = Nothing
        End Sub

        ''' <summary>
        ''' Execute Refresh Layout
        ''' </summary>
        Private Sub _Execute_RefreshLayout(bParent As Boolean)
            Dim oParent As Control

            Try
                Me.SuspendLayout()
            Catch ex As Exception

            End Try

            Try
                If bParent Then
                    ' Se dentro un Panel o TableLayoutPanel
                    oParent = Me.Parent

                    Call _Thread_Object_Set(Me, EnumThreadOperation.Parent, oParent)
                Else
                    ' Invalidate marks the whole control dirty, and Refresh then repaints it at
                    ' once instead of waiting for the message queue.
                    Me.Invalidate()
                    Me.Refresh()
                End If
            Catch ex As Exception

            End Try

            Try
                If Not bParent Then
                    Try
                        Me.ResumeLayout()
                    Catch ex As Exception

                    End Try

                    RaiseEvent _evRefreshDone(Me)
                End If
            Catch ex As Exception
            End Try

            oParent = Nothing
        End Sub
#End Region

#Region "Base Method"
        ''' <summary>
        ''' Verifica invalidazione sull'oggetto in quanto non in foreground
        ''' </summary>
        Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
            Try
                MyBase.OnPaint(e)
            Catch ex As Exception
                ' An exception from base painting is swallowed and a new paint is requested in
                ' place of the failed one.
                Me.Invalidate()
            End Try
        End Sub

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            Try
                ' Any exception raised while the base class handles a window message is swallowed,
                ' so message processing goes on.
                MyBase.WndProc(m)
            Catch ex As Exception
            End Try
        End Sub

        Protected Overrides Sub OnColumnHeaderMouseClick(e As DataGridViewCellMouseEventArgs)
            Dim oColumn As DataGridViewColumn = Columns(e.ColumnIndex)
            ' Mono's grid sorts on a header click of any button, while the right button only adds
            ' the column to the sort: the column is kept from sorting during that click.
            If e.Button = MouseButtons.Right AndAlso oColumn.SortMode = DataGridViewColumnSortMode.Automatic Then
                Dim eGlyph As SortOrder = oColumn.HeaderCell.SortGlyphDirection
                ' The current glyph is read first and written back after the mode change, so the
                ' header keeps showing the order already in place.
                oColumn.SortMode = DataGridViewColumnSortMode.Programmatic
                oColumn.HeaderCell.SortGlyphDirection = eGlyph
            End If
            MyBase.OnColumnHeaderMouseClick(e)
        End Sub

        Protected Overrides Function ProcessDataGridViewKey(e As KeyEventArgs) As Boolean
            ' A key a KeyDown handler took stays taken: Mono's grid would go on to move or edit.
            If e.Handled Then Return True
            Return MyBase.ProcessDataGridViewKey(e)
        End Function

        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            Try
                MyBase.OnKeyPress(e)
            Catch ex As Exception

            End Try
        End Sub
#End Region

#Region "_Ex Framework"
        ''' <summary>Funzione che oggettizza il framework attuale (Backup)</summary>
        Public Sub _Redraw()
        End Sub

        ''' <summary>Funzione che oggettizza il framework attuale (Backup)</summary>
        Public Sub _Refresh()
            ' Assigning the property to itself runs its setter again, which reapplies the
            ' search-bar state. Then the false column width and the nested column's display index
            ' are recomputed.
            _SearchShow = _SearchShow
            Call _SetWidthFalseColumn()
            Call _Nested_SetDisplayIndexColumn()
        End Sub
#End Region

#Region "_Ex Column"
        Public Function _ColumnAdd(FieldName As String, HeaderText As String, Width As Integer, Optional Visible As Boolean = True, _
                                   Optional Format As String = "", Optional ByVal Alignment As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft, _
                                   Optional ShowOrder As Boolean = True) As Integer
            ' Each Add helper returns whatever _Execute_ColumnAdd returns, passing a fixed format
            ' detail and column type plus defaults for the time-only options.
            Return _Execute_ColumnAdd(FieldName, HeaderText, Width, Visible, EnumFormatDetail.None, Format, Nothing, False, False, Alignment, EnumGridColumnType.Normal, ShowOrder, False, ImageLayout.Stretch)
        End Function

        Public Function _ColumnAddImage(FieldName As String, HeaderText As String, Width As Integer, Optional Visible As Boolean = True, _
                                        Optional Format As String = "", Optional ByVal Alignment As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleCenter, _
                                        Optional ShowOrder As Boolean = True, Optional ByVal LayoutImage As ImageLayout = ImageLayout.Stretch) As Integer
            ' Image columns use the Image format detail and column type, and the caller's
            ' LayoutImage instead of the default Stretch.
            Return _Execute_ColumnAdd(FieldName, HeaderText, Width, Visible, EnumFormatDetail.Image, "", Nothing, False, False, Alignment, EnumGridColumnType.Image, ShowOrder, False, LayoutImage)
        End Function

        ''' <summary>
        ''' oFormat defaults to Nothing, which for an enum is its zero value.
        ''' </summary>
        Public Function _ColumnAddTime(FieldName As String, HeaderText As String, Width As Integer, Optional Visible As Boolean = True, _
                                       Optional ByVal oFormat As _Time.modTime.EnumTimeFormat = Nothing, Optional ByVal Alignment As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft, _
                                       Optional ByVal DeleteZeroUnnecessary As Boolean = False, Optional ByVal FormatDetail As EnumFormatDetail = EnumFormatDetail.Time, _
                                       Optional ByVal WithoutMilliseconds As Boolean = False, Optional ShowOrder As Boolean = True, Optional ByVal KeepAtLeastZeroMinute As Boolean = False) As Integer

            ' 07/01/2014 - Risoluzione Bug Date e Combo
            If FormatDetail = EnumFormatDetail.None Then FormatDetail = EnumFormatDetail.Time

            ' Passes the time-specific options: millisecond trimming, zero removal and keeping at
            ' least a zero minute.
            Return _Execute_ColumnAdd(FieldName, HeaderText, Width, Visible, FormatDetail, "", oFormat, WithoutMilliseconds, DeleteZeroUnnecessary, Alignment, EnumGridColumnType.Time, ShowOrder, KeepAtLeastZeroMinute, ImageLayout.Stretch)
        End Function

        Public Function _ColumnAddDate(FieldName As String, HeaderText As String, Width As Integer, Optional Visible As Boolean = True, _
                                       Optional ByVal Alignment As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleCenter, _
                                       Optional ShowOrder As Boolean = True) As Integer
            ' Date columns are centred by default and get no custom format string.
            Return _Execute_ColumnAdd(FieldName, HeaderText, Width, Visible, EnumFormatDetail.Date, "", Nothing, False, False, Alignment, EnumGridColumnType.Date, ShowOrder, False, ImageLayout.Stretch)
        End Function

        Public Function _ColumnAddCheckBox(FieldName As String, HeaderText As String, Width As Integer, Optional Visible As Boolean = True, _
                                           Optional ByVal Alignment As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleCenter, _
                                           Optional ShowOrder As Boolean = True) As Integer
            ' Check box columns are centred by default.
            Return _Execute_ColumnAdd(FieldName, HeaderText, Width, Visible, EnumFormatDetail.CheckBox, "", Nothing, False, False, Alignment, EnumGridColumnType.CheckBox, ShowOrder, False, ImageLayout.Stretch)
        End Function

        Public Function _ColumnAddComboBox(FieldName As String, HeaderText As String, Width As Integer, Optional Visible As Boolean = True, _
                                           Optional ByVal Alignment As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft, _
                                           Optional ShowOrder As Boolean = True) As Integer
            ' Combo box columns are left-aligned by default, like normal columns.
            Return _Execute_ColumnAdd(FieldName, HeaderText, Width, Visible, EnumFormatDetail.ComboBox, "", Nothing, False, False, Alignment, EnumGridColumnType.ComboBox, ShowOrder, False, ImageLayout.Stretch)
        End Function
#End Region

#Region "WelsaLioGen"
#End Region
    End Class
End Namespace
