' Extends the WinForms DataGridView with saved views, a search panel with buttons, nested row
' controls, drag/drop, sorting and a virtual-mode data source; this part holds disposal, the
' public properties and the event declarations. Most properties front two state structures,
' stPrivate and stNested, and their setters usually compare the new value with the stored one and
' only on a change call the class's helpers, such as _Execute_ViewUsed, _ShowHideButton,
' _Execute_Sort or _Perform_SaveLastFile. Column properties first turn a grid column index or
' field name into an index of the oColumns array. The stPrivate flags FreezeRedraw and
' FreezeSaveView are raised around multi-step changes and lowered or restored afterwards. Many
' accessors catch and discard exceptions, so a failing step keeps the state changes made before
' it, and getters fall back to False, an empty string or Nothing.
Option Explicit On

Imports System.IO
Imports System.Management
Imports System.Xml
Imports System.Math
Imports System.Threading
Imports System.Drawing.Drawing2D
Imports System.ComponentModel

Imports WelsaLio_GP
Imports WelsaLio_GP._Language
Imports WelsaLio_GP._Misc
Imports WelsaLio_GP._Message
Imports WelsaLio_GP._File
Imports WelsaLio_GP._Permission
Imports WelsaLio_GP._Crypto

Imports ElreFen._Resource

Namespace _Grid

Partial Public Class DataGridView_List
    Inherits DataGridView
    Implements IDisposable

    ''' <summary>
    ''' Guards Dispose so that Local_Finalize and the base Dispose run at most once per instance.
    ''' </summary>
    Private disposed As Boolean        ' To detect redundant calls


    'Declare Variabili

    Private stPrivate As S_Private
    Private stNested As S_Nested

    Private thrImage As Thread
    Private thrDropInternal As Thread

    Private WithEvents tmrMain As System.Windows.Forms.Timer  'timer principale per gestione ritardi
    Private mouseClickRowReference As Object

#Region " Dispose "

    ' Public implementation of Dispose pattern callable by consumers. 
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Runs the full cleanup and then removes the object from the finalizer queue, since
        ' nothing is left for a finalizer to release.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' Protected implementation of Dispose pattern. 
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' A second or later call returns here without doing anything.
        If disposed Then Exit Sub

        If disposing Then
        End If

        ' Set before Local_Finalize and the base call, so any re-entrant Dispose triggered by them
        ' returns at once.
        disposed = True

        ' Release unmanaged resources. If disposing is false, 
        ' only the following code is executed.
        Local_Finalize()

        ' Any exception from the base Dispose is caught and dropped, so this step never throws to
        ' the caller.
        Try
            MyBase.Dispose(disposing)
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region " Property Attribuites "

    <Browsable(True)> _
    <Description("Indica la colonna da usare per mantenere selezionata la riga corretta dopo un operazione di sort")> _
    Public Property AfterSortingReferenceCol As String = "ID"

    <Browsable(False)> _
     <Description("Attiva classe")> _
    Public Property _Activate() As Boolean

    ''' <summary>
    ''' Defaults to the Preferences folder as resolved by _Folder.modFolder._Name when the control
    ''' is created.
    ''' </summary>
    <Browsable(False)> _
       <Description("Percorso delle viste")> _
   Public Property _ViewFolder() As String = _Folder.modFolder._Name(_Folder.modFolder.EnumFolder.Preferences)

    <Browsable(False)> _
   <Description("Abilita operazioni da tastiera")> _
   Public Property _EnableFromKeyboard() As Boolean


    '------------------SOTTOPROPRIETà GRIGLIA VISTA-----------------------
    <Browsable(False)> _
    <Description("Vista in uso")> _
    Public Property _ViewUsed() As String
        Get
            Return stPrivate.oView.Used
        End Get
        Set(ByVal value As String)
            ' Case-insensitive comparison, so changing "Main" to "MAIN" does not reload the view.
            If String.Compare(stPrivate.oView.Used, value, True) <> 0 Then
                stPrivate.oView.Used = value
                _Execute_ViewUsed(stPrivate.oView.Used)
            End If
        End Set
    End Property

    <Browsable(False)> _
    <Description("Vista da caricare come default")> _
    Public Property _ViewDefaultFile() As String
        Get
            Return stPrivate.oView.DefaultFile
        End Get
        Set(ByVal value As String)
            ' The default file is compared case-insensitively by upper-casing both sides.
            If stPrivate.oView.DefaultFile.ToUpper <> value.ToUpper Then
                stPrivate.oView.DefaultFile = value
                ' A new default is applied at once only while no view is in use; _Execute_ViewUsed
                ' then receives the still-empty Used name.
                If String.IsNullOrEmpty(stPrivate.oView.Used) Then
                    _Execute_ViewUsed(stPrivate.oView.Used)
                End If
            End If
        End Set
    End Property




    '------------------SOTTOPROPRIETÀ GRIGLIA RICERCA-----------------------
    <Browsable(False)> _
    <Description("Mostra/Nascondi ricerca")> _
    Public Property _SearchShow() As Boolean
        Get
            Return stPrivate.oSearch.bShow
        End Get
        Set(ByVal value As Boolean)
            Dim oDV As DataView = Nothing

            '------CONTRLLO DEL CAMBIAMENTO 
            'SE LA GRIGLIA HA ALMENO UN CAMPO OBBLIGATORIO(in questo modo si ha sia il controllo per lo show che per l'hide)
            If Not String.IsNullOrEmpty(Me.Name) Then
                ' When search is disabled and no button is visible, only the else branch runs and
                ' bShow keeps its old value.
                If _SearchEnable OrElse _IsButtonVisible() Then  'se l'utente può attivare/disattivare search oppure se ha i bottoni
                    stPrivate.FreezeRedraw = True
                    Try
                        ' Buttons are marked visible and shown either when the search is being
                        ' shown or when a button is already visible.
                        If value OrElse _IsButtonVisible() Then
                            stPrivate.bButtonVisible = True
                            _ShowHideButton(True)
                        End If

                        If value Then
                            If _SearchEnable Then
                                _SearchControlShowHide(True)
                            End If
                        Else
                            'se lo chiude e ha un bottone visibile...lascio il campo di input visibile
                            If Not _IsButtonVisible() Then
                                stPrivate.bButtonVisible = False
                            End If

                            If _SearchEnable Then
                                _SearchControlShowHide(False)
                                If _DataSource IsNot Nothing Then
                                    oDV = _DataSource
                                    ' A filter on the data source is rebuilt from _Filter with an
                                    ' empty search text, and only when a filter is currently set.
                                    If Not String.IsNullOrEmpty(oDV.RowFilter) Then
                                        oDV.RowFilter = _Filter("")
                                    End If
                                End If
                                Me.Focus()
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                    ' Stored and redraw unfrozen after the Try, so both happen even when a step
                    ' above throws.
                    stPrivate.oSearch.bShow = value
                    stPrivate.FreezeRedraw = False
                Else
                    If Not _IsButtonVisible() Then
                        stPrivate.FreezeRedraw = True
                        stPrivate.bButtonVisible = False
                        stPrivate.FreezeRedraw = False
                    End If

                End If
                ' Runs for every named grid, in either branch, so the panel always follows the
                ' button state just set.
                _PanelButtonShowHide()
                oDV = Nothing
            End If
        End Set
    End Property

    <Description("Gestione timer esterna")> _
    <DefaultValue(False)> _
    Public Property _ExternalTimer() As Boolean

    '------------------SOTTOPROPRIETÀ GRIGLIA ULTIMA VISTA-----------------------
    <Browsable(False)> _
   <Description("File con stato ultima vista usata")> _
    Public Property _ViewLastFile() As String
        Get
            Return stPrivate.oView.LastFile
        End Get
        Set(ByVal value As String)
            ' Case-insensitive change check. For a value of "Last", the view is reapplied only if
            ' "Last.xml" exists, and _Execute_ViewUsed gets the current Used view name, not the
            ' last-file name.
            If String.Compare(stPrivate.oView.LastFile, value, True) <> 0 Then
                stPrivate.oView.LastFile = value
                If Not String.IsNullOrEmpty(stPrivate.oView.LastFile) Then
                    If _File.modFile._Exist(_ViewLastFile & ".xml") Then
                        _Execute_ViewUsed(stPrivate.oView.Used)
                    End If

                End If
            End If
        End Set
    End Property


    <Description("Aggiunge falsa colonna")> _
    <DefaultValue(True)> _
    Public Property _AddFalseColumn() As Boolean
        Get
            Return stPrivate.oFalseColumn.bAdd
        End Get
        Set(ByVal value As Boolean)
            ' Only on a change: the false column's width is set first, then display indexes are
            ' recomputed.
            If stPrivate.oFalseColumn.bAdd <> value Then
                stPrivate.oFalseColumn.bAdd = value
                _SetWidthFalseColumn()
                _Nested_SetDisplayIndexColumn()
            End If
        End Set
    End Property

    <Description("Attiva/Disattiva ricerca")> _
    <DefaultValue(True)> _
    Public Property _SearchEnable() As Boolean = True

    ''' <summary>
    ''' Default property, so the grid can be indexed directly as grid(i) to get a column's value
    ''' items.
    ''' </summary>
    <Description("Informazioni da visualizzare in base al contenuto della cella")> _
    Default Public ReadOnly Property _ValueItems(ByVal iColumn As Integer) As List(Of WelsaLio_GP._Misc.CItem)
        Get
            Dim oData As S_GridColumn

            oData = Nothing
            Try
                ' Turns the grid column index into an index of the oColumns array; the same
                ' variable is reused for it.
                iColumn = _ArrayIndexFromColumnIndex(iColumn)
                If oColumns(iColumn).ValueItems Is Nothing Then
                    ' The entry is copied to a local, given the new list and written back, so the
                    ' array element itself holds the list whether S_GridColumn is a structure or a
                    ' class.
                    oData = oColumns(iColumn)
                    oData.ValueItems = New List(Of _Misc.CItem)
                    oColumns(iColumn) = oData
                End If
                Return oColumns(iColumn).ValueItems
            Catch ex As Exception
                ' Any failure, such as an unknown column index, returns Nothing instead of a list.
                Return Nothing
            End Try

        End Get
    End Property

    '------------------SOTTOPROPRIETà FILTRO RICERCA-----------------------
    <Browsable(False)> _
    <Description("Filtro per comando Sql")> _
    Public Property _SqlFilter() As String
        Get
            Return stPrivate.SqlFilter
        End Get
        Set(ByVal value As String)
            Try
                ' Case-sensitive comparison; on a change the search is rerun with the text already
                ' in the search box, so the new SQL filter takes effect at once.
                If stPrivate.SqlFilter.CompareTo(value) <> 0 Then
                    stPrivate.SqlFilter = value
                    _btnSearch_Click(Nothing, stPrivate.oSearch.Text)
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property

    '----------------------------------VIEW ENABLE--------------------------'
    <Description("Attiva/Disattiva modifica delle viste")> _
   <DefaultValue(True)> _
    Public Property _ViewEnable() As Boolean
        Get
            Return stPrivate.oView.bEnable
        End Get
        Set(ByVal value As Boolean)
            stPrivate.oView.bEnable = value
            ' Called on every assignment, even when the value is unchanged.
            _ShowHideButton(True)
        End Set
    End Property

    '-------------------------------------FUNZIONALITA'--------------------'
    <Browsable(False)> _
    Public Property _DataSource As Object   'vettore dati

        Get
            ' Without virtual mode the base DataSource is used; in virtual mode the grid is not
            ' bound and the data lives in stPrivate.MemoryDS.
            If Not Me.VirtualMode Then
                Return Me.DataSource
            Else
                Return stPrivate.MemoryDS
            End If

        End Get


        Set(ByVal value As Object)
            Dim oTable As Object
            Dim Index As Object

            If Not Me.VirtualMode Then
                Me.DataSource = value
                Return
            End If


            'PARTE IRL VIRTUAL MODE
            Try
                ' The column-name list is cleared first, so it is empty for a Nothing value or
                ' after a failed read.
                stPrivate.MemoryDS_Column.Clear()

                If value IsNot Nothing Then
                    ' Late-bound: value must expose Table, and later Count, as a DataView does;
                    ' the names are stored lower-cased.
                    oTable = value.Table
                    With oTable

                        For Index = 0 To .Columns.Count - 1
                            stPrivate.MemoryDS_Column.Add(.Columns(Index).ColumnName.ToLower)
                        Next

                    End With
                    oTable = Nothing
                End If
            Catch ex As Exception

            End Try

            ' Stored even when reading the column names failed.
            stPrivate.MemoryDS = value
            Try
                If value IsNot Nothing Then
                    ' Dropping to 0 first makes the grid discard all virtual rows, even when the
                    ' new Count equals the old one; a Nothing value leaves RowCount unchanged.
                    Me.RowCount = 0
                    Me.RowCount = value.Count

                End If
            Catch ex As Exception

            End Try
        End Set

    End Property

    <Description("Millisecondi di attesa prima di scatenare evento Drag")> _
     <DefaultValue(False)> _
     Public Property _DragWait As Long = 200

    '------------------MODIFICA TESTI GRIGLIA--------------------------

    <Browsable(False)> _
    <Description("Controllo annidato")> _
    Public Property _NestedRowControl() As Object
        Get
            Return stNested.RowControl
        End Get
        Set(ByVal value As Object)
            Dim iColumn As Integer
            Dim bChange As Boolean

            Try
                ' A change is a switch from a control to Nothing, or to any value that does not
                ' Equals the current one; Nothing to Nothing is no change.
                If value Is Nothing Then
                    If Not stNested.RowControl Is Nothing Then
                        bChange = True
                    End If
                Else
                    If value.Equals(stNested.RowControl) Then

                    Else
                        bChange = True
                    End If
                End If

                If bChange Then


                    stNested.RowControl = value
                    iColumn = _ColumnIndexFromFieldname(stNested.ColumnName)
                    If iColumn >= 0 Then
                        ' Reads back through the getter the control just stored: the nested column
                        ' is visible only while a control is set.
                        If _NestedRowControl IsNot Nothing Then
                            Columns(iColumn).Visible = True
                        Else
                            Columns(iColumn).Visible = False
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try

        End Set
    End Property

    Public WriteOnly Property _Text(ByVal Type As EnumGridText) As String
        Set(ByVal value As String)

            Try
                ' Stores the text for the given kind in oText; a failing assignment is dropped
                ' silently.
                oText.Item(Type) = value
            Catch ex As Exception

            End Try
        End Set
    End Property

    '-----------------------------------NESTED----------------------------------
    <Description("Imposta larghezza colonna per visualizzare immagine nidificazione")> _
      <DefaultValue(22)> _
    Public Property _NestedWidth() As Integer
        Get
            Return stNested.ColumnWidth
        End Get
        Set(ByVal value As Integer)
            Dim iColumn As Integer

            ' The new width is kept even if resizing the column throws, and the column is resized
            ' only when the nested column exists.
            If stNested.ColumnWidth <> value Then
                stNested.ColumnWidth = value
                iColumn = _ColumnIndexFromFieldname(stNested.ColumnName)
                Try
                    If iColumn >= 0 Then
                        Me.Columns(iColumn).Width = stNested.ColumnWidth
                    End If
                Catch ex As Exception

                End Try

            End If

        End Set
    End Property
    '---------------------------------------------ORDINAMENTO-----------------------------
    <Description("Attiva/Disattiva ordinamento")> _
  <DefaultValue(True)> _
    Public Property _SortEnable() As Boolean
        Get
            Return stPrivate.SortEnable
        End Get
        Set(ByVal value As Boolean)
            Dim bFreeze As Boolean
            Dim i As Integer

            stPrivate.SortEnable = value
            Try
                ' FreezeSaveView is raised while every column's SortMode changes and restored
                ' afterwards, then the last-view file is saved once, only if saving was not
                ' already frozen and a last-view file is set.
                bFreeze = stPrivate.FreezeSaveView
                stPrivate.FreezeSaveView = True
                For i = 0 To Me.Columns.Count - 1
                    If value = True Then
                        ' Automatic lets a header click sort the column; NotSortable disables that
                        ' for every column.
                        Me.Columns(i).SortMode = Windows.Forms.DataGridViewColumnSortMode.Automatic
                    Else
                        Me.Columns(i).SortMode = Windows.Forms.DataGridViewColumnSortMode.NotSortable
                    End If
                Next
            Catch ex As Exception

            End Try

            stPrivate.FreezeSaveView = bFreeze
            If Not stPrivate.FreezeSaveView Then
                If Not String.IsNullOrEmpty(_ViewLastFile) Then
                    _Perform_SaveLastFile()
                End If
            End If
        End Set
    End Property

    <Description("Attiva/Disattiva Drag")> _
    <DefaultValue(False)> _
    Public Property _AllowDrag() As Boolean

    <Description("Attiva/Disattiva Drop")> _
    <DefaultValue(False)> _
  Public Property _AllowDrop() As Boolean
        Get
            Return Me.AllowDrop
        End Get
        Set(ByVal value As Boolean)
            ' Passes straight through to the base AllowDrop, so both always agree.
            Me.AllowDrop = value
        End Set
    End Property
    '------------------------------------COLUMN TYPE------------------------'
    Public ReadOnly Property _ColumnIsUser(ByVal Index As Integer) As Boolean
        '----------------------STRUTTURA PUBBLICA PER GESTIONE COLONNE--------------
        'torna true se colonna operativa (non di appoggio)
        Get
            Dim iArr As Integer
            Dim bTorna As Boolean
            bTorna = False
            Try
                iArr = _ArrayIndexFromColumnIndex(Index)
                ' False and Nested columns count as non-user columns; every other type returns
                ' True, and any lookup failure returns False.
                Select Case oColumns(iArr).Type
                    Case EnumGridColumnType.False, EnumGridColumnType.Nested
                    Case Else
                        bTorna = True
                End Select
            Catch ex As Exception

            End Try

            Return bTorna
        End Get
    End Property
    Public ReadOnly Property _ColumnIsUser(ByVal ColumnName As String) As Boolean
        '----------------------STRUTTURA PUBBLICA PER GESTIONE COLONNE--------------
        'torna true se colonna operativa (non di appoggio)
        Get
            Dim iArr As Integer
            Dim bTorna As Boolean

            bTorna = False
            Try
                ' Same rule as the index overload, but the column is found by field name.
                iArr = _ArrayIndexFromFieldname(ColumnName)
                Select Case oColumns(iArr).Type
                    Case EnumGridColumnType.False, EnumGridColumnType.Nested
                    Case Else
                        bTorna = True
                End Select
            Catch ex As Exception

            End Try

            Return bTorna
        End Get
    End Property

    Public ReadOnly Property _ColumnIsNested(ByVal Index As Integer) As Boolean
        'torna true se colonna di tipo nested
        Get
            Dim iArr As Integer
            Dim oCol As EnumGridColumnType
            Dim bTorna As Boolean = False
            Try

                ' True only for a Nested column; any lookup failure returns False.
                iArr = _ArrayIndexFromColumnIndex(Index)
                oCol = oColumns(iArr).Type
                Select Case oCol
                    Case EnumGridColumnType.Nested
                        bTorna = True
                End Select
            Catch ex As Exception

            End Try

            Return bTorna
        End Get
    End Property

    Public ReadOnly Property _ColumnIsNested(ByVal ColumnName As String) As Boolean
        'torna true se colonna di tipo nested
        Get
            Dim iArr As Integer
            Dim oCol As EnumGridColumnType
            Dim bTorna As Boolean = False
            Try

                ' Same rule as the index overload, looked up by field name.
                iArr = _ArrayIndexFromFieldname(ColumnName)
                oCol = oColumns(iArr).Type
                Select Case oCol
                    Case EnumGridColumnType.Nested
                        bTorna = True
                End Select
            Catch ex As Exception

            End Try

            Return bTorna
        End Get
    End Property

    <Browsable(False)> _
    <Description("Ordinamento")> _
    Public Property _Sort() As String
        Get
            Dim sTorna As String
            sTorna = ""
            Try
                ' Read from the bound data source when there is one, otherwise from the sort kept
                ' in stPrivate; an empty string on error.
                If _DataSource IsNot Nothing Then
                    sTorna = _DataSource.Sort
                Else
                    sTorna = stPrivate.oSort.Sort
                End If
            Catch ex As Exception

            End Try

            Return sTorna
        End Get
        Set(ByVal value As String)
            Try
                ' An empty or Nothing value reapplies the current sort: with "Name ASC" in effect,
                ' assigning "" calls _Execute_Sort("Name ASC").
                If String.IsNullOrEmpty(value) Then
                    If _DataSource IsNot Nothing Then
                        value = _DataSource.Sort
                    Else
                        value = stPrivate.oSort.Sort
                    End If
                End If
                _Execute_Sort(value)
            Catch ex As Exception

            End Try


        End Set
    End Property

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

#End Region

#Region " Eventi "

#Region " Copy "

    Public Event _evCopy As _evCopyEventHandler

    Public Event _evPaste As _evPasteEventHandler

#End Region

#Region " Delete"
    Public Event _evDelete As _evDeleteEventHandler

#End Region

#Region " Cut "
    Public Event _evCut As _evCutEventHandler
#End Region

#Region " SortChanged "

    Public Event _evSortChanged As _evSortChangedEventHandler

#End Region


#Region "tasto premuto o area blu su immagine"
    Public Event _evImage As _evImageEventHandler
#End Region

#Region " Drag/Drop "

    Public Event _evDrag As _evDragEventHandler
    Public Event _evDropMouseMove As _evDropMouseMoveEventHandler
    Public Event _evDragDrop As _evDragDropEventHandler
    Public Event _evDropEnd As _evDropEndEventHandler

#End Region


#Region " Sort Compare "
    Public Event _evSortCompare As _evSortCompareEventHandler
#End Region

#Region " Cursor "
    Public Event _evCursor As _evCursorEventHandler
#End Region

#Region " RefreshDone "
    Public Event _evRefreshDone As _evRefreshDoneEventHandler

#End Region


#Region " SearchExectuted "

    Public Event _evSearchExecuted As _evSearchExecutedEventHandler

#End Region

#Region " Nested Cell - Control "
    Public Event _evNestedHide As _evNestedHideEventHandler
    Public Event _evNestedShow_BeforeOpen As _evNestedShow_BeforeOpenEventHandler
    Public Event _evNestedShow_AfterOpen As _evNestedShow_AfterOpenEventHandler
    Public Event _evNestedResize As _evNestedResizeEventHandler

#End Region

#Region " Event Button "

    Public Event _evButtonVisible As _evButtonVisibleEventHandler

    Public Event _evButtonEnable As _evButtonEnableEventHandler
    Public Event _evRecordVisible As _evRecordVisibleEventHandler
    Public Event _evRecordText As _evRecordTextEventHandler

#End Region

#Region " Button Column Layout "
    Public Event _evButtonColumnLayoutVisible As _evButtonColumnLayoutVisibleEventHandler

#End Region

#Region " Button View"

    Public Event _evButtonViewVisible As _evButtonViewVisibleEventHandler

#End Region


#Region " Cell Value Needed "
    Public Event _evCellValueNeeded As _evCellValueNeededEventHandler

#End Region

#Region " Class Data Source "


    Private Shared ReadOnly GetValueCallback As GetValueDelegate


#End Region

#End Region


End Class
End Namespace
