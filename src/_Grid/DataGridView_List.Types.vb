' Declares the nested enums, event delegate types and structures of DataGridView_List, with
' S_Private gathering flags, filters, sort, view, position and mouse state into one value.
' UnsafeSharedRowAccessEnumerable hands out a single UnsafeSharedRowAccessEnumerator that walks a
' DataGridViewRowCollection by index through SharedRow, so rows are read without being unshared.
' Because the enumerable returns the same enumerator object each time, all callers share its
' position, and a later pass continues from where the previous one stopped unless Reset is called
' first.
Imports System.ComponentModel
Imports WelsaLio_GP

Namespace _Grid
Partial Public Class DataGridView_List
  Inherits DataGridView
  Implements IDisposable

#Region "Delegates and Accessor"
  Private Delegate Sub Delegate_Thread_Object_Set(ByVal Obj As Object, ByVal What As EnumThreadOperation, ByVal vValue() As Object)
  Private Delegate Sub Delegate_TmrMain(ByVal Obj As Object)
  ''' <summary>
  ''' The row index is passed separately from the cell rather than read from it.
  ''' </summary>
  Friend Delegate Function GetValueDelegate(ByVal datagridCell As DataGridViewCell, ByVal rowIndex As Integer) As Object
#End Region

#Region "Enum"
  Public Enum EnumFormatDetail
    None
    Time
    TimeTwoDecimals
    Length
    LengthTwoDecimals
    LengthPal
    LengthNtsc
    ComboBox
    CheckBox
    Image
    ''' <summary>
    ''' The brackets let the keyword Date serve as a member name; callers still write
    ''' EnumFormatDetail.Date.
    ''' </summary>
    [Date]
    Year
    YearMonth
    YearMonthDay
    YearWeek
  End Enum

  Public Enum EnumGridColumnType
    Normal
    Time
    Image
    CheckBox
    ComboBox
    ''' <summary>
    ''' Escaped like [Date] because False is a reserved word.
    ''' </summary>
    [False]
    [Date]
    Nested
  End Enum

  Public Enum EnumGridText
    View
    Column_Layout
    Column_Show
    Column_Hide
    View_Question_No
    View_Question_Delete
    View_Question_Yes
    View_Default
    View_Last
    View_Delete
    View_Save
    View_Load
    View_Button_Save
    View_Button_Cancel
    Filter
  End Enum

  Private Enum EnumThreadOperation
    Visible
    Parent
  End Enum

#End Region

#Region "Event Delegates"
  Public Delegate Sub _evButtonColumnLayoutVisibleEventHandler(ByVal bVisible As Boolean)
  Public Delegate Sub _evButtonEnableEventHandler(ByVal bEnable As Boolean)
  Public Delegate Sub _evButtonVisibleEventHandler(ByVal bVisible As Boolean)
  Public Delegate Sub _evButtonViewVisibleEventHandler(ByVal bVisible As Boolean)
  Public Delegate Sub _evCellValueNeededEventHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValueEventArgs)
  Public Delegate Sub _evCopyEventHandler()
  Public Delegate Sub _evCursorEventHandler(ByVal sender As Object)
  Public Delegate Sub _evCutEventHandler()
  Public Delegate Sub _evDeleteEventHandler()
  ''' <summary>
  ''' bStarted is ByRef so a handler can tell the raiser whether it began a drag.
  ''' </summary>
  Public Delegate Sub _evDragEventHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs, ByVal iRow As Integer, ByVal iCol As Integer, ByRef bStarted As Boolean)
  Public Delegate Sub _evDragDropEventHandler(ByVal sender As Object, ByVal iRow As Integer, ByVal iCol As Integer, ByVal bFirstRow As Boolean)
  Public Delegate Sub _evDropEndEventHandler()
  Public Delegate Sub _evDropMouseMoveEventHandler(ByVal sender As Object, ByVal x As Integer, ByVal y As Integer, ByVal iRow As Integer, ByVal iCol As Integer)
  ''' <summary>
  ''' ImageFilename is ByRef so the handler can hand a file name back to the raiser; RowIndex is a
  ''' Long here, not an Integer.
  ''' </summary>
  Public Delegate Sub _evImageEventHandler(ByVal sender As Object, ByVal RowIndex As Long, ByRef ImageFilename As String)
  Public Delegate Sub _evNestedHideEventHandler(ByVal sender As Object)
  Public Delegate Sub _evNestedResizeEventHandler(ByVal sender As Object)
  Public Delegate Sub _evNestedShow_AfterOpenEventHandler(ByVal sender As Object, ByVal dRow As DataGridViewRow)
  ''' <summary>
  ''' RowHeight is ByRef so a handler can set the height to use before the row opens.
  ''' </summary>
  Public Delegate Sub _evNestedShow_BeforeOpenEventHandler(ByVal sender As Object, ByVal dRow As DataGridViewRow, ByRef RowHeight As Long)
  Public Delegate Sub _evPasteEventHandler()
  Public Delegate Sub _evRecordTextEventHandler(ByVal sText As String)
  Public Delegate Sub _evRecordVisibleEventHandler(ByVal bVisible As Boolean)
  Public Delegate Sub _evRefreshDoneEventHandler(ByVal sender As Object)
  Public Delegate Sub _evSearchExecutedEventHandler(ByVal sender As Object)
  Public Delegate Sub _evSortChangedEventHandler()
  ''' <summary>
  ''' Both e and bHandled are ByRef, so a handler can replace the comparison arguments and report
  ''' back whether it did the comparison itself.
  ''' </summary>
  Public Delegate Sub _evSortCompareEventHandler(ByVal iColumn As Integer, ByRef e As System.Windows.Forms.DataGridViewSortCompareEventArgs, ByVal iPositionOfSort As Integer, ByRef bHandled As Boolean)

#End Region

#Region "Public Structures"
  ''' <summary>
  ''' As a Structure it is copied on every assignment, but the copies still share the one List
  ''' referenced by ValueItems.
  ''' </summary>
  Public Structure S_GridColumn
    Public Type As EnumGridColumnType
    Public HeaderText As String
    Public ValueItems As List(Of _Misc.CItem)
    Public Width As Integer
    Public FieldName As String
    Public bShowOrder As Boolean
    Public Visible As Boolean
    Public Alignment As System.Windows.Forms.DataGridViewContentAlignment
    Public Format As String
    Public DeleteZeroUnnecessary As Boolean
    Public KeepAtLeastZeroMinute As Boolean
    Public FormatDetail As EnumFormatDetail
    Public TimeFormat As _Time.modTime.EnumTimeFormat
    Public WithoutMilliseconds As Boolean
  End Structure

#End Region

#Region "Private Structures"
  Private Structure S_AsyncSearch
    Public bEnabled As Boolean
    Public bAbort As Boolean
    Public bSearch As Boolean
    Public bRefresh As Boolean
    Public oSeekInfo As S_SeekInfo
  End Structure

  Private Structure S_ColumnOrder
    Public ColumnIndex As Integer
    Public DisplayIndex As Integer
    ''' <summary>
    ''' Visible is an Integer here, unlike the Boolean in S_GridColumn.
    ''' </summary>
    Public Visible As Integer
    Public Width As Integer
  End Structure

  Private Structure S_FalseColumn
    Public bAdd As Boolean
    Public bFreeze As Boolean
    Public Name As String
  End Structure

  Private Structure S_GridSortField
    Public Fieldname As String
    Public iSortOrder As System.Windows.Forms.SortOrder
  End Structure

  Private Structure S_ImageLoaded
    Public bLoadImage As Boolean
    Public DateTime_Size As String
    Public Filename As String
    Public oImage As Image
  End Structure

  Private Structure S_MouseDown
    Public bMove As Boolean
    Public e As System.Windows.Forms.MouseEventArgs
    Public iCol As Integer
    Public iRow As Integer
    Public swStart As Stopwatch
  End Structure

  Private Structure S_Nested
    Public bGrid As Boolean
    Public bGridContainer As Boolean
    Public bShowing As Boolean
    Public bFreezeRefresh As Boolean
    Public bVisible As Boolean
    Public ColumnName As String
    Public dRow As DataGridViewRow
    Public RowControl As Object
    Public ColumnWidth As Integer
    Public RowHeightOriginal As Integer
    Public RowHeight As Integer
    Public Rect As Rectangle
  End Structure

  Private Structure S_Position
    Public Cell As Integer
    Public FirstDisplayedRow As Long
    Public Row As Long
  End Structure

  ''' <summary>
  ''' S_Private and the structures it holds are value types, so changing a field through a copy,
  ''' such as a local variable, leaves the stored value untouched; updates have to be written back
  ''' through the field itself.
  ''' </summary>
  Private Structure S_Private
    Public SortEnable As Boolean
    Public bButtonVisible As Boolean
    Public bButtonColumnLayoutVisible As Boolean
    Public bButtonSearchVisible As Boolean
    Public bButtonViewVisible As Boolean
    Public bExit As Boolean
    Public bImageLoaded As Boolean
    Public bDragStarted As Boolean
    Public bDropStarted As Boolean
    Public bRunning_ShowHideButton As Boolean
    Public bRunning_ShowRecordNumber As Boolean
    Public bFreezeNestedColumn As Boolean
    Public bChangeNestedColumn As Boolean
    Public FreezeRedraw As Boolean
    Public bFreezeRowPrePaint As Boolean
    Public FreezeSaveView As Boolean
    Public SqlFilterUser As String
    Public SqlFilter As String
    Public FieldFilterUser As String
    Public MemoryDS As DataView
    Public MemoryDS_Column As List(Of String)
    Public oFalseColumn As S_FalseColumn
    Public oAsyncSearch As S_AsyncSearch
    Public oPosition As S_Position
    Public oRecord As S_Record
    Public oSearch As S_Search
    Public oFont As Font
    Public oSort As S_Sort
    Public oView As S_View
    Public RowHeight As Integer
    Public MouseDown As S_MouseDown
    Public swImageRemove As Stopwatch
    Public swFireSortCompare As Stopwatch
  End Structure

  Private Structure S_Record
    Public dDate As DateTime
    Public Row As Long
    Public MaxRow As Long
  End Structure

  Private Structure S_Search
    Public bShow As Boolean
    Public Text As String
  End Structure

  Private Structure S_SeekInfo
    Public bFieldString As Boolean
    Public bFilter As Boolean
    Public iColumn As Integer
    Public iRow As Integer
    Public ValueToFind As String
  End Structure

  Private Structure S_Sort
    Public oColumnIndex As List(Of Integer)
    Public Sort As String
  End Structure

  Private Structure S_View
    Public bEnable As Boolean
    Public bFreezeLastFile As Boolean
    Public dLastCheck As DateTime
    Public DefaultFile As String
    Public LastFile As String
    Public Used As String
  End Structure

#End Region
End Class

''' <summary>
''' Exposes a DataGridViewRowCollection as IEnumerable(Of DataGridViewRow) so it can be looped over
''' with For Each, yielding shared rows.
''' </summary>
Friend Class UnsafeSharedRowAccessEnumerable
  Implements IEnumerable(Of DataGridViewRow)

  ''' <summary>
  ''' Created once in the constructor and reused for every enumeration.
  ''' </summary>
  Private accessEnumerator As UnsafeSharedRowAccessEnumerator = Nothing

  Public Sub New(ByVal dataGridViewRowsColl As DataGridViewRowCollection)
    Me.accessEnumerator = New UnsafeSharedRowAccessEnumerator(dataGridViewRowsColl)
  End Sub

  ''' <summary>
  ''' Returns the same enumerator object each time, not a new one. For Each does not call Reset, so
  ''' once a pass has ended, a second pass yields nothing unless rows were added or Reset was
  ''' called.
  ''' </summary>
  Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of DataGridViewRow) Implements System.Collections.Generic.IEnumerable(Of System.Windows.Forms.DataGridViewRow).GetEnumerator
    Return Me.accessEnumerator
  End Function

  ''' <summary>
  ''' The non-generic path returns the same shared object, so both interfaces advance one position.
  ''' </summary>
  Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return Me.accessEnumerator
  End Function

End Class 'EndClass UnsafeSharedRowAccessEnumerable
''' <summary>
''' 'InnerClass of DataGridViewRowCollection.UnsafeSharedRowAccessEnumerable, simulates a inner usage, but this class is not placed inside unsafe enumerable class like in the original DataGridView Code, because the SharedRow Method checks the dataGridView.Rows object and so we need the current dataGridView.Rows collection to check
''' </summary>
''' <remarks></remarks>
Friend Class UnsafeSharedRowAccessEnumerator
  Implements IEnumerator(Of DataGridViewRow)
  Implements IDisposable

  Private dataGridViewRows As DataGridViewRowCollection
  ''' <summary>
  ''' The same collection object as dataGridViewRows, viewed as IList; MoveNext reads Count through
  ''' it.
  ''' </summary>
  Private dataGridViewRowsList As IList
  ''' <summary>
  ''' -1 means before the first row; MoveNext increments it before reading a row.
  ''' </summary>
  Private currentRowIndex As Integer = -1
  ''' <summary>
  ''' Is Nothing before the first MoveNext, after Reset and after MoveNext has returned False.
  ''' </summary>
  Private currentRow As DataGridViewRow = Nothing

  Public Sub New(ByVal dataGridViewRowsColl As DataGridViewRowCollection)
    Me.dataGridViewRows = dataGridViewRowsColl
    Me.dataGridViewRowsList = Me.dataGridViewRows
  End Sub 'EndNew

  ''' <summary>
  ''' Gives whatever the last MoveNext fetched, so reading it before MoveNext or after the end
  ''' returns Nothing.
  ''' </summary>
  Public ReadOnly Property Current() As DataGridViewRow Implements System.Collections.Generic.IEnumerator(Of System.Windows.Forms.DataGridViewRow).Current
    Get
      Return Me.currentRow
    End Get
  End Property 'EndProperty

  Private ReadOnly Property Current1() As Object Implements System.Collections.IEnumerator.Current
    Get
      Return Me.currentRow
    End Get
  End Property

  Public Sub Reset() Implements System.Collections.IEnumerator.Reset
    Me.currentRow = Nothing
    Me.currentRowIndex = -1
  End Sub 'End Reset

  Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
    ' Count is read again on each call, so rows added or removed during the loop move the bound.
    ' With 3 rows, calls 1 to 3 reach indices 0, 1 and 2; on call 4, 2 + 1 = 3 is not below 3, so
    ' it returns False.
    If Me.currentRowIndex + 1 < Me.dataGridViewRowsList.Count Then
      Me.currentRowIndex += 1
      ' SharedRow returns the stored row object without unsharing it; a shared row may stand for
      ' several positions and then reports an Index of -1, so callers should rely on the loop
      ' position, not on row.Index.
      Me.currentRow = Me.dataGridViewRows.SharedRow(Me.currentRowIndex)
      Return True
    Else
      ' The index is left at the last row, so later calls keep returning False as long as Count
      ' does not grow.
      Me.currentRow = Nothing
      Return False
    End If
  End Function

#Region "IDisposable Support"

  Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        ' Rilascia altri stati (gestiti).
      End If

      ' Rilascia le risorse non gestite condivise.
    End If
    Me.disposedValue = True
  End Sub

  ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
    Dispose(True)
  End Sub
#End Region

End Class 'EndClass UnsafeSharedRowAccessEnumerator
End Namespace
