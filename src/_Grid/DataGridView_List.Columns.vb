' Builds and manages the list grid's columns. _Execute_ColumnAdd first makes sure a hidden False
' column and an image Nested column exist, lets _ColumnCreate pick the WinForms column class,
' records the settings in oColumns and then adds the column to the base grid, so both lists share
' an index. The layout dialog reads oColumns and the grid columns side by side and writes
' visibility and order back through _DisplayIndexSet, putting Nested first and False last. Filter
' and search clicks store their values in stPrivate and set the async search flags. Column adds
' and layout edits set stPrivate.FreezeSaveView while they run and put back the earlier value
' afterwards.
Imports WelsaLio_GP._Misc
Imports WelsaLio_GP._Date.modDate
Imports WelsaLio_GP._Time.modTime
Imports ElreFen._Forms

Namespace _Grid
    Partial Public Class DataGridView_List
        Inherits System.Windows.Forms.DataGridView
        Implements IDisposable

        ''' <summary>
        ''' Returns the new column's base-grid index, or -1 if the outer Try fails. On an empty grid
        ''' the first ordinary column recurses twice, once to add the False column and once for the
        ''' Nested column. Those inner calls skip the branches that would recurse again, so False
        ''' lands at 0, Nested at 1 and the requested column at 2.
        ''' </summary>
        Private Function _Execute_ColumnAdd(ByVal FieldName As String, ByVal HeaderText As String, ByVal Width As Integer, ByVal Visible As Boolean, ByVal FormatDetail As EnumFormatDetail, ByVal Format As String, ByVal TimeFormat As EnumTimeFormat, ByVal WithoutMilliseconds As Boolean, ByVal DeleteZeroUnnecessary As Boolean, ByVal Alignment As System.Windows.Forms.DataGridViewContentAlignment, ByVal ColumnType As EnumGridColumnType, ByVal ShowOrder As Boolean, ByVal KeepAtLeastZeroMinute As Boolean, ByVal LayoutImage As System.Windows.Forms.ImageLayout) As Integer
            Dim i As Integer = -1
            Dim iFalse As Integer = -1
            Dim iNested As Integer = -1
            Dim iIndex As Integer = -1
            Dim ColumnLayout As Object = Nothing
            Dim _S_GridColumn As S_GridColumn
            Dim FreezeSaveView_ As Boolean
            Dim _CItem As CItem

            _S_GridColumn = Nothing

            ' Each level of the recursion saves the flag it found and restores it in Finally, so
            ' the outermost call hands back the caller's state.
            FreezeSaveView_ = stPrivate.FreezeSaveView
            stPrivate.FreezeSaveView = True

            Try
                If ColumnType <> EnumGridColumnType.False Then
                    iFalse = _ColumnIndexFromFieldname(stPrivate.oFalseColumn.Name)
                    If iFalse < 0 Then
                        ' The False column is as wide as the grid, hidden and, like Nested, never
                        ' sortable; an error here leaves iFalse at -1 and the add carries on.
                        iFalse = _Execute_ColumnAdd(stPrivate.oFalseColumn.Name, "", MyBase.Width, False, EnumFormatDetail.None, "", CType(0, EnumTimeFormat), False, False, System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft, EnumGridColumnType.False, False, False, LayoutImage)
                    End If

                    If ColumnType <> EnumGridColumnType.Nested Then
                        iNested = _ColumnIndexFromFieldname(stNested.ColumnName)
                        If iNested < 0 Then
                            ' The Nested column is visible only when a nested row control is set;
                            ' its width comes from stNested.ColumnWidth.
                            Dim Visible_ As Boolean = False
                            If _NestedRowControl IsNot Nothing Then
                                Visible_ = True
                            End If
                            iNested = _Execute_ColumnAdd(stNested.ColumnName, "", stNested.ColumnWidth, Visible_, EnumFormatDetail.Image, "", CType(0, EnumTimeFormat), False, False, System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter, EnumGridColumnType.Nested, False, False, System.Windows.Forms.ImageLayout.None)

                            Try
                                ' Three value items map a cell value to an icon: Nothing and False
                                ' show the expand image, True shows the collapse image; a failure
                                ' here is swallowed, and the column stays added without items.
                                With Me(iNested)
                                    .Clear()
                                    _CItem = New CItem(Nothing, My.Resources.expand_large_silver)
                                    .Add(_CItem)
                                    _CItem = New CItem(False, My.Resources.expand_large_silver)
                                    .Add(_CItem)
                                    _CItem = New CItem(True, My.Resources.collapse_large_silver)
                                    .Add(_CItem)
                                    _CItem = Nothing
                                End With
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If

                ' ColumnType goes ByRef and may come back as ComboBox, CheckBox or Image, and the
                ' header alignment may change, so Type and Alignment below can differ from the
                ' arguments. Example: FormatDetail None on a Boolean data-source field with
                ' MiddleLeft is stored as CheckBox with MiddleCenter.
                Call _ColumnCreate(FieldName, FormatDetail, Alignment, ColumnType, ColumnLayout, LayoutImage)
                _S_GridColumn.Width = Width
                _S_GridColumn.Type = ColumnType
                _S_GridColumn.FieldName = FieldName
                _S_GridColumn.Visible = Visible
                _S_GridColumn.HeaderText = HeaderText
                _S_GridColumn.bShowOrder = ShowOrder
                _S_GridColumn.FormatDetail = FormatDetail
                _S_GridColumn.WithoutMilliseconds = WithoutMilliseconds
                _S_GridColumn.DeleteZeroUnnecessary = DeleteZeroUnnecessary
                _S_GridColumn.KeepAtLeastZeroMinute = KeepAtLeastZeroMinute
                ' Every column gets its own empty value-item list; the Nested column's items are
                ' filled after its own add returns.
                _S_GridColumn.ValueItems = New List(Of CItem)
                _S_GridColumn.Format = Format
                _S_GridColumn.TimeFormat = TimeFormat
                ' ColumnLayout is a late-bound Object, so members are resolved at run time on
                ' whichever column class _ColumnCreate built.
                _S_GridColumn.Alignment = CType(ColumnLayout.HeaderCell.Style.Alignment, System.Windows.Forms.DataGridViewContentAlignment)

                ' The entry is appended to oColumns before the grid column is added.
                oColumns.Add(_S_GridColumn)

                Try
                    With ColumnLayout
                        .Width = Width
                        .HeaderText = HeaderText
                        .Visible = Visible
                    End With

                    MyBase.Columns.Add(CType(ColumnLayout, System.Windows.Forms.DataGridViewColumn))
                    ' The grid index is taken from the oColumns count, which relies on every
                    ' earlier entry also having reached the grid.
                    iIndex = oColumns.Count - 1
                    MyBase.Columns.Item(iIndex).Visible = Visible
                    ' With sorting disabled on the grid, each new column is made NotSortable.
                    If _SortEnable = False Then
                        MyBase.Columns.Item(iIndex).SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
                    End If
                    Select Case ColumnType
                        Case EnumGridColumnType.False, EnumGridColumnType.Nested
                            MyBase.Columns.Item(iIndex).Resizable = Windows.Forms.DataGridViewTriState.NotSet
                            MyBase.Columns.Item(iIndex).SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
                    End Select
                    ' A new column always goes to the end of the display order.
                    MyBase.Columns.Item(iIndex).DisplayIndex = oColumns.Count - 1
                Catch ex As Exception
                End Try
                ' Called with bForce False, so the button refresh stays throttled.
                If _Activate = True Then
                    _ShowHideButton(False)
                End If
                i = iIndex
            Catch
            Finally
                stPrivate.FreezeSaveView = FreezeSaveView_

                ' Only a column that never reached the grid is disposed; the grid owns the others.
                If ColumnLayout IsNot Nothing Then
                    If ColumnLayout.DataGridView Is Nothing Then ColumnLayout.Dispose()
                    ColumnLayout = Nothing
                End If
                _CItem = Nothing
            End Try

            ' Stays -1 when an exception skipped the assignment of iIndex to i.
            Return (i)
        End Function

        ''' <summary>
        ''' Copies the sort column indices from stPrivate.oSort into vArray; if that throws, vArray
        ''' keeps whatever the caller passed.
        ''' </summary>
        Public Sub _ColumnIndexSorted(ByRef vArray() As Integer)
            Try
                vArray = stPrivate.oSort.oColumnIndex.ToArray()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Refreshes the column-layout and view buttons. Unless bForce is set, it runs at most once
        ''' per 2000 ms, measured from oView.dLastCheck. bRunning_ShowHideButton blocks reentrant
        ''' runs, and the Catch clears it so an exception cannot leave it set.
        ''' </summary>
        Private Sub _ShowHideButton(ByVal bForce As Boolean)
            Dim iIndex As Integer
            Dim bButtonView As Boolean
            Dim bButtonColumnLayout As Boolean

            Try
                If bForce = True OrElse _ElapsedMilliseconds(stPrivate.oView.dLastCheck) >= 2000 Then
                    With stPrivate
                        If .bRunning_ShowHideButton = False Then
                            .bRunning_ShowHideButton = True
                            ' A grid with an empty Name changes nothing and leaves dLastCheck
                            ' alone, so the next call checks again at once.
                            If Not String.IsNullOrEmpty(Me.Name) Then
                                bButtonColumnLayout = False
                                ' The layout button shows only when users may reorder columns and
                                ' at least one column has bShowOrder set.
                                If AllowUserToOrderColumns = True Then
                                    iIndex = oColumns.FindIndex(Function(x As S_GridColumn) x.bShowOrder)
                                    If iIndex >= 0 Then
                                        bButtonColumnLayout = True
                                    End If
                                End If

                                ' The event fires only on a change, and the stored flag is updated
                                ' after the event, not before.
                                If .bButtonColumnLayoutVisible <> bButtonColumnLayout Then
                                    RaiseEvent _evButtonColumnLayoutVisible(bButtonColumnLayout)
                                    .bButtonColumnLayoutVisible = bButtonColumnLayout
                                End If
                                bButtonView = _ViewEnable
                                If .bButtonViewVisible <> bButtonView Then
                                    RaiseEvent _evButtonViewVisible(bButtonView)
                                    .bButtonViewVisible = bButtonView
                                End If
                                _PanelButtonShowHide()
                                .oView.dLastCheck = Date.UtcNow
                            End If
                            .bRunning_ShowHideButton = False
                        End If
                    End With
                End If
            Catch
                stPrivate.bRunning_ShowHideButton = False
            End Try
        End Sub

        ''' <summary>
        ''' Opens the layout dialog with one element per column; on a True result it applies
        ''' visibility and order, then writes the last view file.
        ''' </summary>
        Public Sub _btnColumnLayout_Click(ByVal sender As Object)
            Dim iIndex As Integer
            Dim i As Integer
            Dim a As Integer
            Dim ColumnLayoutOptions As New ElementShowHideOrder
            ' The array is sized by grid columns, yet oColumns is read with the same index, so the
            ' two lists must have equal length.
            Dim aELement(Me.Columns.Count - 1) As ElementShowHideOrder.S_Element
            Dim oElementComparer As New ElementComparer
            Dim oLayoutELementOrderComparer As New LayoutELementOrderComparer
            Dim FreezeSaveView_ As Boolean
            Try
                With Me
                    For a = 0 To aELement.Count - 1
                        ' a is the oColumns position, and the mapped iIndex is the grid column
                        ' whose DisplayIndex, Visible and Name are read.
                        iIndex = _ColumnIndexFromArrayIndex(a)
                        With aELement(a)
                            .bEnabled = Me.oColumns.Item(a).bShowOrder
                            .DisplayIndex = Me.Columns.Item(iIndex).DisplayIndex
                            .Title = Me.oColumns.Item(a).HeaderText
                            .bVisible = Me.Columns.Item(iIndex).Visible
                            .ColumnNumber = a
                            .ColumnName = Me.Columns.Item(iIndex).Name
                        End With
                    Next a

                    Try
                        ' If the sort throws, the elements stay in oColumns order.
                        Array.Sort(aELement, oElementComparer)
                    Catch ex As Exception
                    End Try

                    ' Each caption uses its oText entry and falls back to English when empty; the
                    ' title appends oView.Used. The dialog edits the elements in place and returns
                    ' True to apply them.
                    If ColumnLayoutOptions._Show((If(String.IsNullOrEmpty(Me.oText.Item(EnumGridText.View)) = True, "View", Me.oText.Item(EnumGridText.View)) & " " & stPrivate.oView.Used), If(String.IsNullOrEmpty(Me.oText.Item(EnumGridText.View_Button_Save)) = True, "Save", Me.oText.Item(EnumGridText.View_Button_Save)), If(String.IsNullOrEmpty(Me.oText.Item(EnumGridText.View_Button_Cancel)) = True, "Cancel", Me.oText.Item(EnumGridText.View_Button_Cancel)), If(String.IsNullOrEmpty(Me.oText.Item(EnumGridText.Column_Show)) = True, "Show", Me.oText.Item(EnumGridText.Column_Show)), If(String.IsNullOrEmpty(Me.oText.Item(EnumGridText.Column_Hide)) = True, "Hide", Me.oText.Item(EnumGridText.Column_Hide)), aELement) = True Then

                        Try
                            Array.Sort(aELement, oLayoutELementOrderComparer)
                        Catch ex As Exception
                        End Try

                        FreezeSaveView_ = stPrivate.FreezeSaveView
                        ' Saving is frozen while many Visible and DisplayIndex changes run, and
                        ' the earlier value is restored afterwards.
                        stPrivate.FreezeSaveView = True
                        ' Two passes, because each DisplayIndex change shifts other columns:
                        ' positions set early in the first pass can be moved by later ones, and
                        ' the second pass sets them again.
                        For a = 1 To 2
                            For i = 0 To aELement.Count - 1
                                Select Case Me.oColumns.Item(aELement(i).ColumnNumber).Type
                                    ' The helper columns are left to the loop below.
                                    Case EnumGridColumnType.False, EnumGridColumnType.Nested
                                        ' Not concerned
                                    Case Else
                                        iIndex = _ColumnIndexFromFieldname(aELement(i).ColumnName)
                                        If iIndex >= 0 Then
                                            With Me.Columns.Item(iIndex)
                                                .Visible = aELement(i).bVisible
                                                _DisplayIndexSet(Me.Columns.Item(iIndex), aELement(i).DisplayIndex)
                                            End With
                                        End If
                                End Select
                            Next i
                        Next a

                        ' After the ordinary columns, False is sent to the last display position
                        ' and Nested to position 0, which pushes every other column one place
                        ' right.
                        For i = 0 To aELement.Count - 1
                            Select Case Me.oColumns.Item(aELement(i).ColumnNumber).Type
                                Case EnumGridColumnType.False
                                    iIndex = _ColumnIndexFromFieldname(aELement(i).ColumnName)
                                    With Me.Columns.Item(iIndex)
                                        .Visible = aELement(i).bVisible
                                        _DisplayIndexSet(Me.Columns.Item(iIndex), Me.Columns.Count - 1)
                                    End With
                                Case EnumGridColumnType.Nested
                                    iIndex = _ColumnIndexFromFieldname(aELement(i).ColumnName)
                                    With Me.Columns.Item(iIndex)
                                        .Visible = aELement(i).bVisible
                                        _DisplayIndexSet(Me.Columns.Item(iIndex), 0)
                                    End With
                            End Select
                        Next i
                        stPrivate.FreezeSaveView = FreezeSaveView_

                        ' The view file is written only if the caller was not already freezing
                        ' saves and a last-file name is set.
                        If stPrivate.FreezeSaveView = False Then
                            If Not String.IsNullOrEmpty(Me._ViewLastFile) Then
                                Call Me._Perform_SaveLastFile()
                            End If
                        End If
                    End If
                End With
            Catch
            Finally
                aELement = Nothing
                oElementComparer = Nothing
                oLayoutELementOrderComparer = Nothing
                ColumnLayoutOptions = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Picks the column class from FormatDetail and writes the matching type back through
        ''' ColumnType. Date gives a CalendarColumn with the type unchanged, and Image keeps Nested
        ''' when it was passed. Other formats ask the data source table: a Boolean field becomes a
        ''' check box, anything else a text box, including a missing source, an unknown field or a
        ''' lookup error.
        ''' </summary>
        Private Sub _ColumnCreate(ByVal FieldName As String, ByVal FormatDetail As EnumFormatDetail, ByVal Alignment As System.Windows.Forms.DataGridViewContentAlignment, ByRef ColumnType As EnumGridColumnType, ByRef oColumnLayout As Object, ByVal LayoutImage As System.Windows.Forms.ImageLayout)
            Dim dtTarget As DataTable
            Dim bBoolean As Boolean
            Dim iIndex As Integer
            Dim TypeCode As System.TypeCode
            dtTarget = Nothing
            bBoolean = False

            Select Case FormatDetail
                Case EnumFormatDetail.ComboBox
                    oColumnLayout = New System.Windows.Forms.DataGridViewComboBoxColumn
                    ColumnType = EnumGridColumnType.ComboBox
                Case EnumFormatDetail.CheckBox
                    oColumnLayout = New System.Windows.Forms.DataGridViewCheckBoxColumn
                    ColumnType = EnumGridColumnType.CheckBox
                Case EnumFormatDetail.Image
                    oColumnLayout = New System.Windows.Forms.DataGridViewImageColumn
                    If ColumnType <> EnumGridColumnType.Nested Then
                        ColumnType = EnumGridColumnType.Image
                    End If
                Case EnumFormatDetail.Date
                    oColumnLayout = New _CalendarGridView.CalendarColumn
                Case Else
                    Try
                        If _DataSource IsNot Nothing Then
                            dtTarget = _DataSource.table
                            ' DataColumnCollection.IndexOf gives -1 for an absent name, which
                            ' leaves bBoolean False.
                            iIndex = dtTarget.Columns.IndexOf(FieldName)
                            If iIndex >= 0 Then
                                TypeCode = System.Type.GetTypeCode(dtTarget.Columns.Item(iIndex).DataType)
                                Select Case TypeCode
                                    Case System.TypeCode.Boolean
                                        bBoolean = True
                                End Select
                            End If
                            dtTarget = Nothing
                        End If
                    Catch ex As Exception
                    End Try

                    If bBoolean = False Then
                        oColumnLayout = New System.Windows.Forms.DataGridViewTextBoxColumn
                    Else
                        oColumnLayout = New System.Windows.Forms.DataGridViewCheckBoxColumn
                        ' Only the default MiddleLeft is centred for check boxes; any other
                        ' requested alignment is kept.
                        If Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft Then
                            Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
                        End If
                        ColumnType = EnumGridColumnType.CheckBox
                    End If
            End Select

            With oColumnLayout
                ' The field name serves as both the binding property and the column's Name.
                .DataPropertyName = FieldName
                Select Case ColumnType
                    Case EnumGridColumnType.Image, EnumGridColumnType.Nested
                        .ImageLayout = LayoutImage
                        ' A null image cell then draws nothing instead of the image column's
                        ' default placeholder.
                        .DefaultCellStyle.NullValue = Nothing
                End Select
                .Name = FieldName
                ' With AutoSizeMode None, the Width the caller sets later is kept.
                .AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
                .HeaderCell.Style.Alignment = Alignment
                .DefaultCellStyle.Alignment = Alignment
            End With

            dtTarget = Nothing
        End Sub

        ''' <summary>
        ''' Stores a user filter and ties it to the first sort column; it runs when bForce is set or
        ''' the value differs from stPrivate.SqlFilterUser.
        ''' </summary>
        Public Sub _btnFilter_Click(ByVal sFilterValue As String, ByVal bForce As Boolean)
            Dim a As Integer
            Dim sSort As String
            Dim FieldFilterUser_ As String
            Dim aColumn() As S_GridColumn = {}
            Dim aSort() As String = {}
            Dim aColumnDef() As String = {}

            Try
                If bForce = True OrElse stPrivate.SqlFilterUser.CompareTo(sFilterValue) <> 0 Then
                    FieldFilterUser_ = ""
                    If Not String.IsNullOrEmpty(sFilterValue) Then
                        ' Example: _Sort "name DESC, Id" splits to "name DESC", then to "name"; it
                        ' matches a column "Name" case-insensitively, and the column's own
                        ' spelling "Name" is stored.
                        sSort = _Sort
                        If Not String.IsNullOrEmpty(sSort) Then
                            aSort = sSort.Split(","c)
                            aColumnDef = Split(aSort(0), " ", 2)
                            aColumn = _Column()

                            For a = 0 To aColumn.Length - 1
                                If aColumn(a).FieldName.ToUpper = aColumnDef(0).ToUpper Then
                                    FieldFilterUser_ = aColumn(a).FieldName
                                    Exit For
                                End If
                            Next a
                        End If
                    End If
                    ' An empty filter, an empty sort or no matching column stores an empty
                    ' FieldFilterUser.
                    stPrivate.FieldFilterUser = FieldFilterUser_

                    ' The search is re-run with the current search text when a field was found or
                    ' the filter text changed.
                    If Not String.IsNullOrEmpty(stPrivate.FieldFilterUser) OrElse stPrivate.SqlFilterUser <> sFilterValue Then
                        stPrivate.SqlFilterUser = sFilterValue
                        Call _btnSearch_Click(Nothing, stPrivate.oSearch.Text)
                    End If
                End If

            Catch
            Finally
                aColumn = Nothing
                aSort = Nothing
                aColumnDef = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Acts only while active and enabled: it sets bAbort first, then stores the text in
        ''' oSearch, then sets bSearch and bEnabled; otherwise nothing happens.
        ''' </summary>
        Public Sub _btnSearch_Click(ByVal sender As Object, ByVal sValueToFind As String)
            Try
                If _Activate = True AndAlso Me.Enabled = True Then
                    stPrivate.oAsyncSearch.bAbort = True
                    stPrivate.oSearch.Text = sValueToFind
                    stPrivate.oAsyncSearch.bSearch = True
                    stPrivate.oAsyncSearch.bEnabled = True
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Sets a column's DisplayIndex moving the others aside. Mono only sorts the columns by the
        ''' new value, so a tie with the column already there can leave it one place off: then the
        ''' columns from there on are sent past the last one, one by one, in the wanted order.
        ''' </summary>
        Friend Shared Sub _DisplayIndexSet(ByVal oColumn As DataGridViewColumn, ByVal iIndex As Integer)
            oColumn.DisplayIndex = iIndex
            If oColumn.DisplayIndex <> iIndex Then
                ' The other columns are listed in their current display order, and the moved
                ' column is inserted at the wanted place.
                Dim oOrder As List(Of DataGridViewColumn) = oColumn.DataGridView.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c IsNot oColumn).OrderBy(Function(c) c.DisplayIndex).ToList()
                oOrder.Insert(iIndex, oColumn)
                ' Example: A to E at 0 to 4, and E asked for 2 lands at 3. oOrder becomes
                ' A,B,E,C,D; skipping one leaves B,E,C,D, and each is sent to the end in turn, so
                ' the result is A,B,E,C,D with E at 2.
                For Each oAfter As DataGridViewColumn In oOrder.Skip(Math.Max(0, iIndex - 1))
                    oAfter.DisplayIndex = oOrder.Count
                Next
            End If
        End Sub

    End Class
End Namespace
