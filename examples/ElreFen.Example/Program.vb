' The library's example: one form hosting its controls.
Imports ElreFen._AudioMeter
Imports ElreFen._Button
Imports ElreFen._CheckBox
Imports ElreFen._Forms
Imports ElreFen._Grid
Imports ElreFen._MaskedTextBox
Imports ElreFen._MonthCalendarWIN
Imports ElreFen._TabControl
Imports ElreFen._TextBox
Imports WelsaLio_GP._Time.modTime

Public Module Program
    Public Sub Main()
        ' Visual styles are switched on before the form is created, since they only apply to
        ' controls whose handles are made afterwards.
        Application.EnableVisualStyles()
        Application.Run(New frmExample())
    End Sub
End Module

Public Class frmExample
    Inherits Form

    ''' <summary>
    ''' These initializers run before the body of Sub New, so every control already exists, with its
    ''' position and settings, when the constructor places them.
    ''' </summary>
    Private WithEvents btnMessage As New CButton With {.Text = "Message", .Left = 10, .Top = 10, .Width = 120, .Height = 30, ._RoundedCorner = 6}
    Private WithEvents btnDescription As New CButton With {.Text = "Description", .Left = 140, .Top = 10, .Width = 120, .Height = 30}
    Private WithEvents chkImage As New CCheckBoxImage With {._Text = "Off", ._TextChecked = "On", .Left = 280, .Top = 10, .Width = 120, .Height = 30}
    Private txtNumber As New TextBox_Input With {._Style = TextBox_Input.EnumStyleTextBox.Number, ._DecimalsNumber = 2, ._AllowMinus = True, .Left = 10, .Top = 50, .Width = 120}
    Private txtTime As New MaskedTextBox_InputTime With {.Left = 140, .Top = 50, .Width = 80}
    Private txtFile As New TextBox_File With {.Left = 10, .Top = 80, .Width = 360}
    Private pnlInfo As New CPanel With {.Left = 10, .Top = 120, .Width = 360, .Height = 60, ._RoundedCorner = 10, ._BorderSize = 1}
    Private tabMain As New CTabControl With {.Left = 10, .Top = 190, .Width = 760, .Height = 360}
    ''' <summary>
    ''' The positions of barCheck, txtFolder, oMeter and calDates are relative to the first tab page
    ''' they are added to, not to the form.
    ''' </summary>
    Private barCheck As New CBars_Check With {.Left = 10, .Top = 10, .Width = 478, .Height = 30}
    Private txtFolder As New TextBox_Folder With {.Left = 10, .Top = 50, .Width = 300, ._Title = "Choose a folder"}
    Private oMeter As New ExAudioMeter With {.Left = 500, .Top = 10, .Width = 40, .Height = 180}
    Private calDates As New CMonthCalendar With {.Left = 560, .Top = 10}
    ''' <summary>
    ''' grdPeople is never put on a page itself: _GridFill hands it to barPeople, and only barPeople
    ''' is placed on the Grid page.
    ''' </summary>
    Private grdPeople As New DataGridView_List With {.Name = "grdPeople"}
    Private barPeople As New DataGridView_ListButton With {.Dock = DockStyle.Fill}
    Private expFiles As New UC_WindowsExplorer With {.Dock = DockStyle.Fill, .FolderInitial = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)}

    Public Sub New()
        Me.Text = "ElreFen example"
        Me.Size = New Size(800, 600)
        ' Pages are reached by position, so the order of the Add calls fixes the indexes: 0 is
        ' Controls, 1 is Grid and 2 is Explorer.
        tabMain.TabPages.Add("Controls")
        ' Each of the six labels is passed as both arguments of _Add.
        For Each s In {"Day", "Week", "Month", "Year", "Decade", "Century"} : barCheck._Add(s, s) : Next
        ' _Item(0) is the Day entry, which exists only because the loop above ran first.
        barCheck._Item(0).Checked = True
        oMeter._Level({-12.0F, -30.0F})
        calDates.BoldedDateCategoryCollection.Add(New BoldedDateCategory("Work"))
        ' This BoldedDate gets its own new category object, which shares only the name Work with
        ' the one registered above; today is its date.
        calDates.BoldedDatesCollection.Add(New BoldedDate With {.Category = New BoldedDateCategory("Work"), .Value = Date.Today})
        tabMain.TabPages(0).Controls.AddRange(New Control() {barCheck, txtFolder, oMeter, calDates})
        tabMain.TabPages.Add("Grid")
        _GridFill()
        tabMain.TabPages(1).Controls.Add(barPeople)
        tabMain.TabPages.Add("Explorer")
        tabMain.TabPages(2).Controls.Add(expFiles)
        Me.Controls.AddRange(New Control() {btnMessage, btnDescription, chkImage, txtNumber, txtTime, txtFile, pnlInfo, tabMain})
    End Sub

    ''' <summary>
    ''' A few typed columns over a small table, under the grid's button bar.
    ''' </summary>
    Private Sub _GridFill()
        Dim oTable As New DataTable()
        ' The typed columns fix what each row value below must be, and the row values follow the
        ' same column order.
        oTable.Columns.Add("ID", GetType(Integer)) : oTable.Columns.Add("Name", GetType(String))
        oTable.Columns.Add("Length", GetType(Long)) : oTable.Columns.Add("Born", GetType(Date)) : oTable.Columns.Add("Active", GetType(Boolean))
        oTable.Rows.Add(1, "Carla", 3723450L, #3/4/1990#, True)
        oTable.Rows.Add(2, "Anna", 65000L, #5/6/1985#, False)
        oTable.Rows.Add(3, "Bruno", 250L, #7/8/2000#, True)
        grdPeople._ColumnAdd("ID", "ID", 40)
        grdPeople._ColumnAdd("Name", "Name", 120)
        ' Length holds the rows' Long values, shown through the time format named here with
        ' unneeded zeros removed.
        grdPeople._ColumnAddTime("Length", "Length", 100, oFormat:=EnumTimeFormat.HoursMinutesSecondsMilliseconds_1, DeleteZeroUnnecessary:=True)
        grdPeople._ColumnAddDate("Born", "Born", 90)
        grdPeople._ColumnAddCheckBox("Active", "Active", 50)
        grdPeople._DataSource = oTable.DefaultView
        grdPeople._Activate = True
        grdPeople._Sort = "Name"
        ' The views folder holds the saved views only, which the load and delete menus list: the
        ' last-view file lies beside it.
        grdPeople._ViewLastFile = IO.Path.Combine(grdPeople._ViewFolder, "grdPeople_last")
        ' This line must follow the one above: _ViewLastFile was built from the folder before
        ' Views was appended, so swapping them would move the last-view file inside Views.
        grdPeople._ViewFolder = IO.Path.Combine(grdPeople._ViewFolder, "Views")
        barPeople._Add(grdPeople)
    End Sub

    Private Sub btnMessage_Click(sender As Object, e As EventArgs) Handles btnMessage.Click
        Dim eRes = MsgBox._Question("Keep the number " & txtNumber.Text & "?")
        ' eRes is shown through ToString, so the message names whatever value _Question returned.
        MsgBox._Message("You chose " & eRes.ToString())
    End Sub

    Private Sub btnDescription_Click(sender As Object, e As EventArgs) Handles btnDescription.Click
        Dim sValue As String = pnlInfo.Text
        ' The panel text is replaced only when _Show returns True; otherwise the panel keeps its
        ' text.
        If New Description()._Show("Panel text", "Cancel", "Save", sValue) Then pnlInfo.Text = sValue
    End Sub

    Private Sub chkImage_CheckedChanged(sender As Object, e As EventArgs) Handles chkImage.CheckedChanged
        ' Checked, shown as On, disables the panel; Off enables it again.
        pnlInfo.Enabled = Not chkImage.Checked
    End Sub
End Class
