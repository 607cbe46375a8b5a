Namespace _CalendarGridView

    ''' <summary>
    ''' A grid column of dates: its cells show the date as text and edit it with a date picker.
    ''' </summary>
    Public Class CalendarColumn
        Inherits DataGridViewColumn

        Public Sub New()
            ' The base column gets a CalendarCell as its cell template, so the cells of new rows
            ' are calendar cells.
            MyBase.New(New CalendarCell())
        End Sub

        Public Overrides Property CellTemplate() As DataGridViewCell
            Get
                Return MyBase.CellTemplate
            End Get
            Set(ByVal value As DataGridViewCell)
                ' Only calendar cells may stand in this column.
                If value IsNot Nothing AndAlso Not TypeOf value Is CalendarCell Then
                    ' Nothing passes the check above and clears the template; any other cell that
                    ' is not a CalendarCell is refused here.
                    Throw New InvalidCastException("Must be a CalendarCell")
                End If
                MyBase.CellTemplate = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A cell holding a date, shown in short date format, edited by a CalendarEditingControl.
    ''' </summary>
    Public Class CalendarCell
        Inherits DataGridViewTextBoxCell

        Public Sub New()
            MyBase.New()
            ' "d" is the short date pattern of the current culture, the same text the editing
            ' control produces through ToShortDateString.
            Me.Style.Format = "d"
        End Sub

        Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As DataGridViewCellStyle)
            ' The base call runs first; the grid's EditingControl, made from EditType, is then set
            ' up with this cell's date.
            MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)

            Dim oCtl As CalendarEditingControl = TryCast(DataGridView.EditingControl, CalendarEditingControl)
            ' If the grid holds an editing control of another type, nothing more is done.
            If oCtl Is Nothing Then Exit Sub

            ' An empty cell opens the picker on today.
            Dim oValue As Object = Me.GetValue(rowIndex)
            If TypeOf oValue Is Date Then
                oCtl.Value = CDate(oValue)
            Else
                ' Any value that is not a Date, DBNull included, opens the picker on the current
                ' date and time; the Short format shows only the date.
                oCtl.Value = Date.Now
            End If
        End Sub

        Public Overrides ReadOnly Property EditType() As Type
            Get
                Return GetType(CalendarEditingControl)
            End Get
        End Property

        Public Overrides ReadOnly Property ValueType() As Type
            Get
                ' Formatted text coming back from the picker is parsed into a Date, the type
                ' declared here.
                Return GetType(Date)
            End Get
        End Property

        Public Overrides ReadOnly Property DefaultNewRowValue() As Object
            Get
                ' Rows added through the grid's new row start with the current date and time.
                Return Date.Now
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The date picker a CalendarCell is edited with.
    ''' </summary>
    Public Class CalendarEditingControl
        Inherits DateTimePicker
        Implements IDataGridViewEditingControl

        ''' <summary>
        ''' The grid assigns oGrid and iRowIndex through the interface properties below, and
        ''' bValueChanged records an edit until the grid resets it.
        ''' </summary>
        Private oGrid As DataGridView
        Private bValueChanged As Boolean = False
        Private iRowIndex As Integer

        Public Sub New()
            ' The Short format matches the cell's "d" format, so the picker and the cell show the
            ' same date text.
            Me.Format = DateTimePickerFormat.Short
        End Sub

        Public Property EditingControlFormattedValue() As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
            Get
                ' The text is built from Value in the current culture's short date pattern, so any
                ' time part is dropped.
                Return Me.Value.ToShortDateString()
            End Get
            Set(ByVal value As Object)
                ' Values that are not strings are ignored and leave the date unchanged.
                If TypeOf value Is String Then
                    Dim dValue As Date
                    ' A text that is no date leaves the picker on its date.
                    If Date.TryParse(CStr(value), dValue) Then Me.Value = dValue
                End If
            End Set
        End Property

        Public Function GetEditingControlFormattedValue(ByVal context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
            Return Me.Value.ToShortDateString()
        End Function

        Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
            ' Only the font and the drop-down calendar's colours are taken from the cell style.
            Me.Font = dataGridViewCellStyle.Font
            Me.CalendarForeColor = dataGridViewCellStyle.ForeColor
            Me.CalendarMonthBackground = dataGridViewCellStyle.BackColor
        End Sub

        Public Property EditingControlRowIndex() As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex
            Get
                Return iRowIndex
            End Get
            Set(ByVal value As Integer)
                iRowIndex = value
            End Set
        End Property

        Public Function EditingControlWantsInputKey(ByVal key As Keys, ByVal dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey
            ' The picker keeps the keys that move within the date; the grid gets the others.
            Select Case key And Keys.KeyCode
                ' Masking with KeyCode drops the modifiers, so the picker also keeps Shift+Left or
                ' Ctrl+Home.
                Case Keys.Left, Keys.Up, Keys.Down, Keys.Right, Keys.Home, Keys.End, Keys.PageDown, Keys.PageUp
                    Return True
                Case Else
                    ' For example Tab, which the grid wants, returns False and goes to the grid,
                    ' while a key the grid does not want stays with the picker.
                    Return Not dataGridViewWantsInputKey
            End Select
        End Function

        Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
        End Sub

        Public ReadOnly Property RepositionEditingControlOnValueChange() As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
            Get
                ' False tells the grid not to move or resize the control when the date changes.
                Return False
            End Get
        End Property

        Public Property EditingControlDataGridView() As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView
            Get
                Return oGrid
            End Get
            Set(ByVal value As DataGridView)
                oGrid = value
            End Set
        End Property

        ''' <summary>
        ''' OnValueChanged sets this flag; the grid reads it and sets it back.
        ''' </summary>
        Public Property EditingControlValueChanged() As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged
            Get
                Return bValueChanged
            End Get
            Set(ByVal value As Boolean)
                bValueChanged = value
            End Set
        End Property

        Public ReadOnly Property EditingPanelCursor() As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
            Get
                Return MyBase.Cursor
            End Get
        End Property

        Protected Overrides Sub OnValueChanged(ByVal eventargs As EventArgs)
            ' The grid is told the cell changed, so it keeps the new date when the edit ends.
            bValueChanged = True
            ' oGrid is Nothing until the grid assigns EditingControlDataGridView, and until then a
            ' change only sets the flag. Setting Value from code, as InitializeEditingControl
            ' does, also arrives here when the date differs.
            If oGrid IsNot Nothing Then oGrid.NotifyCurrentCellDirty(True)
            ' The base call, which raises ValueChanged, comes after the grid has been told.
            MyBase.OnValueChanged(eventargs)
        End Sub
    End Class

End Namespace
