''' <summary>
''' A user control that places a DataGridView_List grid next to a docked toolbar panel. The toolbar
''' holds column-layout and view buttons, a record counter, a search box and a filter box. Toolbar
''' clicks and text-box keys are forwarded to the grid's methods. Events raised by the grid decide
''' which toolbar parts are shown or enabled and what the counter reads. _Redraw lays the toolbar
''' out from left to right, and _SetLocation fits the grid into the remaining area. Resize,
''' FontChanged and Paint all lead back to _Redraw, and nothing reaches the grid until _Add has set
''' oGrid.
''' </summary>
Public Class DataGridView_ListButton

    ''' <summary>
    ''' Builds the toolbar with every child except the panel hidden, so the grid's visibility events
    ''' alone decide what appears.
    ''' </summary>
    Public Sub New()

        Me.InitializeComponent()

        ' Together these make the control paint background and foreground in one double-buffered
        ' pass, which reduces flicker while the toolbar is redrawn.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)

        'private variables
        With stPrivate
            ' These defaults match the panel's Top dock and the buttons' colors set below. This
            ' keeps the change checks in _SearchLocation and _ButtonColor1/2 consistent with what
            ' is actually shown.
            .oSearch.Location = EnumGridSearchLocation.Top
            .ButtonColor1 = Color.LightGray
            .ButtonColor2 = Color.DarkGray

            With .oSearch
                ' Starting one day in the past puts the first keypress in the grid outside the
                ' 2-second typing window. That clears txtSearch before the first character is
                ' appended.
                .dStart = Date.UtcNow.AddDays(-1)
            End With
        End With

        'Panel
        With Me.pnlButton
            .Parent = Me
            .Name = "PNLBUTTON_GRID_" & WelsaLio_GP._Misc.modMiscellaneous._Guid_Get()
            ' The panel copies the control's BackColor here, and the BackColorChanged handler
            ' keeps it in step afterwards.
            .BackColor = Me.BackColor
            .Dock = DockStyle.Top
            .Visible = True
            .TabStop = False
        End With

        'Button
        'ColumnLayout
        With Me.btnColumnLayout
            .Parent = Me.pnlButton
            .Name = "BTNCOLUMNLAYOUT_GRID_" & WelsaLio_GP._Misc.modMiscellaneous._Guid_Get()
            ._Color1 = Color.LightGray
            ._Color2 = Color.DarkGray
            .Text = ""
            .TextImageRelation = TextImageRelation.ImageBeforeText
            .Image = My.Resources.gridOrder_16x16
            ' Stays hidden until the grid raises _evButtonColumnLayoutVisible.
            .Visible = False
            .TabStop = False
        End With
        'View
        With Me.btnViewLoad
            .Parent = Me.pnlButton
            .Name = "BTNVIEWLOAD_GRID_" & WelsaLio_GP._Misc.modMiscellaneous._Guid_Get()
            ._Color1 = Color.LightGray
            ._Color2 = Color.DarkGray
            .Text = ""
            .TextImageRelation = TextImageRelation.ImageBeforeText
            .Image = My.Resources.gridOpen_16x16
            ' The three view buttons stay hidden until the grid raises _evButtonViewVisible, which
            ' shows or hides them together.
            .Visible = False
            .TabStop = False
        End With
        With Me.btnViewDelete
            .Parent = Me.pnlButton
            .Name = "BTNVIEWDELETE_GRID_" & WelsaLio_GP._Misc.modMiscellaneous._Guid_Get()
            ._Color1 = Color.LightGray
            ._Color2 = Color.DarkGray
            .Text = ""
            .TextImageRelation = TextImageRelation.ImageBeforeText
            .Image = My.Resources.gridDelete_16x16
            .Visible = False
            .TabStop = False
        End With
        With Me.btnViewSave
            .Parent = Me.pnlButton
            .Name = "BTNVIEWSAVE_GRID_" & WelsaLio_GP._Misc.modMiscellaneous._Guid_Get()
            ._Color1 = Color.LightGray
            ._Color2 = Color.DarkGray
            .Text = ""
            .TextImageRelation = TextImageRelation.ImageBeforeText
            .Image = My.Resources.gridAdd_16x16
            .Visible = False
            .TabStop = False
        End With

        'Search
        With Me.btnSearch
            .Parent = Me.pnlButton
            .Name = "BTNSEARCH_GRID_" & WelsaLio_GP._Misc.modMiscellaneous._Guid_Get()
            ._Color1 = Color.LightGray
            ._Color2 = Color.DarkGray
            .Text = ""
            .TextImageRelation = TextImageRelation.ImageBeforeText
            .Image = My.Resources.Search_16x16
            ' The search and filter controls and the record label are shown together only by
            ' _evRecordVisible.
            .Visible = False
            .TabStop = False
        End With
        With Me.txtSearch
            .Parent = Me.pnlButton
            .Name = "TXTSEARCH_GRID_" & WelsaLio_GP._Misc.modMiscellaneous._Guid_Get()
            .Font = Me.Font
            .Text = ""
            .Visible = False
        End With

        'Filter
        With Me.btnFilter
            .Parent = Me.pnlButton
            .Name = "BTNFILTER_GRID_" & WelsaLio_GP._Misc.modMiscellaneous._Guid_Get()
            ._Color1 = Color.LightGray
            ._Color2 = Color.DarkGray
            .Text = ""
            .TextImageRelation = TextImageRelation.ImageBeforeText
            .Image = My.Resources.filter_16x16
            .Visible = False
            .TabStop = False
        End With
        With Me.txtFilter
            .Parent = Me.pnlButton
            .Name = "TXTFILTER_GRID_" & WelsaLio_GP._Misc.modMiscellaneous._Guid_Get()
            .BackColor = Color.FromArgb(168, 255, 168)
            .Font = Me.Font
            .Text = ""
            .Visible = False
        End With

        'Record
        With Me.lblRecord
            .Parent = Me.pnlButton
            .Name = "LBLRECORD_GRID_" & WelsaLio_GP._Misc.modMiscellaneous._Guid_Get()
            .Text = "0 / 0"
            .Font = Me.Font
            .TextAlign = ContentAlignment.MiddleCenter
        End With
        ' AutoSize must be off for the fixed Width and reduced Height to hold; otherwise the label
        ' would size itself to its text. _Redraw later widens it to 150.
        lblRecord.AutoSize = False
        lblRecord.Width = 100
        lblRecord.Height -= 2
        lblRecord.Visible = False

        'ToolTip
        With Me
            ' Only these five controls get tooltips here; the _Text property can replace them
            ' later. The search button and both text boxes get none.
            .oToolTip.SetToolTip(btnColumnLayout, "Column Layout")
            .oToolTip.SetToolTip(btnViewLoad, "Load View")
            .oToolTip.SetToolTip(btnViewDelete, "Delete View")
            .oToolTip.SetToolTip(btnViewSave, "Save View")
            .oToolTip.SetToolTip(btnFilter, "Filter")
        End With

        ' Lays out the toolbar straight away. oGrid is still Nothing at this point, so the
        ' _SetLocation call inside _Redraw does nothing yet.
        Me._Redraw()

    End Sub
    Private Sub Local_Finalize()

        ' bExit is set before anything is disposed. oGrid_ParentChanged reads this flag.
        stPrivate.bExit = True

        Try
            ' Each child is disposed and its reference cleared. The panel goes after the controls
            ' it contains, and the tooltip is emptied before it is disposed.
            With Me
                .btnColumnLayout.Dispose()
                .btnColumnLayout = Nothing
                .btnViewLoad.Dispose()
                .btnViewLoad = Nothing
                .btnViewDelete.Dispose()
                .btnViewDelete = Nothing
                .btnViewSave.Dispose()
                .btnViewSave = Nothing
                .lblRecord.Dispose()
                .lblRecord = Nothing
                .btnSearch.Dispose()
                .btnSearch = Nothing
                .txtSearch.Dispose()
                .txtSearch = Nothing
                .btnFilter.Dispose()
                .btnFilter = Nothing
                .txtFilter.Dispose()
                .txtFilter = Nothing
                .pnlButton.Dispose()
                .pnlButton = Nothing
                .oToolTip.RemoveAll()
                .oToolTip.Dispose()
                .oToolTip = Nothing
            End With
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Holds all per-instance state. Because S_Private is a Structure stored in a field, nested
    ''' writes such as stPrivate.oSearch.Location change the field in place.
    ''' </summary>
    Private stPrivate As S_Private

    Private Structure S_Private
        Dim bExit As Boolean
        Dim ButtonColor1 As System.Drawing.Color
        Dim ButtonColor2 As System.Drawing.Color
        Dim oSearch As S_Search

        ''' <summary>
        ''' The search text captured when txtSearch gains focus. It is compared on LostFocus to
        ''' decide whether to search again.
        ''' </summary>
        Dim lastSearch As String


    End Structure
    Private Structure S_Search
        ''' <summary>
        ''' UTC time of the last key typed into the grid. It marks the start of the 2-second
        ''' type-ahead window.
        ''' </summary>
        Dim dStart As Date
        ''' <summary>
        ''' Mirrors the panel's Dock: Top or Bottom.
        ''' </summary>
        Dim Location As DataGridView_ListButton.EnumGridSearchLocation
    End Structure

    ''' <summary>
    ''' Says on which edge the toolbar panel docks.
    ''' </summary>
    Public Enum EnumGridSearchLocation
        Top
        Bottom
    End Enum
    Public Property _ButtonColor1() As System.Drawing.Color
        Get
            Return stPrivate.ButtonColor1
        End Get
        Set(value As System.Drawing.Color)
            ' Acts only on a real change. The color is then pushed to all six toolbar buttons,
            ' each refreshed so the new color shows at once, and any exception is ignored.
            If (stPrivate.ButtonColor1 <> value) Then
                stPrivate.ButtonColor1 = value
                Try
                    With Me
                        With .btnColumnLayout
                            ._Color1 = value
                            .Refresh()
                        End With
                        With .btnSearch
                            ._Color1 = value
                            .Refresh()
                        End With
                        With .btnFilter
                            ._Color1 = value
                            .Refresh()
                        End With
                        With .btnViewDelete
                            ._Color1 = value
                            .Refresh()
                        End With
                        With .btnViewLoad
                            ._Color1 = value
                            .Refresh()
                        End With
                        With .btnViewSave
                            ._Color1 = value
                            .Refresh()
                        End With
                    End With
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property
    Public Property _ButtonColor2() As System.Drawing.Color
        Get
            Return stPrivate.ButtonColor2
        End Get
        Set(value As System.Drawing.Color)
            ' Same pattern as _ButtonColor1, but for the second button color.
            If (stPrivate.ButtonColor2 <> value) Then
                stPrivate.ButtonColor2 = value
                Try
                    With Me
                        With .btnColumnLayout
                            ._Color2 = value
                            .Refresh()
                        End With
                        With .btnSearch
                            ._Color2 = value
                            .Refresh()
                        End With
                        With .btnFilter
                            ._Color2 = value
                            .Refresh()
                        End With
                        With .btnViewDelete
                            ._Color2 = value
                            .Refresh()
                        End With
                        With .btnViewLoad
                            ._Color2 = value
                            .Refresh()
                        End With
                        With .btnViewSave
                            ._Color2 = value
                            .Refresh()
                        End With
                    End With
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property
    Public Property _SearchLocation() As EnumGridSearchLocation
        Get
            Return stPrivate.oSearch.Location
        End Get
        Set(value As EnumGridSearchLocation)
            ' Docks the panel on the chosen edge, then _SetLocation moves the grid onto the other
            ' side. For example, with a 28-pixel panel, Top puts the grid at Y = 28, while Bottom
            ' keeps it at Y = 0; both cut its height by 28.
            If (stPrivate.oSearch.Location <> value) Then
                stPrivate.oSearch.Location = value

                Select Case value
                    Case EnumGridSearchLocation.Bottom
                        Me.pnlButton.Dock = DockStyle.Bottom

                    Case Else
                        Me.pnlButton.Dock = DockStyle.Top
                End Select
                Me._SetLocation()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The text is first handed to the grid and then mirrored into the matching button's tooltip.
    ''' Two separate Try blocks mean a grid failure still lets the tooltip update. View_Button_Save
    ''' and View_Button_Cancel have no toolbar button here, so they reach the grid only.
    ''' </summary>
    Default Public WriteOnly Property _Text(Type As _Grid.DataGridView_List.EnumGridText) As String
        Set(value As String)
            Try
                Me.oGrid._Text(Type) = value
            Catch ex As Exception

            End Try

            Try
                Select Case Type
                    Case _Grid.DataGridView_List.EnumGridText.Column_Layout
                        Me.oToolTip.SetToolTip(Me.btnColumnLayout, Nothing) 'Clear the tooltip
                        Me.oToolTip.SetToolTip(Me.btnColumnLayout, value)   'Set the tooltip

                    Case _Grid.DataGridView_List.EnumGridText.View_Load
                        Me.oToolTip.SetToolTip(Me.btnViewLoad, Nothing) 'Clear the tooltip
                        Me.oToolTip.SetToolTip(Me.btnViewLoad, value)   'Set the tooltip

                    Case _Grid.DataGridView_List.EnumGridText.View_Delete
                        Me.oToolTip.SetToolTip(Me.btnViewDelete, Nothing) 'Clear the tooltip
                        Me.oToolTip.SetToolTip(Me.btnViewDelete, value)   'Set the tooltip

                    Case _Grid.DataGridView_List.EnumGridText.View_Save
                        Me.oToolTip.SetToolTip(Me.btnViewSave, Nothing) 'Clear the tooltip
                        Me.oToolTip.SetToolTip(Me.btnViewSave, value)   'Set the tooltip

                    Case _Grid.DataGridView_List.EnumGridText.Filter
                        Me.oToolTip.SetToolTip(Me.btnFilter, Nothing) 'Clear the tooltip
                        Me.oToolTip.SetToolTip(Me.btnFilter, value)   'Set the tooltip

                    Case _Grid.DataGridView_List.EnumGridText.View_Button_Save
                    Case _Grid.DataGridView_List.EnumGridText.View_Button_Cancel


                End Select

            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Makes the grid a child of this control, anchored on all four sides so it stretches with the
    ''' control. Because oGrid is the target of the Handles clauses below, assigning it also
    ''' connects the grid's events to this control.
    ''' </summary>
    Public Sub _Add(locGrid As _Grid.DataGridView_List)
        With Me
            .oGrid = locGrid
            .oGrid.Parent = Me
            .oGrid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

            Me._SetLocation()
        End With
    End Sub

    ''' <summary>
    ''' Does nothing until _Add has supplied a grid. The grid gets the full client area, minus the
    ''' panel's height when the panel is visible, and starts below the panel only when the panel is
    ''' on top. For example, a 400x300 control with a visible 28-pixel top panel gives the grid
    ''' (0,28) and 400x272; a bottom panel gives (0,0) and 400x272; a hidden panel gives (0,0) and
    ''' 400x300.
    ''' </summary>
    Private Sub _SetLocation()
        If (Me.oGrid IsNot Nothing) Then
            With Me
                Dim ptLocation As New Point(0, 0)
                Dim szSize As New Size(Me.Width, Me.Height)

                If (.pnlButton.Visible) Then
                    Select Case Me._SearchLocation
                        Case EnumGridSearchLocation.Top
                            ptLocation.Y = .pnlButton.Height

                        Case EnumGridSearchLocation.Bottom

                    End Select

                    szSize.Height -= .pnlButton.Height
                End If

                .oGrid.Location = ptLocation
                .oGrid.Size = szSize

            End With
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables all eight input controls as one group. The record label is not included.
    ''' </summary>
    Private Sub oGrid__evButtonEnable(bEnable As Boolean) Handles oGrid._evButtonEnable
        Try
            With Me
                .btnColumnLayout.Enabled = bEnable
                .btnViewLoad.Enabled = bEnable
                .btnViewDelete.Enabled = bEnable
                .btnViewSave.Enabled = bEnable
                .txtSearch.Enabled = bEnable
                .btnSearch.Enabled = bEnable
                .txtFilter.Enabled = bEnable
                .btnFilter.Enabled = bEnable
            End With
        Catch ex As Exception

        End Try
    End Sub
    Private Sub oGrid__evButtonVisible(bVisible As Boolean) Handles oGrid._evButtonVisible
        ' Showing or hiding the whole panel changes the space left for the grid, so the grid's
        ' bounds are recomputed.
        Me.pnlButton.Visible = bVisible
        Me._SetLocation()
    End Sub
    Private Sub oGrid__evButtonColumnLayoutVisible(bVisible As Boolean) Handles oGrid._evButtonColumnLayoutVisible
        Me.btnColumnLayout.Visible = bVisible

        ' Brought to the front only when shown, so it sits above overlapping siblings in the
        ' panel.
        If (bVisible) Then
            Me.btnColumnLayout.BringToFront()
        End If
    End Sub
    Private Sub oGrid__evRecordVisible(bVisible As Boolean) Handles oGrid._evRecordVisible
        ' Counter, search and filter controls always share one visibility state.
        Me.lblRecord.Visible = bVisible
        Me.btnSearch.Visible = bVisible
        Me.txtSearch.Visible = bVisible
        Me.btnFilter.Visible = bVisible
        Me.txtFilter.Visible = bVisible
    End Sub

    ''' <summary>
    ''' These click handlers hold no logic of their own; each forwards the sender to the matching
    ''' grid method.
    ''' </summary>
    Private Sub btnColumnLayout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnColumnLayout.Click
        Me.oGrid._btnColumnLayout_Click(sender)
    End Sub
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        ' Sends the current search box text along with the sender. Internal callers pass Nothing
        ' as the sender.
        Me.oGrid._btnSearch_Click(sender, Me.txtSearch.Text)
    End Sub
    Private Sub btnFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFilter.Click
        Dim bStartup As Boolean

        ' bStartup is True whenever a sender is given: a real button click, or Enter in txtFilter,
        ' which passes btnFilter. It is False for the LostFocus path, which passes Nothing.
        If (sender IsNot Nothing) Then bStartup = True

        Me.oGrid._btnFilter_Click(txtFilter.Text, bStartup)
    End Sub
    Private Sub btnViewSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewSave.Click
        Me.oGrid._btnViewSave_Click(sender)
    End Sub
    Private Sub btnViewLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewLoad.Click
        Me.oGrid._btnViewLoad_Click(sender)
    End Sub
    Private Sub btnViewDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewDelete.Click
        Me.oGrid._btnViewDelete_Click(sender)
    End Sub

    Private Sub txtSearch_GotFocus(sender As Object, e As EventArgs) Handles txtSearch.GotFocus
        ' Remembers the text on entry so LostFocus can tell whether it was edited. SelectAll lets
        ' new typing replace the old query.
        stPrivate.lastSearch = txtSearch.Text
        txtSearch.SelectAll()
    End Sub
    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyDown
        ' Ctrl+F toggles the grid's _SearchShow. Enter without Alt or Shift runs the search with a
        ' Nothing sender. e.Handled stops further processing of these keys.
        If (e.Control) Then
            Select Case e.KeyCode
                Case Keys.F
                    Me.oGrid._SearchShow = Not (Me.oGrid._SearchShow)
                    e.Handled = True
            End Select

        Else
            If (Not (e.Alt) AndAlso Not (e.Shift)) Then
                Select Case e.KeyCode
                    Case Keys.Enter
                        Me.btnSearch_Click(Nothing, Nothing)
                        e.Handled = True

                End Select
            End If
        End If
    End Sub
    Private Sub txtSearch_LostFocus(sender As Object, e As EventArgs) Handles txtSearch.LostFocus
        ' Searches again only if the text changed since focus arrived, so simply tabbing through
        ' the box does not trigger a search.
        If (stPrivate.lastSearch <> Me.txtSearch.Text) Then
            Me.btnSearch_Click(Nothing, Nothing)
        End If
    End Sub
    Private Sub txtFilter_GotFocus(sender As Object, e As EventArgs) Handles txtFilter.GotFocus
        ' Selects the whole filter so typing replaces it.
        txtFilter.SelectAll()
    End Sub
    Private Sub txtFilter_KeyDown(sender As Object, e As KeyEventArgs) Handles txtFilter.KeyDown
        ' Same keys as txtSearch_KeyDown. Here, though, Enter passes btnFilter as the sender, so
        ' the grid receives bStartup = True.
        If (e.Control) Then
            Select Case e.KeyCode
                Case Keys.F
                    Me.oGrid._SearchShow = Not (Me.oGrid._SearchShow)
                    e.Handled = True
            End Select

        Else
            If (Not (e.Alt) AndAlso Not (e.Shift)) Then
                Select Case e.KeyCode
                    Case Keys.Enter
                        Me.btnFilter_Click(Me.btnFilter, Nothing)
                        e.Handled = True

                End Select
            End If
        End If
    End Sub
    Private Sub txtFilter_LostFocus(sender As Object, e As EventArgs) Handles txtFilter.LostFocus
        ' Unlike the search box, the filter is re-applied on every focus loss, changed or not. The
        ' Nothing sender gives bStartup = False, and any exception is discarded.
        Try
            Me.btnFilter_Click(Nothing, Nothing)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Places the toolbar controls in one row, 2 pixels apart, with square buttons 1.1 times the
    ''' search box height. The search and filter boxes split whatever width is left. Positions do
    ''' not depend on Visible, so hidden controls keep their slots.
    ''' </summary>
    Public Sub _Redraw()

        Dim ptLocation As New Point()
        Dim szSize As New Size()

        Dim Space As Integer = 2
        Dim nWidth As Integer

        'Since these buttons can't be null then I can't use the control to get the index
        'Therefore I will bring them to the front to get a good-looking order
        Me.btnColumnLayout.BringToFront()
        Me.btnViewLoad.BringToFront()
        Me.btnViewDelete.BringToFront()
        Me.btnViewSave.BringToFront()
        Me.lblRecord.BringToFront()
        Me.btnSearch.BringToFront()
        Me.txtSearch.BringToFront()
        Me.btnFilter.BringToFront()
        Me.txtFilter.BringToFront()

        With Me
            ' Layout is suspended while the children move and resumed at the end, so intermediate
            ' positions do not each trigger a layout pass.
            .SuspendLayout()

            ptLocation.Y = Space
            ptLocation.X = 0

            ' The Double product is rounded on assignment to an Integer. For example, a 20-pixel
            ' text box gives 22x22 buttons.
            szSize.Width = .txtSearch.Height * 1.1
            szSize.Height = .txtSearch.Height * 1.1

            'Button ColumnLayout____________________________________________________
            With .btnColumnLayout    'First button has no guidelines
                .Location = ptLocation
                .Size = szSize
            End With

            'Button _____________________________________________________________
            With .btnViewLoad
                ptLocation.Y = Me.btnColumnLayout.Top
                ' Each button starts at the previous control's right edge plus Space. With
                ' 22-pixel buttons the X positions run 0, 24, 48, 72, and the label then starts at
                ' 96.
                ptLocation.X = Me.btnColumnLayout.Left + Me.btnColumnLayout.Width + Space

                .Size = Me.btnColumnLayout.Size
                .Location = ptLocation
            End With

            'Button _____________________________________________________________
            With .btnViewDelete
                ptLocation.Y = Me.btnColumnLayout.Top
                ptLocation.X = Me.btnViewLoad.Left + Me.btnViewLoad.Width + Space

                .Size = Me.btnColumnLayout.Size
                .Location = ptLocation
            End With

            'Button ____________________________________________________________
            With .btnViewSave
                ptLocation.Y = Me.btnColumnLayout.Top
                ptLocation.X = Me.btnViewDelete.Left + Me.btnViewDelete.Width + Space

                .Size = Me.btnColumnLayout.Size
                .Location = ptLocation
            End With

            'Label Record__________________
            With .lblRecord
                ptLocation.X = Me.btnViewSave.Left + Me.btnViewSave.Width + Space
                ' Centres the label vertically against the buttons: Top + (buttonHeight -
                ' labelHeight) / 2, rounded to an Integer.
                ptLocation.Y = Me.btnColumnLayout.Top + ((Me.btnColumnLayout.Height - .Height)) / 2

                .Location = ptLocation
                ' The width is fixed at 150 so the search controls after it always start at the
                ' same X. In the example, the search button sits at 96 + 150 + 2 = 248.
                .Width = 150
            End With

            'Button ____________________________________________________________
            With .btnSearch
                ptLocation.Y = Me.btnColumnLayout.Top
                ptLocation.X = Me.lblRecord.Left + Me.lblRecord.Width + Space

                .Size = Me.btnColumnLayout.Size
                .Location = ptLocation
            End With

            'TextBox Search ____________________________________________________
            With .txtSearch
                ptLocation.Y = Me.btnColumnLayout.Top + ((Me.btnColumnLayout.Height - .Height)) / 2
                ptLocation.X = Me.btnSearch.Left + Me.btnSearch.Width + Space
                ' Takes the width from the search box's start to the panel edge, removes one
                ' button plus 4 pixels of gaps, and halves the rest. With a 600-pixel panel and
                ' txtSearch at 272: (328 - 26) / 2 = 151. txtSearch spans 272–423, btnFilter sits
                ' at 425, and txtFilter runs from 449 to exactly 600.
                nWidth = ((Me.pnlButton.Width - ptLocation.X) - ((Me.btnColumnLayout.Size.Width + 4))) / 2

                szSize.Height = .Height
                szSize.Width = nWidth

                .Location = ptLocation
                .Size = szSize

                ' While anchored Right the box also stretches with the panel between redraws. The
                ' Paint handler detects the resulting overlap with btnFilter.
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            End With

            'Button ____________________________________________________
            With .btnFilter
                ptLocation.Y = Me.btnColumnLayout.Top
                ptLocation.X = Me.txtSearch.Left + Me.txtSearch.Width + Space

                .Size = Me.btnColumnLayout.Size
                .Location = ptLocation
            End With
            'TextBox Filter ____________________________________________________
            With .txtFilter
                ptLocation.Y = Me.txtSearch.Top
                ptLocation.X = Me.btnFilter.Left + Me.btnFilter.Width + Space

                szSize.Height = .Height
                ' Reuses nWidth so both boxes are always the same width.
                szSize.Width = nWidth

                .Location = ptLocation
                .Size = szSize

                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            End With

            ' The panel is one button tall plus Space above and below; with 22-pixel buttons that
            ' is 26. The grid is then re-fitted to the new panel height.
            .pnlButton.Height = (.btnColumnLayout.Height + (Space * 2))
            ._SetLocation()

            .ResumeLayout()

        End With
    End Sub
    Private Sub DataGridView_ListButton_BackColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.BackColorChanged
        Try
            With Me.pnlButton
                ' Keeps the panel's background matching the control's, as set in the constructor.
                .BackColor = Me.BackColor
            End With
        Catch ex As Exception

        End Try
    End Sub
    Private Sub DataGridView_ListButton_FontChanged(sender As Object, e As EventArgs) Handles MyBase.FontChanged
        ' The label and both text boxes follow the control's font. The text box height sets the
        ' button size, so the whole toolbar is laid out again.
        With Me
            'label record
            With .lblRecord
                .Font = Me.Font
                .Width = 150
            End With

            'textbox search
            With .txtSearch
                .Font = Me.Font
            End With
            'textbox filter
            With .txtFilter
                .Font = Me.Font
            End With

            ._Redraw()

        End With
    End Sub
    Private Sub oGrid_KeyDown(sender As Object, e As KeyEventArgs) Handles oGrid.KeyDown
        ' Backspace with no modifiers clears the type-ahead search text without running a search.
        If (Not (e.Control) AndAlso Not (e.Shift) AndAlso Not (e.Alt)) Then
            Select Case e.KeyCode
                Case Keys.Back
                    Me.txtSearch.Text = ""

            End Select
        End If
    End Sub
    ''' <summary>
    ''' Type-ahead from the grid: keys typed less than 2 seconds apart build up in txtSearch, and a
    ''' longer pause starts over. For example, "a" then "b" 500 ms later searches "ab", while "c" 3
    ''' seconds later searches "c".
    ''' </summary>
    Private Sub oGrid_KeyPress(sender As Object, e As KeyPressEventArgs) Handles oGrid.KeyPress
        Try
            'If the last character input was more than 2 seconds ago then clear out txtSearch
            If (WelsaLio_GP._Date.modDate._ElapsedMilliseconds(stPrivate.oSearch.dStart) > 2000) Then txtSearch.Text = ""

            'Append character to Search and set new time
            stPrivate.oSearch.dStart = Date.UtcNow
            ' Control characters are not appended, but they still reset the timer and still
            ' trigger the search below.
            If (Not Char.IsControl(e.KeyChar)) Then txtSearch.Text &= e.KeyChar

            'Perform search
            Me.btnSearch_Click(Nothing, Nothing)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Lets callers run a search as if the text had been typed and submitted.
    ''' </summary>
    Public Sub _Perform_Search(Value As String)
        Me.txtSearch.Text = Value
        Me.btnSearch_Click(Nothing, Nothing)
    End Sub
    Public Function _Get_Search() As String
        Return Me.txtSearch.Text
    End Function
    Public Function _Get_Filter() As String
        Return Me.txtFilter.Text
    End Function
    Private Sub oGrid__evButtonViewVisible(ByVal bVisible As Boolean) Handles oGrid._evButtonViewVisible
        ' The three view buttons always share one visibility state and are brought to the front
        ' when shown.
        Me.btnViewLoad.Visible = bVisible
        Me.btnViewDelete.Visible = bVisible
        Me.btnViewSave.Visible = bVisible

        If (bVisible) Then
            Me.btnViewLoad.BringToFront()
            Me.btnViewDelete.BringToFront()
            Me.btnViewSave.BringToFront()
        End If
    End Sub

    Public Function _HeightButtons() As Integer
        ' Returns the toolbar's current height: button height plus 4 after _Redraw.
        Return Me.pnlButton.Height
    End Function
    ''' <summary>
    ''' Delegates to the grid. If oGrid is Nothing or the call throws, the function ends without a
    ''' Return and yields False, the Boolean default.
    ''' </summary>
    Public Function _IsToolboxButtonsVisible() As Boolean
        Try
            Return Me.oGrid._IsToolboxButtonsVisible()
        Catch ex As Exception

        End Try
    End Function
    Private Sub oGrid_ParentChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oGrid.ParentChanged
        If (Not (stPrivate.bExit)) Then
        End If
    End Sub
    Private Sub oGrid__evRecordText(ByVal sText As String) Handles oGrid._evRecordText
        ' The grid supplies the counter text in full; it starts as "0 / 0".
        Try
            Me.lblRecord.Text = sText
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Checks whether the search and filter boxes have drifted from the layout _Redraw produces. It
    ''' triggers a redraw on any of these: txtSearch overlaps btnFilter, a gap is no longer 2
    ''' pixels, or txtFilter stops short of the panel's right edge. For example, after the panel
    ''' widens, the right-anchored txtSearch grows past btnFilter.Left and fires the first test.
    ''' </summary>
    Private Sub DataGridView_ListButton_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint
        Dim bResize As Boolean
        Dim nSpace As Integer = 2

        Try
            If ((Me.txtSearch.Left + Me.txtSearch.Width) > Me.btnFilter.Left) Then
                bResize = True
            ElseIf (Me.txtFilter.Left <> (Me.btnFilter.Left + Me.btnFilter.Width + nSpace)) Then
                bResize = True
            ElseIf (Me.txtSearch.Left <> (Me.btnSearch.Left + Me.btnSearch.Width + nSpace)) Then
                bResize = True
            ElseIf ((Me.txtSearch.Left + Me.txtSearch.Width + nSpace) < Me.btnFilter.Left) Then
                bResize = True
            ElseIf ((Me.txtFilter.Left + Me.txtFilter.Width + nSpace) < Me.pnlButton.Width) Then
                bResize = True
            End If
        Catch ex As Exception

        End Try

        If (bResize) Then
            Try
                Me._Redraw()
            Catch ex As Exception

            End Try
        End If

    End Sub
    Private Sub DataGridView_ListButton_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' Any size change recomputes the text box widths and the grid bounds from the new panel
        ' width.
        Try
            Me._Redraw()
        Catch ex As Exception

        End Try
    End Sub
End Class
