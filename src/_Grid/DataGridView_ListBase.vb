' Extends the Windows Forms DataGridView into a read-only, full-row-select list whose rows all
' keep one height, bound late to a DataView-style data source. Row helpers add, delete and look up
' rows through that source's table, and the cell get/set pair saves and restores the current row,
' column and scroll position. Mouse, keyboard and drag events are turned into the class's own
' copy, paste, cut, delete, drag and drop events. During a drop a 200 ms timer polls the mouse to
' raise _evDropMouseMove and to scroll near the edges, stopping once the drop flag clears. Column
' width, order and visibility, plus the row height, are saved to and loaded from an XML view file
' through CConfig.
Imports System.ComponentModel
Imports WelsaLio_GP._Config
Imports WelsaLio_GP._Folder
Imports WelsaLio_GP._File
Imports System.Threading

Namespace _Grid
''' <summary>
''' Drag, drop and row-height state is kept in the single stPrivate structure, shared by the event
''' handlers, the timer and the public helpers.
''' </summary>
Public Class DataGridView_ListBase
  Inherits DataGridView
  Implements IDisposable

  'DISPOSE -----------------------------------------------------------------------------------------------------------------------------
  Private disposed As Boolean = False

  ''' <summary>
  ''' Runs the full disposal path once, then removes the object from finalization because its
  ''' cleanup has already run.
  ''' </summary>
  Public Overloads Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
  ''' <summary>
  ''' Repeated calls do nothing after the first because of the disposed flag, and any exception from
  ''' the base disposal is swallowed.
  ''' </summary>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposed Then
      If disposing Then
      End If
      ' The flag is set before Local_Finalize, so that handlers such as LostFocus and the mouse
      ' handlers, which test disposed, ignore events raised while the control is being torn down.
      Me.disposed = True
      Local_Finalize()
      Try
        MyBase.Dispose(disposing)
      Catch ex As Exception
      End Try
    End If
  End Sub


  'CONTROL: DataGridView_ListBase
  'IMPLEMENTED IN CLASS: Ridefinito il metodo RowTemplate.Height in modo tale che mantenga in tutte le righe la stessa altezza.
  '


  'EVENT DEFINITION --------------------------------------------------------------------------------------------------------------------
  '--- Copy
  Public Event _evCopy()
  '--- Paste
  Public Event _evPaste()
  '--- Delete
  Public Event _evDelete()
  '--- Cut
  Public Event _evCut()
  '--- Drag
  Public Event _evDrag(ByVal sender As Object, ByVal e As MouseEventArgs, ByVal iRow As Integer, ByVal iCol As Integer, ByRef bStarted As Boolean)
  '--- Drop internal (solo durante il drag and drop)
  Public Event _evDropMouseMove(ByVal sender As Object, ByVal x As Integer, ByVal y As Integer, ByVal iRow As Integer, ByVal iCol As Integer)
  '--- Drop
  Public Event _evDragDrop(ByVal sender As Object, ByVal iRow As Integer, ByVal iCol As Integer, ByVal bFirstRow As Boolean)
  '--- Drop end (inclueso il caso in cui si esce con il mouse fuori dalla durante il movimento del drag and drop)
  Public Event _evDropEnd()
  '--- Cursor
  Public Event _evCursor(ByVal sender As Object)
  '--- Refresh Done
  Public Event _evRefreshDone(ByVal sender As Object)

  'EXTERNAL VARIABLE & OBJECT DEFINITION -----------------------------------------------------------------------------------------------

  '--- Timer che gestisce gli eventi da eseguire nella sub Perform_Timer
  Private WithEvents tmrMain As System.Windows.Forms.Timer

  '--- Thread Drop Internal
  Private thrDropInternal As Thread = Nothing

  <Browsable(True), _
                Description("Indica la colonna da usare per mantenere selezionata la riga corretta dopo un operazione di sort")> _
  Public Property AfterSortingReferenceCol As String = ""

  '--- Classe attivata
  <Browsable(False), _
                Description("Attiva classe")> _
  Public Property _Activate As Boolean = False

  '--- Classe abilita da tastiera
  <Browsable(False), _
                Description("Abilita operazioni da tastiera")> _
  Public Property _EnableFromKeyboard As Boolean = False

  '--- Gestione del timer con esecuzione dell'evento _evDropMouseMove esternamente 
  <Description("Gestione timer esterna"), _
                DefaultValue(False)> _
  Public Property _ExternalTimer As Boolean = False

  '--- Gestione della drag
  <Description("Attiva/Disattiva Drag"), _
                DefaultValue(False)> _
  Public Property _AllowDrag As Boolean = False

  ''' <summary>
  ''' Wraps the control's own AllowDrop, so turning drop on here also lets the grid receive
  ''' DragEnter, DragOver and DragDrop from the system.
  ''' </summary>
  <Description("Attiva/Disattiva Drop"), _
                DefaultValue(False)> _
  Public Property _AllowDrop() As Boolean
    Get
      Return Me.AllowDrop
    End Get
    Set(ByVal value As Boolean)
      Me.AllowDrop = value
    End Set
  End Property

  <Description("Millisecondi di attesa prima di scatenare evento Drag"), _
                DefaultValue(False)> _
  Public Property _DragWait As Long = 200

  ''' <summary>
  ''' Shared by the drag handlers, the timer tick and Local_Finalize; the timer keeps running only
  ''' while this reads True.
  ''' </summary>
  Private Property _DropStarted() As Boolean
    Get
      Return stPrivate.bDropStarted
    End Get
    Set(ByVal value As Boolean)
      Try
        stPrivate.bDropStarted = value
      Catch ex As Exception
      End Try
    End Set
  End Property

  <Browsable(False), Description("Altezza totale controllo")> _
  Public Property _TotalHeight As Integer
    Get
      Return Me.Height
    End Get
    Set(ByVal Value As Integer)
      If Me.Height <> Value Then
        Me.Height = Value
      End If
    End Set
  End Property


  'COSTRUTTORE -------------------------------------------------------------------------------------------------------------------------
  Public Sub New()
    Try
      ' The timer is created but left disabled; it is enabled only when a drag or drop begins, and
      ' its 200 ms interval sets how often the drop position is polled and the list auto-scrolls.
      tmrMain = New System.Windows.Forms.Timer
      tmrMain.Interval = 200
    Catch ex As Exception
    End Try

    ' Each setting is plain configuration; one failing setting ends the block silently, leaving
    ' the remaining defaults untouched.
    Try
      '--- Definisce la visualizzazione "Fast display"
      Me.DoubleBuffered = True

      '--- Abilita lo spostamento con il tasto TAB
      Me.StandardTab = True

      '--- Elimina tutte le colonne della classe
      Me.Columns.Clear()

      '--- Disabilita la visualizzazione di "error icons" nelle righe ed elimina la possibilità di visualizzare i tooltips delle colonne
      Me.ShowRowErrors = False
      Me.ShowCellErrors = False
      Me.ShowEditingIcon = False
      Me.ShowCellToolTips = False
      Me.AllowDrop = False

      '--- Grid in sola lettura
      Me.ReadOnly = True
      '--- Gestisce multilinea 
      Me.MultiSelect = True
      '--- Non genera automaticamente colonne
      Me.AutoGenerateColumns = False
      '--- Non permette di aggiungere righe dalla Grid (gestito dinamicamente)
      Me.AllowUserToAddRows = False
      '--- Non permette di eliminare righe dalla Grid (gestito dinamicamente)
      Me.AllowUserToDeleteRows = False
      '--- Gestisce rilascio colonne (dinamico)
      Me.AllowUserToOrderColumns = True
      '--- Necessario per gestire l'altezza delle righe
      Me.AllowUserToResizeRows = False
      Me.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing

      '--- Sfumature di colore durante le selezioni
      Me.DefaultCellStyle.SelectionBackColor = Color.LightBlue
      Me.DefaultCellStyle.SelectionForeColor = Color.Black
      Me.RowsDefaultCellStyle.SelectionBackColor = Color.LightBlue
      Me.RowsDefaultCellStyle.SelectionForeColor = Color.Black
      Me.AlternatingRowsDefaultCellStyle.BackColor = Color.LightYellow

      '--- Selezione righe intere
      Me.SelectionMode = DataGridViewSelectionMode.FullRowSelect
      '--- Larghezza icona di Edit della riga
      Me.RowHeadersWidth = 21
      '--- Colore dell'intestazione
      Me.EnableHeadersVisualStyles = False
      Me.ColumnHeadersDefaultCellStyle.BackColor = Color.LightGray
      Me.RowHeadersDefaultCellStyle.BackColor = Color.LightGray
    Catch ex As Exception
    End Try
  End Sub
  ''' <summary>
  ''' Clears the drag and drop flags before stopping the timer, so a tick that is still queued finds
  ''' no drop active and does nothing.
  ''' </summary>
  Private Sub Local_Finalize()
    '--- Rende non più utilizzabile correttamente la classe
    _Activate = False

    '--- Condizioni da rispettare il prima possibile (==> prima di return)
    stPrivate.bExit = True
    stPrivate.bDragStarted = False
    _DropStarted = False
    '--- Ferma il Gestore gestione Lost Focus sistemazione
    _TimerStop_DropInternal()

    '--- Disabilita il timer principale
    Try
      ' The timer reference is cleared after disposal, so later calls to _TimerStart_DropInternal
      ' fall into their Try and do nothing.
      tmrMain.Enabled = False
      tmrMain.Dispose()
      tmrMain = Nothing
    Catch ex As Exception
    End Try

    '--- Rimuove il precedente datasource
    Try
      ' DataSource is reached late-bound and is expected to expose Dispose; the grid's binding is
      ' cleared after the source is disposed, and the columns are removed last.
      If Me.DataSource IsNot Nothing Then
        Me.DataSource.Dispose()
        Me.DataSource = Nothing
      End If
      Call _ColumnClear()
    Catch ex As Exception
    End Try
  End Sub


  'PROPERTIES - METHODS ----------------------------------------------------------------------------------------------------------------
  Public Sub _RefreshLayout()
    ' Detaches the grid from its parent and attaches it again, which makes the parent lay it out
    ' again; _evRefreshDone is raised from inside _Thread_Object_Set.
    _Execute_RefreshLayout(True)
  End Sub
  ''' <summary>
  ''' Only repaints the grid in place, without touching the parent; _evRefreshDone is raised at the
  ''' end of _Execute_RefreshLayout.
  ''' </summary>
  Public Sub _RefreshLayout_Invalidate()
    _Execute_RefreshLayout(False)
  End Sub
  ''' <summary>
  ''' Matches the signature of _Thread_Object_Set so that the method can call itself back through
  ''' Invoke on the thread that owns the control.
  ''' </summary>
  Private Delegate Sub Delegate_Thread_Object_Set(ByVal Obj As Object, ByVal What As EnumThreadOperation, ByVal vValue() As Object)
  Private Enum EnumThreadOperation
    Visible
    Parent
  End Enum
  ''' <summary>
  ''' Obj and its members are reached late-bound, so any control with Visible, Parent and
  ''' ResumeLayout can be passed; vValue(0) holds the new value.
  ''' </summary>
  Private Sub _Thread_Object_Set(ByVal Obj As Object, ByVal What As EnumThreadOperation, ByVal ParamArray vValue() As Object)
    Dim oDelegate As Delegate_Thread_Object_Set = Nothing

    If Me.InvokeRequired Then
      oDelegate = AddressOf _Thread_Object_Set
      ' Invoke blocks until the call has run on the UI thread; the ParamArray is passed on as an
      ' array, so the second call receives the same vValue.
      Me.Invoke(oDelegate, New Object() {Obj, What, vValue})
    Else
      Try
        Select Case What
          Case EnumThreadOperation.Visible
            ' vValue(0) is converted to Boolean by the late-bound assignment.
            Obj.Visible = vValue(0)
          Case EnumThreadOperation.Parent
            ' The parent is cleared and set again as separate steps, so a failure in one does not
            ' skip the other. The control goes back to its place among the parent's controls, so
            ' the z-order and docking order stay as they were.
            Dim iIndex As Integer = -1
            Try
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
              ' Pairs with the SuspendLayout done in _Execute_RefreshLayout before the Parent
              ' operation was requested.
              Obj.ResumeLayout()
            Catch ex As Exception
            End Try
            ' Raised here rather than in _Execute_RefreshLayout, so listeners learn of the refresh
            ' only after the grid is back in its parent.
            RaiseEvent _evRefreshDone(Me)
        End Select
      Catch ex As Exception
      End Try
    End If

    oDelegate = Nothing
  End Sub
  Private Sub _Execute_RefreshLayout(ByVal bParent As Boolean)
    '--- Sistemazione layout
    Try
      ' The matching ResumeLayout comes either from the Parent operation or from the branch below,
      ' so each path resumes layout exactly once.
      Me.SuspendLayout()
    Catch ex As Exception
    End Try

    '--- Aggiornamento parent
    Try
      If bParent Then
        Call _Thread_Object_Set(Me, EnumThreadOperation.Parent, Me.Parent)
      Else
        Me.Invalidate()
        Me.Refresh()
      End If
    Catch ex As Exception
    End Try

    Try
      ' Only the repaint path resumes layout and raises the event here; the parent path has
      ' already done both.
      If Not bParent Then
        '--- Sistemazione layout
        Try
          Me.ResumeLayout()
        Catch ex As Exception
        End Try
        RaiseEvent _evRefreshDone(Me)
      End If
    Catch ex As Exception
    End Try
  End Sub

  '--- Aggiunge una riga vuota alla tabella associata al datasource
  Public Function _RowAdd(ByVal oField As List(Of String), ByVal oValue As List(Of Object)) As DataRow
    ' oField and oValue are parallel lists: the value at each index is written to the column named
    ' at the same index, so oValue must hold at least as many items as oField. DataSource is used
    ' late-bound and must offer AddNew, Count and a Table, as a DataView does.
    Dim dViewRow As DataRowView = Nothing
    Dim dRow As DataRow = Nothing
    Dim iField As Integer

    '--- Aggiunge la nuova riga
    Try
      '--- Aggiungi una riga vuota
      dViewRow = DataSource.AddNew
      '--- Aggiorna i campi delle note se valorizzate
      For iField = 0 To oField.Count - 1
        ' A name that the view's table lacks, or a value of the wrong type, throws here and sends
        ' control to the Catch, where the pending row is cancelled and Nothing is returned.
        dViewRow(oField.Item(iField)) = oValue.Item(iField)
      Next
      '--- Conferma riga aggiunta
      dViewRow.EndEdit()
      ' Mono's DataView tells the grid of the new row at AddNew and again at EndEdit: the grid is
      ' laid on the view again so that it holds each row once.
      If Rows.Count > DataSource.Count Then CType(BindingContext(DataSource), CurrencyManager).Refresh()

      '--- Restituisce la riga creata
      dRow = dViewRow.Row
    Catch ex As Exception
      ' The pending row of AddNew is dropped, or the next EndEdit would commit it too.
      If dViewRow IsNot Nothing Then dViewRow.CancelEdit()
      dRow = Nothing
    End Try

    '--- Object release
    dViewRow = Nothing

    '--- Exit point
    Return dRow
  End Function
  ''' <summary>
  ''' Passes two empty lists, so the row is added with every column at its default value.
  ''' </summary>
  Public Function _RowAdd() As DataRow
    Dim oFields As New List(Of String)
    Dim oValues As New List(Of Object)
    Dim dRow As DataRow

    dRow = _RowAdd(oFields, oValues)

    oFields.Clear()
    oValues.Clear()

    oFields = Nothing
    oValues = Nothing

    '--- Exit point
    Return dRow
  End Function
  ''' <summary>
  ''' With an empty or null field name the lists stay empty and a blank row is added; otherwise that
  ''' one column receives lValue.
  ''' </summary>
  Public Function _RowAdd(ByVal sField As String, ByVal lValue As Long) As DataRow
    Dim oFields As New List(Of String)
    Dim oValues As New List(Of Object)
    Dim dRow As DataRow

    ' lValue is stored as a boxed Long, so the column must accept a Long value.
    If Not String.IsNullOrEmpty(sField) Then
      oFields.Add(sField)
      oValues.Add(lValue)
    End If
    dRow = _RowAdd(oFields, oValues)

    oFields.Clear()
    oValues.Clear()

    oFields = Nothing
    oValues = Nothing

    '--- Exit point
    Return dRow
  End Function


  'Eliminazione di una riga (precopy)
  Public Function _RowDelete(ByVal dRow As DataRow) As Boolean
    ' Looks the row up in the underlying table, not in the grid, so the index passed on is a table
    ' position that may differ from the grid row number when the view is sorted or filtered.
    Dim iIndex As Long
    Dim bExit As Boolean = False

    Try
      ' A row that does not belong to the table gives -1 and nothing is deleted.
      iIndex = DataSource.Table.Rows.IndexOf(dRow)
      If iIndex >= 0 Then
        bExit = _RowDelete(iIndex)
      End If
    Catch ex As Exception
    End Try

    '--- Exit point
    Return bExit
  End Function

  'Eliminazione record selezionato
  Public Function _RowDelete(Optional ByVal iIndex As Long = -1) As Boolean
    ' iIndex is a position in DataSource.Table.Rows; with no argument it is taken from the current
    ' grid row through _RowIndex, which maps the grid row to that table position.
    Dim iRows As Integer
    Dim bExit As Boolean = False

    '--- tenta di cancellare il record corrente
    If iIndex < 0 Then
      iIndex = _RowIndex()
    End If
    If iIndex >= 0 Then
      Try
        ' Delete marks the DataRow as deleted; the DataView then drops it from the grid.
        DataSource.Table.Rows(iIndex).Delete()

        iRows = Rows.Count
        If iRows > 0 Then
          ' When the deleted row was the last one shown, the selection is moved to the new last
          ' row; for example, with 5 rows left and the current row index 5 or 4, _CellSet(4) is
          ' called.
          If CurrentRow.Index >= iRows - 1 Then
            Call _CellSet(iRows - 1)
          End If
        End If

        bExit = True
      Catch ex As Exception
      End Try
    End If

    '--- exit point
    Return bExit
  End Function

  ''' <summary>
  ''' iRow is a grid row index; with no argument the current row is used. The bound item is expected
  ''' to be a DataRowView, whose Row is returned, and any failure, such as no current row or an
  ''' index out of range, returns Nothing.
  ''' </summary>
  Public Function _Row(Optional ByVal iRow As Long = -1) As DataRow
    Dim dRow As DataRow

    Try
      If iRow >= 0 Then
        dRow = Rows.Item(iRow).DataBoundItem.Row
      Else
        dRow = CurrentRow.DataBoundItem.Row
      End If
    Catch ex As Exception
      dRow = Nothing
    End Try

    '--- Exit point
    Return dRow
  End Function


  '---------------------------------------------------------------------------------------------------------------------------------------
  '--- Visualizza l'elemento corrente
  '-------------------------------------------------------
  Public Function _RowIndex(Optional ByVal iRow As Long = -1) As Long
    ' Maps a grid row, or the current row when iRow is below 0, to its position in
    ' DataSource.Table.Rows; a missing source, row or binding gives -1.
    Dim oTable As Object
    Dim iIndex As Long

    Try
      ' The row collection is held as Object, so IndexOf is resolved late-bound.
      oTable = DataSource.Table.Rows
      Try
        If iRow >= 0 Then
          iIndex = oTable.IndexOf(Rows.Item(iRow).DataBoundItem.Row)
        Else
          iIndex = oTable.IndexOf(CurrentRow.DataBoundItem.Row)
        End If
      Catch ex As Exception
        iIndex = -1
      End Try
      oTable = Nothing
    Catch ex As Exception
      iIndex = -1
    End Try

    '--- exit point
    Return iIndex
  End Function

  ''' <summary>
  ''' Holds a saved scroll position, current row and current column; -1 in FirstDisplayedRow or Cell
  ''' means "leave as it is" when the position is applied.
  ''' </summary>
  Private Structure S_Position
    Dim FirstDisplayedRow As Long
    Dim Row As Long
    Dim Cell As Integer
  End Structure

  ''' <summary>
  ''' Stores the present position in stPrivate.oPosition so that a later _CellSet() with no
  ''' arguments can restore it, for example around a reload of the data.
  ''' </summary>
  Public Sub _CellGet()
    _Execute_CellGet(stPrivate.oPosition)
  End Sub
  ''' <summary>
  ''' The ByRef values go in as defaults and come back with the grid's current values; any value the
  ''' grid cannot supply, for example with no current cell, stays as passed in.
  ''' </summary>
  Public Sub _CellGet(ByRef iFirstDisplayedRow As Integer, ByRef iRow As Integer, ByRef iCell As Integer)
    Dim oPosition As S_Position

    '--- Imposta iRow
    oPosition.FirstDisplayedRow = iFirstDisplayedRow
    oPosition.Row = iRow
    oPosition.Cell = iCell
    Call _Execute_CellGet(oPosition)
    iFirstDisplayedRow = oPosition.FirstDisplayedRow
    iRow = oPosition.Row
    iCell = oPosition.Cell
  End Sub
  ''' <summary>
  ''' Each reading is in its own Try, so a failure in one does not stop the others.
  ''' </summary>
  Private Sub _Execute_CellGet(ByRef oPosition As S_Position)
    Dim iBottom As Long

    '-- Trova l'elemento visualizzato per primo
    Try
      oPosition.FirstDisplayedRow = Me.FirstDisplayedScrollingRowIndex
    Catch ex As Exception
    End Try
    '-- Trova l'elemento corrente della lista
    Try
      If CurrentCell IsNot Nothing Then
        oPosition.Cell = CurrentCell.ColumnIndex
      End If
    Catch ex As Exception
    End Try
    '-- Trova la riga corrente della lista
    Try
      If CurrentRow IsNot Nothing Then
        oPosition.Row = CurrentRow.Index
      End If
    Catch ex As Exception
    End Try
    '-- Posiziona l'elemento selezionato nell'area visibile
    iBottom = 0
    Try
      If HorizontalScrollBar.Visible Then iBottom = HorizontalScrollBar.Height
      iBottom += ColumnHeadersHeight
      ' If the current row lies beyond one screenful below the first shown row, the saved first
      ' row is moved to the current row. For example, with Height 300, header 25, no horizontal
      ' bar and rows of 22, the limit is 275 / 22 + 1 = 13.5, so a gap of 14 rows or more resets
      ' FirstDisplayedRow.
      If oPosition.Row - oPosition.FirstDisplayedRow > (Me.Height - iBottom) / RowTemplate.Height + 1 Then
        oPosition.FirstDisplayedRow = oPosition.Row
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Restores the position saved by the last _CellGet() with no arguments.
  ''' </summary>
  Public Sub _CellSet()
    _Execute_CellSet(stPrivate.oPosition)
  End Sub
  ''' <summary>
  ''' Selects a row while keeping the current column and the current scroll position.
  ''' </summary>
  Public Sub _CellSet(ByVal iRow As Integer)
    Dim oPosition As S_Position

    '--- Imposta iRow
    oPosition.FirstDisplayedRow = -1
    oPosition.Row = iRow
    oPosition.Cell = -1

    Call _Execute_CellSet(oPosition)
  End Sub
  Public Sub _CellSet(ByVal iFirstDisplayedRow As Integer, ByVal iRow As Integer, ByVal iCell As Integer)
    Dim oPosition As S_Position

    '--- Imposta iRow
    oPosition.FirstDisplayedRow = iFirstDisplayedRow
    oPosition.Row = iRow
    oPosition.Cell = iCell

    Call _Execute_CellSet(oPosition)
  End Sub
  ''' <summary>
  ''' A row outside 0 to Rows.Count - 1 leaves the grid unchanged.
  ''' </summary>
  Private Sub _Execute_CellSet(ByVal oPosition As S_Position)
    Dim iCell As Integer

    '--- Imposta elemento iniziale visualizzato
    Try
      If oPosition.Row >= 0 AndAlso oPosition.Row < Rows.Count Then

        '--- Imposta l'elemento selezionato
        If oPosition.Cell = -1 Then
          '--- Verifica eventuale elemento corrente
          Try
            ' Cell -1 means the column already current is kept.
            If Not CurrentCell Is Nothing Then
              oPosition.Cell = CurrentCell.ColumnIndex
            End If
          Catch ex As Exception
          End Try
        End If

        '--- Controllo 
        oPosition.Cell = Math.Min(oPosition.Cell, Me.Columns.Count - 1)
        ' The column is clamped into range; for example, with 5 columns a saved column 9 becomes
        ' 4.
        oPosition.Cell = Math.Max(0, oPosition.Cell)

        '--- Posiziona la prima colonna visible
        For iCell = oPosition.Cell To Columns.Count - 1
          If Columns.Item(iCell).Visible Then Exit For
        Next
        ' When the forward search finds no visible column, the VB For loop leaves iCell at
        ' Columns.Count, and the search turns backwards from the column before the start; if that
        ' also fails, the clamped column is used as it is.
        If iCell >= Columns.Count Then
          For iCell = oPosition.Cell - 1 To 0 Step -1
            If Columns.Item(iCell).Visible Then Exit For
          Next
          If iCell < 0 Then iCell = oPosition.Cell
        End If

        ' The scroll position is set before the current cell, so that setting CurrentCell scrolls
        ' only if the row is still out of view.
        If oPosition.FirstDisplayedRow > -1 Then
          Me.FirstDisplayedScrollingRowIndex = oPosition.FirstDisplayedRow
        End If
        ' Setting CurrentCell on a hidden column would throw, which is why a visible column was
        ' searched for first.
        Me.CurrentCell = Rows.Item(oPosition.Row).Cells.Item(iCell)

        '--- evidenzia la riga
        Rows.Item(oPosition.Row).Selected = True
      End If
    Catch ex As Exception
    End Try
  End Sub


  'LOCAL EVENTS ------------------------------------------------------------------------------------------------------------------------
  Private Sub DataGridView_List_CellMouseDown(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles Me.CellMouseDown
    ' Right-click handling: the clicked row becomes current and selected only if it is neither
    ' current nor selected already, so a right-click inside a multi-row selection keeps that
    ' selection.
    Dim iIndex As Integer
    Dim bValue As Boolean = False

    Select Case e.Button
      Case Windows.Forms.MouseButtons.Right
        '--- Sistema RowIndex con click del tasto destro su una riga non evidenziata
        Try
          ' Clicks on the top-left header corner, where both indexes are -1, are ignored.
          If e.ColumnIndex <> -1 OrElse e.RowIndex <> -1 Then
            '--- imposta la riga attiva con il tasto destro del mouse
            If Not My.Computer.Keyboard.CtrlKeyDown AndAlso Not My.Computer.Keyboard.AltKeyDown AndAlso Not My.Computer.Keyboard.ShiftKeyDown _
               AndAlso (Me.SelectionMode = DataGridViewSelectionMode.FullRowSelect _
                OrElse Me.SelectionMode = DataGridViewSelectionMode.RowHeaderSelect) Then
              ' The column header row (RowIndex -1) is excluded; only data rows can be selected
              ' this way.
              If e.RowIndex >= 0 AndAlso e.RowIndex < Me.Rows.Count Then
                bValue = True
                Try
                  If Not Me.CurrentRow Is Nothing Then
                    If Me.CurrentRow.Index = e.RowIndex Then
                      '--- es.: riga corrente e selezionata ad un clic sul tasto destro
                      bValue = False
                    Else
                      '--- es.: riga già selezionata ad un clic sul tasto destro
                      For iIndex = 0 To Me.SelectedRows.Count - 1
                        If Me.SelectedRows.Item(iIndex).Index = e.RowIndex Then
                          bValue = False
                          Exit For
                        End If
                      Next
                    End If
                  End If
                Catch ex As Exception
                End Try
              End If
            End If
            If bValue Then
              ' This step has its own Try so that a click on the row header, where ColumnIndex is
              ' -1, fails here but still selects the row below.
              Try
                Me.CurrentCell = Rows.Item(e.RowIndex).Cells.Item(e.ColumnIndex)
              Catch ex As Exception
              End Try
              Try
                Me.ClearSelection()
                Me.Rows.Item(e.RowIndex).Selected = True
              Catch ex As Exception
              End Try
            End If
          End If
        Catch ex As Exception
        End Try
    End Select
  End Sub
  ''' <summary>
  ''' Cancels the binding error and stops the grid from showing or throwing it, so a value that
  ''' cannot be shown leaves the cell as it is.
  ''' </summary>
  Private Sub DataGridView_List_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles Me.DataError
    e.Cancel = True
    e.ThrowException = False
  End Sub
  ''' <summary>
  ''' DragEventArgs give screen coordinates, so they are turned into client coordinates before
  ''' hit-testing; MouseUp already has client coordinates and calls _Execute_DragDrop directly.
  ''' </summary>
  Private Sub DataGridView_List_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
    Dim pAbs As Point = New Point(e.X, e.Y)
    Dim pRel As Point = Me.PointToClient(pAbs)

    Call _Execute_DragDrop(sender, pRel.X, pRel.Y)
  End Sub
  ''' <summary>
  ''' Shared by a system drop and by a drop that ends with the mouse button released inside the
  ''' grid. The flags are cleared first, so the timer stops at its next tick and the handlers of the
  ''' events see the drop as finished.
  ''' </summary>
  Private Sub _Execute_DragDrop(ByVal sender As Object, ByVal X As Integer, ByVal Y As Integer)
    Dim iCol As Integer, iRow As Integer
    Dim bFirstRow As Boolean

    If _AllowDrop Then
      Try
        ' _evDragDrop receives the target row and column, with bFirstRow True when the drop fell
        ' above the first row; _evDropEnd follows in either case.
        stPrivate.bDragStarted = False
        _DropStarted = False

        '--- Rileva posizione della grid dove è stato effettuato il Drop
        _Grid_RowCol_Get(X, Y, iRow, iCol, bFirstRow)

        '--- Esegui drop
        RaiseEvent _evDragDrop(sender, iRow, iCol, bFirstRow)
        '--- Azzera eventuale drop internal
        RaiseEvent _evDropEnd()

        '--- Sistema cursore
        Me.Cursor = Windows.Forms.Cursors.Default
      Catch ex As Exception
      End Try
    End If
  End Sub
  ''' <summary>
  ''' Accepts any incoming drag as a copy and starts the timer, which from now on raises
  ''' _evDropMouseMove and scrolls the list near its edges.
  ''' </summary>
  Private Sub DataGridView_List_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
    If _AllowDrop Then
      e.Effect = DragDropEffects.Copy

      _DropStarted = True
      _TimerStart_DropInternal()

      '--- Change cursor
      Me.Cursor = Cursors.Hand

      RaiseEvent _evCursor(Me)
    End If
  End Sub
  ''' <summary>
  ''' Repeats the DragEnter work on every move, so the timer is restarted if it stopped between
  ''' ticks.
  ''' </summary>
  Private Sub DataGridView_List_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
    Try
      If _AllowDrop Then
        e.Effect = DragDropEffects.Copy

        _DropStarted = True
        _TimerStart_DropInternal()

        '--- Change cursor
        Me.Cursor = Cursors.Hand

        RaiseEvent _evCursor(Me)
      End If
    Catch ex As Exception
    End Try
  End Sub
  ''' <summary>
  ''' During a copy drag the hand cursor is kept instead of the system's drag cursors; other effects
  ''' use the default cursors.
  ''' </summary>
  Private Sub DataGridView_List_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles Me.GiveFeedback
    Select Case e.Effect
      Case DragDropEffects.None
        e.UseDefaultCursors = True
      Case DragDropEffects.Copy
        e.UseDefaultCursors = False
        '--- Change cursor
        Me.Cursor = Cursors.Hand

        RaiseEvent _evCursor(Me)
      Case Else
        e.UseDefaultCursors = True
    End Select
  End Sub
  ''' <summary>
  ''' Copy, paste, cut and delete are raised only when _EnableFromKeyboard is set; a handler
  ''' exception is swallowed and the key is still marked handled.
  ''' </summary>
  Private Sub DataGridView_List_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    ' Control is tested before Shift, so Ctrl+Shift+V still raises paste. Ctrl+C and Ctrl+Insert
    ' both raise copy, and Shift+Insert raises paste.
    If e.Control Then
      Select Case e.KeyCode
        Case Keys.C, Keys.Insert
          If _EnableFromKeyboard Then
            Try
              RaiseEvent _evCopy()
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
        Case Keys.X
          If _EnableFromKeyboard Then
            Try
              RaiseEvent _evCut()
            Catch ex As Exception
            End Try
            e.Handled = True
          End If
        Case Else

      End Select
    ElseIf e.Shift Then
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
    ElseIf e.Alt Then
      '--- ** non va qui **
    Else
      Select Case e.KeyCode
        Case Keys.Delete
          If _EnableFromKeyboard Then
            Try
              RaiseEvent _evDelete()
            Catch ex As Exception
            End Try
            e.Handled = True
          End If
        Case Keys.Enter
          If _Activate Then
            Try
              ' Enter raises the control's DoubleClick, so code that opens a row on double-click
              ' also runs on Enter while _Activate is set.
              MyBase.OnDoubleClick(e)
            Catch ex As Exception
            End Try
            e.Handled = True
          End If
        Case Else
      End Select
    End If
  End Sub
  ''' <summary>
  ''' Without this check the key would reach the grid's own handling after a KeyDown handler set
  ''' Handled.
  ''' </summary>
  Protected Overrides Function ProcessDataGridViewKey(ByVal e As KeyEventArgs) As Boolean
    ' A key a KeyDown handler took stays taken: Mono's grid would go on to move or edit.
    If e.Handled Then Return True
    Return MyBase.ProcessDataGridViewKey(e)
  End Function
  ''' <summary>
  ''' Losing focus ends any drag or drop in progress, so the timer stops at its next tick and the
  ''' cursor is reset.
  ''' </summary>
  Private Sub DataGridView_List_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
    If Not disposed Then
      ' _evDropEnd is raised only when a drag or drop was running, so listeners are not called on
      ' every focus change.
      If stPrivate.bDragStarted OrElse _DropStarted Then
        Try
          RaiseEvent _evDropEnd()
        Catch ex As Exception
        End Try
      End If
      stPrivate.bDragStarted = False
      _DropStarted = False

      Me.Cursor = Cursors.Default
    End If
  End Sub
  ''' <summary>
  ''' Left-button presses on a data row arm the drag: the row, column and mouse arguments are
  ''' stored, and MouseMove decides whether the move is large enough to start a drag.
  ''' </summary>
  Private Sub DataGridView_List_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
    Dim iRow As Integer, iCol As Integer

    If Not disposed Then
      '--- Azzera il flag Down
      stPrivate.MouseDown.bMove = False

      Select Case e.Button
        Case Windows.Forms.MouseButtons.Left
          '--- Verifica come scatenare il Drag and Drop
          If _AllowDrag Then
            '--- Gestisce Down sulla riga
            Try
              ' sender is the grid itself; HitTest is reached late-bound through it.
              iRow = sender.HitTest(e.X, e.Y).RowIndex
              iCol = sender.HitTest(e.X, e.Y).ColumnIndex
              '--- Verifica se bisogna iniziare la gestione del Drag (su thread principale)
              If iRow >= 0 AndAlso iRow < sender.Rows.Count Then
                stPrivate.MouseDown.iRow = iRow
                stPrivate.MouseDown.iCol = iCol
                ' The original MouseEventArgs are kept so that _evDrag receives the press
                ' position, not the position at which the drag threshold was crossed.
                stPrivate.MouseDown.e = e
                stPrivate.MouseDown.bMove = True
              End If
            Catch ex As Exception
            End Try
          End If
      End Select
    End If
  End Sub
  ''' <summary>
  ''' With the left button held, this checks the drag threshold; any other button state ends an
  ''' internal drop and resets the cursor.
  ''' </summary>
  Private Sub DataGridView_List_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
    Dim dragBoxFromMouseDown As Rectangle
    Dim bExit As Boolean = True

    If Not disposed Then


      Select Case e.Button
        Case Windows.Forms.MouseButtons.Left

          '--- Gestione Drag
          If _AllowDrag AndAlso stPrivate.MouseDown.bMove Then

            ' The box is centred on the press point and has the system drag size; for example,
            ' with a 4 by 4 drag size and a press at (100, 50) it spans x 98 to 101 and y 48 to
            ' 51, so reaching x = 102 starts the drag.
            dragBoxFromMouseDown = New Rectangle(New Point(stPrivate.MouseDown.e.X - (SystemInformation.DragSize.Width / 2), _
                                                            stPrivate.MouseDown.e.Y - (SystemInformation.DragSize.Height / 2)), SystemInformation.DragSize)

            If Not dragBoxFromMouseDown.Contains(e.X, e.Y) Then
              ' The drag is raised only once per press: the armed flag is cleared before the
              ' event.
              stPrivate.MouseDown.bMove = False

              ' Handlers set bStarted, passed by reference into stPrivate.bDragStarted, to report
              ' that they began a drag.
              RaiseEvent _evDrag(Me, stPrivate.MouseDown.e, stPrivate.MouseDown.iRow, stPrivate.MouseDown.iCol, stPrivate.bDragStarted)

              ' A drag started from this grid also counts as a drop onto it, so the timer runs and
              ' the grid can act as its own target.
              If stPrivate.bDragStarted Then
                If _AllowDrop Then
                  _DropStarted = True
                  _TimerStart_DropInternal()

                  '--- Change cursor
                  Me.Cursor = Cursors.Hand

                  RaiseEvent _evCursor(Me)
                End If
              End If
            End If
          End If
          ' The left-button branch never ends the drop here; release is handled in MouseUp.
          bExit = False

        Case Else
          stPrivate.MouseDown.bMove = False
      End Select

      '--- End di mezzo
      If bExit Then
        ' Clears an internal drop only when drop is allowed; otherwise it just puts back a changed
        ' cursor.
        If _AllowDrop AndAlso _DropStarted Then
          _DropStarted = False

          Me.Cursor = Windows.Forms.Cursors.Default

        ElseIf (Not _DropStarted AndAlso Not Me.Cursor.Equals(Cursors.Default)) Then
          Me.Cursor = Cursors.Default
        End If
      End If

    End If
  End Sub
  ''' <summary>
  ''' A release with an internal drop active completes the drop on the row under the mouse, using
  ''' the client coordinates of the release.
  ''' </summary>
  Private Sub DataGridView_List_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
    '--- Imposta variabile falsa
    stPrivate.MouseDown.bMove = False

    '--- Gestione Drop internal
    If _AllowDrop AndAlso _DropStarted Then
      _Execute_DragDrop(sender, e.X, e.Y)

      _DropStarted = False

      '--- Sistema cursore
      Me.Cursor = Windows.Forms.Cursors.Default
    End If
  End Sub
  ''' <summary>
  ''' The exception is swallowed, so a failing clear leaves the columns in place without an error.
  ''' </summary>
  Public Sub _ColumnClear()
    Try
      Me.Columns.Clear()
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Whenever a row is resized, its new height becomes the template height, which RowPrePaint then
  ''' applies to every row as it is painted.
  ''' </summary>
  Private Sub DataGridView_List_RowHeightChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowEventArgs) Handles Me.RowHeightChanged
    '--- Be sure that all the row heights match the default row height
    If Not _IsNestedRow(e.Row.Index) Then
      If RowTemplate.Height <> e.Row.Height Then
        RowTemplate.Height = e.Row.Height
      End If
    End If
  End Sub
  ''' <summary>
  ''' Once stPrivate.RowHeight is positive, it overrides the height the grid asks for on every row.
  ''' </summary>
  Private Sub DataGridView_List_RowHeightInfoNeeded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowHeightInfoNeededEventArgs) Handles Me.RowHeightInfoNeeded
    If Not _IsNestedRow(e.RowIndex) Then
      Try
        If stPrivate.RowHeight > 0 AndAlso stPrivate.RowHeight <> e.Height Then
          e.Height = stPrivate.RowHeight
        End If
      Catch ex As Exception
      End Try
    End If
  End Sub
  ''' <summary>
  ''' Keeps the pushed height as the shared height and repaints, so the other rows pick it up on
  ''' their next request.
  ''' </summary>
  Private Sub DataGridView_List_RowHeightInfoPushed(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowHeightInfoPushedEventArgs) Handles Me.RowHeightInfoPushed
    If Not _IsNestedRow(e.RowIndex) Then
      Try
        stPrivate.RowHeight = e.Height
        Me.Invalidate()
      Catch ex As Exception
      End Try
    End If
  End Sub
  ''' <summary>
  ''' Returns False for every row index, so the three row-height handlers act on every row.
  ''' </summary>
  Private Function _IsNestedRow(ByVal RowIndex As Integer) As Boolean
    '--- exit point
    Return False
  End Function
  ''' <summary>
  ''' Applies the template height to each row before it is painted, so all rows share one height.
  ''' </summary>
  Private Sub DataGridView_List_RowPrePaint(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowPrePaintEventArgs) Handles Me.RowPrePaint
    Dim iHeight As Integer

    ' Setting Height inside pre-paint can raise RowHeightChanged and more painting; the flag keeps
    ' a nested call from resizing rows again.
    If Not stPrivate.bFreezeRowPrePaint Then
      stPrivate.bFreezeRowPrePaint = True

      Try
        iHeight = RowTemplate.Height
        If Rows(e.RowIndex).Height <> iHeight Then
          Rows(e.RowIndex).Height = iHeight
        End If
      Catch ex As Exception
      End Try

      stPrivate.bFreezeRowPrePaint = False
    End If
  End Sub

  ''' <summary>
  ''' Each tick runs the drop work; the timer switches itself off at the first tick after
  ''' _DropStarted goes False.
  ''' </summary>
  Private Sub tmrMain_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrMain.Tick
    Call _Perform_Timer()

    '--- Controlla se interrompere il timer di gestione
    If Not _DropStarted Then
      tmrMain.Enabled = False
    End If
  End Sub
  ''' <summary>
  ''' Enables the timer only if it is off; a timer already disposed throws here, and the error is
  ''' swallowed.
  ''' </summary>
  Private Sub _TimerStart_DropInternal()
    '--- Controlla timer esterno
    Try
      If Not tmrMain.Enabled Then tmrMain.Enabled = True
    Catch ex As Exception
    End Try
  End Sub
  Private Sub _TimerStop_DropInternal()

    '--- Controlla timer esterno
    Try
      tmrMain.Enabled = False
    Catch ex As Exception
    End Try
  End Sub


  'PUBLIC METHODS ----------------------------------------------------------------------------------------------------------------------
  Public Sub _Perform_ViewLoad(ByVal sViewFile As String)
    ' Applies a view saved by _Perform_ViewSave to the columns already in the grid; ".xml" is
    ' appended to sViewFile. Missing or unreadable values fall back to the column's own index for
    ' order and to 0 for width, and a column is visible only when its stored value is "1".
    Dim oConfig As New CConfig
    Dim oSorter As New ColumnOrderComparer
    ' One entry per existing grid column; entries keep ColumnIndex -1 until filled, and such
    ' entries are skipped when the view is applied.
    Dim aSorter(Columns.Count - 1) As S_ColumnOrder
    Dim iColumnIndex As Integer
    Dim iSortIndex As Integer
    Dim iSortPos As Integer
    Dim iHeight As Integer
    Dim sName As String = ""
    Dim sValue As String = ""
    Dim sItem As String = ""
    Dim bHeightRow As Boolean = False

    '--- Carica nel framework la struttura columns
    oConfig._FileName = sViewFile & ".xml"
    Try
      ' A missing or non-numeric height gives 0, which keeps the template height and copies it
      ' into stPrivate.RowHeight instead.
      sValue = oConfig._Read("Row", "Height")
      If Not Integer.TryParse(sValue, iHeight) Then iHeight = 0
      If bHeightRow Then iHeight = ColumnHeadersHeight

      If iHeight > 0 Then
        RowTemplate.Height = iHeight
        stPrivate.RowHeight = iHeight

      Else
        stPrivate.RowHeight = RowTemplate.Height
      End If
    Catch ex As Exception
    End Try

    '-----------------------------------------------------------------
    'Sort iniziale
    '-----------------------------------------------------------------
    For iColumnIndex = 0 To aSorter.Length - 1
      '--- Verifica se reperire posiizone .xml
      aSorter(iColumnIndex).ColumnIndex = -1
    Next

    iSortPos = -1
    ' Columns are matched to the file by position: grid column n reads section "Column" & n, the
    ' same key that _Perform_ViewSave writes.
    For iColumnIndex = 0 To Columns.Count - 1
      sName = ""
      sItem = "Column" & iColumnIndex

      If bHeightRow Then
        '--- Nome colonna
        If iColumnIndex < Columns.Count Then
          sName = Columns.Item(iColumnIndex).Name
        End If
      Else
        oConfig._HeaderSelect(sItem)
        sName = oConfig._Read(sItem, "Name")
      End If

      '--- Assegna info colonna
      iSortIndex = iColumnIndex
      If iSortIndex >= 0 Then
        iSortPos += 1
        aSorter(iSortPos).ColumnIndex = iSortIndex

        If bHeightRow Then
          '--- Da Classe frmw
          With aSorter(iSortPos)
            .Width = Columns.Item(iSortIndex).Width
            .DisplayIndex = iColumnIndex
            .Visible = Columns.Item(iSortIndex).Visible
          End With

        Else
          '--- Da file .xml
          With aSorter(iSortPos)
            ' A missing or non-numeric width gives 0.
            If Not Integer.TryParse(oConfig._Read(sItem, "Width", "0"), .Width) Then .Width = 0
            sValue = oConfig._Read(sItem, "DisplayIndex")
            If Not Integer.TryParse(sValue, .DisplayIndex) Then
              .DisplayIndex = iColumnIndex
            End If
            ' A Boolean stored into the Integer field becomes -1 for True and 0 for False, which
            ' is why the test below is "<> 0".
            .Visible = (oConfig._Read(sItem, "Visible") = "1")
          End With
        End If
      End If
      sItem = Nothing
      sValue = Nothing
    Next

    '--- Eseque il sort
    oConfig._HeaderSelect(0)
    Try
      ' Sorting by saved DisplayIndex means display indexes are applied from lowest to highest.
      ' For example, saved indexes 2, 0 and 1 for columns 0, 1 and 2 are applied in the order
      ' column 1, column 2, column 0.
      System.Array.Sort(aSorter, oSorter)
    Catch ex As Exception
    End Try

    '-----------------------------------------------------------------
    'Carica le colonne dai framework e le inserisce nella griglia 
    '-----------------------------------------------------------------
    For iColumnIndex = 0 To aSorter.Length - 1
      ' Skips entries that were never filled.
      iSortIndex = aSorter(iColumnIndex).ColumnIndex
      If iSortIndex >= 0 Then

        '--- Render visibili
        Try
          Me.Columns(iSortIndex).Width = aSorter(iColumnIndex).Width
          ' A saved index beyond the present column count is clamped to the last position; for
          ' example, with 4 columns a saved 7 becomes 3.
          If aSorter(iColumnIndex).DisplayIndex >= Me.Columns.Count Then
            DataGridView_List._DisplayIndexSet(Me.Columns(iSortIndex), Me.Columns.Count - 1)
          Else
            DataGridView_List._DisplayIndexSet(Me.Columns(iSortIndex), aSorter(iColumnIndex).DisplayIndex)
          End If
          ' Each column is set in its own Try, so one failing column does not stop the rest.
          Me.Columns(iSortIndex).Visible = (aSorter(iColumnIndex).Visible <> 0)
        Catch ex As Exception
        End Try
      End If
    Next

    '--- Object release
    aSorter = Nothing
    oSorter = Nothing
    sItem = Nothing
    sValue = Nothing
    sName = Nothing
    oConfig._FileName = ""
    oConfig.Dispose()
    oConfig = Nothing
  End Sub
  ''' <summary>
  ''' Writes the row height and, for each column in collection order, its name, display index, width
  ''' and visibility to sViewFile &amp; ".xml", creating the folder first; an empty file name writes
  ''' nothing.
  ''' </summary>
  Public Sub _Perform_ViewSave(ByVal sViewFile As String)
    Dim iColIndex As Integer
    Dim oConfig As New CConfig
    Dim sFolder As String = ""
    Dim sKey As String = ""

    If Not String.IsNullOrEmpty(sViewFile) Then
      ' The folder part of the path is taken, given a trailing backslash and created before the
      ' config file is opened.
      sFolder = _BackslashAdd(_GetFolder(sViewFile))
      _Create(sFolder)

      oConfig._FileName = sViewFile & ".xml"
      ' Writing is switched to manual for the whole save, and existing content is cleared first,
      ' so columns removed since the last save leave no stale sections.
      oConfig._WhenWrite = EnumWhenWriteMode.ManualForce
      oConfig._ClearAll()

      Try
        ' sFolder is reused to hold the height as text.
        sFolder = Me.RowTemplate.Height
        oConfig._Write("Row", "Height", sFolder)
      Catch ex As Exception
      End Try

      '----------------------------------------------------------------------------------------------------------------------------------
      '--- Salva la posizione di ogni colonna all'interno del frame
      '----------------------------------------------------------------------------------------------------------------------------------
      For iColIndex = 0 To Columns.Count - 1
        Dim oCol As DataGridViewColumn = Columns.Item(iColIndex)

        ' The key follows the column's index in the collection, not its display position; the
        ' display position is stored as a value, matching the read in _Perform_ViewLoad.
        sKey = "Column" & iColIndex
        oConfig._Write(sKey, "Name", oCol.Name)
        oConfig._HeaderSelect(sKey)

        oConfig._Write(sKey, "DisplayIndex", oCol.DisplayIndex.ToString)
        oConfig._Write(sKey, "Width", oCol.Width.ToString)
        ' Visibility is stored as "1" or "0", the form _Perform_ViewLoad tests for.
        oConfig._Write(sKey, "Visible", If(oCol.Visible, "1", "0"))

        '--- Object release
        sKey = Nothing
        oCol = Nothing
      Next

      '--- Object release
      oConfig._HeaderSelect(0)
      ' The write mode goes back to Automatic before the file name is cleared.
      oConfig._WhenWrite = EnumWhenWriteMode.Automatic
      oConfig._FileName = ""
    End If

    '--- Object release
    sFolder = Nothing
    sKey = Nothing
    oConfig._FileName = ""
    oConfig.Dispose()
    oConfig = Nothing
  End Sub

  ''' <summary>
  ''' Public so that code outside the class can drive the drop polling itself; it does nothing
  ''' unless a drop is active.
  ''' </summary>
  Public Sub _Perform_Timer()
    If _DropStarted Then Call _Execute_TimerDrop()
  End Sub
  ''' <summary>
  ''' Reads the mouse position relative to the grid, reports the row and column under it through
  ''' _evDropMouseMove, and scrolls the list by one row when the mouse is near the top or bottom
  ''' edge.
  ''' </summary>
  Private Sub _Execute_TimerDrop()
    Dim x As Integer, y As Integer
    Dim iRow As Integer = -1, iCol As Integer = -1, bFirstRow As Boolean = False
    Dim pAbs As Point
    Dim pRel As Point

    Try
      ' MousePosition is in screen coordinates; if the conversion fails, x and y stay 0, which
      ' counts as near the top edge.
      pAbs = New Point(MousePosition.X, MousePosition.Y)
      pRel = Me.PointToClient(pAbs)
      x = pRel.X
      y = pRel.Y
    Catch ex As Exception
    End Try

    If _AllowDrop Then
      If _DropStarted Then
        '--- Rileva posizione della grid dove è stato effettuato il Drop
        _Grid_RowCol_Get(x, y, iRow, iCol, bFirstRow)

        '--- Esegui drop
        Try
          RaiseEvent _evDropMouseMove(Me, x, y, iRow, iCol)
        Catch ex As Exception
        End Try
      End If
    End If

    '------------------------------------------------------------------
    'Gestione scroll
    '------------------------------------------------------------------
    Try
      ' The top zone is one row plus 10 pixels; with rows of 22, y of 32 or less scrolls up one
      ' row per tick, which at 200 ms is up to five rows a second.
      If y <= (RowTemplate.Height + 10) Then
        If FirstDisplayedScrollingRowIndex > 0 Then
          FirstDisplayedScrollingRowIndex -= 1
        End If
      ElseIf y >= (Me.Height - RowTemplate.Height - 10) Then
        ' The bottom zone mirrors the top: with Height 300 and rows of 22, y of 268 or more
        ' scrolls down, stopping when the last row is the first one shown.
        If FirstDisplayedScrollingRowIndex < Rows.Count - 1 Then
          FirstDisplayedScrollingRowIndex += 1
        End If
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Turns a client point into a target row and column; a point off the rows is mapped to the first
  ''' or last row instead of -1.
  ''' </summary>
  Private Sub _Grid_RowCol_Get(ByVal x As Integer, ByVal y As Integer, ByRef iRow As Integer, ByRef iCol As Integer, ByRef bFirstRow As Boolean)
    Dim iChkRow As Integer = -1
    Dim iChkCol As Integer = -1

    Try
      iChkRow = HitTest(x, y).RowIndex
    Catch ex As Exception
    End Try
    Try
      iChkCol = HitTest(x, y).ColumnIndex
    Catch ex As Exception
    End Try
    ' RowIndex -1 covers the column header and the empty area below the last row.
    If iChkRow = -1 Then
      Try
        ' Above the header bottom the target is row 0 with bFirstRow True; below the rows it is
        ' the last row, for example row 9 of 10, or 0 when the grid is empty.
        If y < ColumnHeadersHeight Then
          '--- Click prima del primo elemento
          iChkRow = 0
          bFirstRow = True
        Else
          '--- Click dopo l'ultimo elemento
          iChkRow = Rows.Count - 1
          '--- Verifica se elemento valorizzato
          If iChkRow = -1 Then iChkRow = 0
        End If

        '--- Reperisce la colonna a destra evidenziata
        If iChkCol < 0 Then
          ' Without a column under the mouse, the current cell's column is used if it is visible,
          ' otherwise the first visible column; with none visible the column stays -1.
          If CurrentCell IsNot Nothing Then
            iChkCol = CurrentCell.ColumnIndex
            If Not Columns.Item(iChkCol).Visible Then iChkCol = -1
          End If
          If iChkCol < 0 Then
            For iIndex As Integer = 0 To Columns.Count - 1
              If Columns.Item(iIndex).Visible Then
                iChkCol = iIndex
                Exit For
              End If
            Next
          End If
        End If

      Catch ex As Exception
      End Try
    End If

    iRow = iChkRow
    iCol = iChkCol
  End Sub

  ''' <summary>
  ''' Orders S_ColumnOrder entries by DisplayIndex ascending; equal indexes compare as 0.
  ''' </summary>
  Private Class ColumnOrderComparer
    Implements IComparer

    ''' <summary>
    ''' The boxed arguments are unboxed into S_ColumnOrder; any other type fails the cast and the
    ''' method returns 0.
    ''' </summary>
    Public Function Compare(ByVal x As System.Object, ByVal y As System.Object) As Integer Implements System.Collections.IComparer.Compare
      Dim iRet As Integer
      Dim cX As S_ColumnOrder
      Dim cY As S_ColumnOrder

      Try
        cX = x
        cY = y
        iRet = 0

        Select Case cX.DisplayIndex
          Case Is < cY.DisplayIndex
            iRet = -1
          Case Is > cY.DisplayIndex
            iRet = 1
        End Select
      Catch ex As Exception
      End Try

      Return iRet
    End Function
  End Class
  ''' <summary>
  ''' One saved column: its index in the grid, visibility as an Integer (non-zero is visible),
  ''' display position and width.
  ''' </summary>
  Private Structure S_ColumnOrder
    Dim ColumnIndex As Integer
    Dim Visible As Integer
    Dim DisplayIndex As Integer
    Dim Width As Integer
  End Structure

  ''' <summary>
  ''' Single store of the drag, drop, position and row-height state that the handlers and timer
  ''' share.
  ''' </summary>
  Private stPrivate As S_Private
  ''' <summary>
  ''' bDropStarted is read through _DropStarted, oPosition is filled by _CellGet() and read by
  ''' _CellSet(), and RowHeight is set by _Perform_ViewLoad and the row-height handlers.
  ''' </summary>
  Private Structure S_Private
    Dim bExit As Boolean
    Dim oPosition As S_Position
    Dim bDragStarted As Boolean
    Dim bDropStarted As Boolean
    Dim MouseDown As S_MouseDown
    Dim bFreezeRowPrePaint As Boolean
    Dim RowHeight As Integer
  End Structure
  ''' <summary>
  ''' Data about the left-button press that armed a drag: the hit row and column, and the original
  ''' mouse arguments.
  ''' </summary>
  Private Structure S_MouseDown
    Dim bMove As Boolean
    Dim iRow As Integer
    Dim iCol As Integer
    Dim swStart As Stopwatch
    Dim e As MouseEventArgs
  End Structure

  ''' <summary>
  ''' Returns the control's present height, the same value _TotalHeight reads.
  ''' </summary>
  Public Function _HeightOriginal() As Integer
    Return Me.Height
  End Function
  ''' <summary>
  ''' Returns 0 in every case.
  ''' </summary>
  Public Function _HeightButtons() As Integer
    Return 0
  End Function

End Class
End Namespace
