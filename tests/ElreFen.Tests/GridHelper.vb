' Helpers that build a DataGridView_List over a small table and drive it with mouse and keys.
Imports System.Reflection
Imports ElreFen._Grid
Imports WelsaLio_GP._Time.modTime

Public Module GridHelper
    Public Function NewTable() As DataTable
        Dim oTable As New DataTable("People")
        oTable.Columns.Add("ID", GetType(Integer))
        oTable.Columns.Add("Name", GetType(String))
        oTable.Columns.Add("Length", GetType(Long))
        oTable.Columns.Add("Born", GetType(Date))
        oTable.Columns.Add("Active", GetType(Boolean))
        oTable.Columns.Add("Kind", GetType(Integer))
        oTable.Rows.Add(1, "Carla", 3723450L, #3/4/1990#, True, 1)
        oTable.Rows.Add(2, "Anna", -1500L, #5/6/1985#, False, 2)
        oTable.Rows.Add(3, "Bruno", 65000L, #7/8/2000#, True, 1)
        oTable.Rows.Add(4, "Dario", 250L, #1/2/1970#, False, 2)
        oTable.Rows.Add(5, "Elena", 0L, #9/10/1995#, True, 1)
        Return oTable
    End Function

    ''' <summary>
    ''' A named grid with ID, Name, Length (clock text), Born, Active and Kind (combo) columns over
    ''' oView, activated.
    ''' </summary>
    Public Function NewGrid(oView As DataView) As DataGridView_List
        Dim oGrid As New DataGridView_List With {.Name = "grdPeople", .Width = 600, .Height = 200}
        oGrid._ColumnAdd("ID", "ID", 40)
        oGrid._ColumnAdd("Name", "Name", 100)
        oGrid._ColumnAddTime("Length", "Length", 100, oFormat:=EnumTimeFormat.HoursMinutesSecondsMilliseconds_1)
        oGrid._ColumnAddDate("Born", "Born", 90)
        oGrid._ColumnAddCheckBox("Active", "Active", 50)
        oGrid._ColumnAddComboBox("Kind", "Kind", 80)
        oGrid._DataSource = oView
        oGrid._Activate = True
        Return oGrid
    End Function

    Private Sub CallProtected(oControl As Control, sMethod As String, ParamArray oArgs As Object())
        Dim oMethod = GetType(Control).Assembly.GetType("System.Windows.Forms.DataGridView").GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, oArgs.Select(Function(o) o.GetType()).ToArray(), Nothing)
        If oMethod Is Nothing Then oMethod = GetType(Control).GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, oArgs.Select(Function(o) o.GetType()).ToArray(), Nothing)
        oMethod.Invoke(oControl, oArgs)
    End Sub

    ''' <summary>
    ''' Presses and releases a mouse button at a client point, as the window would get it.
    ''' </summary>
    Public Sub MouseClick(oGrid As DataGridView, oPoint As Point, Optional eButton As MouseButtons = MouseButtons.Left)
        Dim e As New MouseEventArgs(eButton, 1, oPoint.X, oPoint.Y, 0)
        CallProtected(oGrid, "OnMouseDown", e)
        CallProtected(oGrid, "OnMouseUp", e)
        CallProtected(oGrid, "OnMouseClick", e)
        CallProtected(oGrid, "OnClick", CType(e, EventArgs))
        Pump()
    End Sub

    Public Sub MouseDown(oGrid As DataGridView, oPoint As Point)
        CallProtected(oGrid, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, oPoint.X, oPoint.Y, 0))
    End Sub

    Public Sub MouseMove(oGrid As DataGridView, oPoint As Point)
        CallProtected(oGrid, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, oPoint.X, oPoint.Y, 0))
    End Sub

    Public Sub MouseUp(oGrid As DataGridView, oPoint As Point)
        CallProtected(oGrid, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, oPoint.X, oPoint.Y, 0))
    End Sub

    ''' <summary>
    ''' The centre of a cell (row -1 is the header) in client coordinates.
    ''' </summary>
    Public Function CellPoint(oGrid As DataGridView, sColumn As String, iRow As Integer) As Point
        Dim oRect = oGrid.GetCellDisplayRectangle(oGrid.Columns(sColumn).Index, iRow, False)
        Return New Point(oRect.X + oRect.Width \ 2, oRect.Y + oRect.Height \ 2)
    End Function

    ''' <summary>
    ''' Sends a key down to the focused grid the way the message loop does: command keys, then
    ''' dialog keys unless the control takes the key as input, then the key events.
    ''' </summary>
    Public Sub PressKey(oGrid As Control, eKey As Keys)
        oGrid.Focus()
        Dim oFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim oMsg = Message.Create(oGrid.Handle, &H100, New IntPtr(eKey And Keys.KeyCode), IntPtr.Zero)
        Dim oArgs = New Object() {oMsg, eKey}
        If CBool(oGrid.GetType().GetMethod("ProcessCmdKey", oFlags).Invoke(oGrid, oArgs)) Then Pump() : Exit Sub
        If Not CBool(oGrid.GetType().GetMethod("IsInputKey", oFlags).Invoke(oGrid, New Object() {eKey})) AndAlso
            CBool(oGrid.GetType().GetMethod("ProcessDialogKey", oFlags).Invoke(oGrid, New Object() {eKey})) Then Pump() : Exit Sub
        CallProtected(oGrid, "OnKeyDown", New KeyEventArgs(eKey))
        Pump()
    End Sub

    ''' <summary>
    ''' Lets the form run for iMilliseconds, its timers included.
    ''' </summary>
    Public Sub Wait(iMilliseconds As Integer)
        Dim oWatch = Stopwatch.StartNew()
        While oWatch.ElapsedMilliseconds < iMilliseconds
            Pump()
        End While
    End Sub

    Public Function Formatted(oGrid As DataGridView, sColumn As String, iRow As Integer) As Object
        Return oGrid.Rows(iRow).Cells(sColumn).FormattedValue
    End Function
End Module
