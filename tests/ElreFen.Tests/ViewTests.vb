' The grid's views and column layout, through DataGridView_ListButton and the grid's own calls.
Imports ElreFen._Grid
Imports ElreFen._Button

''' <summary>
''' Each test builds its grid over the people table and drives views and the column layout. Any
''' helper that answers a menu or dialog is set up before the click that opens it, because that
''' click blocks in a modal loop until the menu or dialog closes.
''' </summary>
Public Class ViewTests
    Private Shared Function NewFolder() As String
        ' Gives a new path per call, so tests never read each other's view files; nothing here
        ' creates the folder.
        Return IO.Path.Combine(IO.Path.GetTempPath(), "elrefen_views_" & Guid.NewGuid().ToString("N"))
    End Function

    ''' <summary>
    ''' The grid over the people table, in a button bar.
    ''' </summary>
    Private Shared Function NewBar(oGrid As DataGridView_List) As DataGridView_ListButton
        ' At 620 wide the bar fits inside the 640-wide form that Host makes.
        Dim oBar As New DataGridView_ListButton With {.Width = 620, .Height = 300}
        ' The bar takes the grid as a child, which is why the tests later get the bar back through
        ' oGrid.Parent.
        oBar._Add(oGrid)
        Return oBar
    End Function

    ''' <summary>
    ''' Clicks, with the real pointer, item iItem of the popup menu the next CMenu opens under
    ''' oOwner: items 22 pixels high from y 2, the separator after the first item 7 pixels.
    ''' </summary>
    Private Shared Sub OnMenu(oOwner As Control, iItem As Integer, Optional bSeparator As Boolean = True)
        ' The 400 ms delay lets the popup open first; the tick then fires on this thread while the
        ' click that opened the menu is still pumping messages.
        Dim oTmr As New Timer With {.Interval = 400}
        AddHandler oTmr.Tick, Sub()
                                  oTmr.Stop()
                                  oTmr.Dispose()
                                  ' Aims at the middle of the item. Item 0 gives 2+0+11 = 13. Item
                                  ' 1, past the separator, gives 2+22+11+7 = 42.
                                  Dim y = 2 + 22 * iItem + 11 + If(bSeparator AndAlso iItem > 0, 7, 0)
                                  ' The point is relative to the owner and lies below its bottom
                                  ' edge, so this relies on the menu opening just under the owner.
                                  XInput.Click(oOwner, New Point(20, oOwner.Height + y))
                              End Sub
        oTmr.Start()
    End Sub

    ''' <summary>
    ''' Answers the Description dialog with sName and Save.
    ''' </summary>
    Private Shared Sub OnName(sName As String, Optional sSave As String = "Save")
        ' Takes the dialog's first TextBox as the name field and presses the button whose text is
        ' sSave.
        OnDialog(Sub(f)
                     f.Controls.OfType(Of TextBox)().First().Text = sName
                     Find(Of CButton)(f, sSave).PerformClick()
                 End Sub)
    End Sub

    ''' <summary>
    ''' Pumps until the control is visible, giving up silently after 5 seconds, so a timeout only
    ''' shows up in the checks that follow.
    ''' </summary>
    Private Shared Sub WaitVisible(oControl As Control)
        Dim oWatch = Stopwatch.StartNew()
        While Not oControl.Visible AndAlso oWatch.ElapsedMilliseconds < 5000
            Pump()
        End While
    End Sub

    <Fact>
    Public Sub Views_SaveLoadDeleteFromTheBar()
        Dim sFolder = NewFolder()
        Dim oGrid = NewGrid(NewTable().DefaultView)
        oGrid._ViewFolder = sFolder
        Using oForm = Host(NewBar(oGrid))
            Dim oBar = DirectCast(oGrid.Parent, DataGridView_ListButton)
            ' The bar's buttons are waited for before any of them is clicked.
            WaitVisible(oBar.btnViewSave)
            oGrid.Columns("Name").Width = 150
            oGrid.Columns("Kind").Visible = False
            oGrid.Columns("Born").DisplayIndex = 3
            ' Reads the index back after setting it, so the check compares against what the grid
            ' actually kept.
            Dim iBorn = oGrid.Columns("Born").DisplayIndex
            oGrid._Sort = "Name DESC"
            OnName("wide")
            oBar.btnViewSave.PerformClick()
            Dim oXml As New Xml.XmlDocument()
            oXml.Load(IO.Path.Combine(sFolder, "wide.xml"))
            ' Reads the text of one Key under one Header of the saved XML; for example,
            ' Key("Sort", "Value") gives the saved sort.
            Dim Key = Function(sHeader As String, sKey As String) oXml.SelectSingleNode("//Header[@Name='" & sHeader & "']/Key[@Name='" & sKey & "']").InnerText
            ' Columns are saved under headers named "Column" plus the column's index, not its
            ' name.
            Dim sName = "Column" & oGrid.Columns("Name").Index, sKind = "Column" & oGrid.Columns("Kind").Index
            Assert.Equal("Name DESC", Key("Sort", "Value"))
            Assert.Equal(oGrid.RowTemplate.Height.ToString, Key("Row", "Height"))
            Assert.Equal(oGrid.ColumnHeadersHeight.ToString, Key("ColumnHeader", "Height"))
            ' Visible is written as "1" or "0".
            Assert.Equal({"Name", "150", "1"}, {Key(sName, "Name"), Key(sName, "Width"), Key(sName, "Visible")})
            Assert.Equal("0", Key(sKind, "Visible"))
            Assert.Equal(iBorn.ToString, Key("Column" & oGrid.Columns("Born").Index, "DisplayIndex"))
            Assert.Equal("wide", oGrid._ViewUsed)

            ' <Default> brings the design layout back, the saved view brings its own.
            OnMenu(oBar.btnViewLoad, 0)
            oBar.btnViewLoad.PerformClick()
            ' Loading <Default> leaves no view in use and restores the design width of 100.
            Assert.Equal("", oGrid._ViewUsed)
            Assert.Equal(100, oGrid.Columns("Name").Width)
            Assert.True(oGrid.Columns("Kind").Visible)
            ' The sort is cleared so the check below proves the load brought it back.
            oGrid._Sort = ""
            OnMenu(oBar.btnViewLoad, 1)
            oBar.btnViewLoad.PerformClick()
            Assert.Equal("wide", oGrid._ViewUsed)
            Assert.Equal(150, oGrid.Columns("Name").Width)
            Assert.False(oGrid.Columns("Kind").Visible)
            Assert.Equal(iBorn, oGrid.Columns("Born").DisplayIndex)
            Assert.Equal("Name DESC", oGrid._Sort)

            ' The view in use is deleted after a Yes.
            Dim sQuestion As String = Nothing
            ' The delete menu has no <Default> entry and so no separator; "wide" is its item 0.
            OnMenu(oBar.btnViewDelete, 0, False)
            OnDialog(Sub(f)
                         ' The confirmation text is read from the dialog's first TextBox before
                         ' Yes is pressed.
                         sQuestion = f.Controls.OfType(Of TextBox)().First().Text
                         Find(Of CButton)(f, "Yes").PerformClick()
                     End Sub)
            oBar.btnViewDelete.PerformClick()
            Assert.Equal("Delete wide", sQuestion)
            Assert.False(IO.File.Exists(IO.Path.Combine(sFolder, "wide.xml")))
            Assert.Equal("", oGrid._ViewUsed)
        End Using
    End Sub
    <Fact>
    Public Sub Views_ByName_DefaultFileAtStart_LastFileAfterUserChanges()
        Dim sFolder = NewFolder()
        ' The paths carry no extension; the grid adds ".xml", as the File.Exists check below
        ' shows.
        Dim sDefault = IO.Path.Combine(sFolder, "narrow"), sLast = IO.Path.Combine(sFolder, "last")
        Dim oGrid = NewGrid(NewTable().DefaultView)
        oGrid._ViewFolder = sFolder
        Using oForm = Host(oGrid)
            oGrid.Columns("Name").Width = 140
            ' Saving takes a bare name and writes it into _ViewFolder, while loading takes the
            ' full path without extension.
            oGrid._Perform_ViewSave("narrow")
            oGrid.Columns("Name").Width = 100
            oGrid._Perform_ViewLoad(sDefault, False)
            Assert.Equal(140, oGrid.Columns("Name").Width)
        End Using

        ' The default view loads at start; a sort and a resize by the user go to the last file.
        Dim iId As Integer
        oGrid = NewGrid(NewTable().DefaultView)
        Using oForm = Host(oGrid)
            ' Setting the default file loads it at once, which the next assertion checks.
            oGrid._ViewDefaultFile = sDefault
            Assert.Equal(140, oGrid.Columns("Name").Width)
            oGrid._ViewLastFile = sLast
            ' Row -1 is the header, so this real click sorts by Born, and that user change writes
            ' the last file.
            XInput.Click(oGrid, CellPoint(oGrid, "Born", -1))
            Assert.True(IO.File.Exists(sLast & ".xml"))
            Dim oRect = oGrid.GetCellDisplayRectangle(oGrid.Columns("ID").Index, -1, False)
            ' Drags the right edge of the ID header 30 pixels to the right. A real pointer is not
            ' exact, so the width is only checked against a range.
            XInput.Drag(oGrid, New Point(oRect.Right - 1, oRect.Y + oRect.Height \ 2), oGrid, New Point(oRect.Right + 30, oRect.Y + oRect.Height \ 2))
            iId = oGrid.Columns("ID").Width
            Assert.InRange(iId, 60, 90)
        End Using

        ' The last file comes before the default one.
        oGrid = NewGrid(NewTable().DefaultView)
        Using oForm = Host(oGrid)
            ' The last file is set before the default one, yet its sort and widths still win, and
            ' the Name width of 140 still comes from the default view.
            oGrid._ViewLastFile = sLast
            oGrid._ViewDefaultFile = sDefault
            Assert.Equal("Born", oGrid._Sort)
            Assert.Equal(iId, oGrid.Columns("ID").Width)
            Assert.Equal(140, oGrid.Columns("Name").Width)
        End Using
    End Sub
    <Fact>
    Public Sub Example_LastViewFileIsNotListedAsAView()
        Using oForm As New ElreFen.Example.frmExample()
            oForm.Show()
            Pump()
            ' Member reaches the form's non-public designer field.
            Dim oGrid = DirectCast(Member(oForm, "grdPeople"), DataGridView_List)
            Try
                ' A sort writes the last view; the load and delete menus list the views folder.
                oGrid._Sort = "ID"
                Assert.True(IO.File.Exists(oGrid._ViewLastFile & ".xml"))
                ' _FileViewList fills its array argument; when it is called through reflection,
                ' the new array comes back in oArgs(0).
                Dim oArgs = New Object() {New String() {}}
                oGrid.GetType().GetMethod("_FileViewList", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(oGrid, oArgs)
                ' Both sides are made full paths, so relative and absolute spellings of the same
                ' file compare equal.
                Assert.DoesNotContain(IO.Path.GetFullPath(oGrid._ViewLastFile & ".xml"), DirectCast(oArgs(0), String()).Select(Function(f) IO.Path.GetFullPath(f)))
            Finally
                ' Removes the last file even when an assertion fails, so it does not carry over
                ' into the next run.
                IO.File.Delete(oGrid._ViewLastFile & ".xml")
            End Try
        End Using
    End Sub
    <Fact>
    Public Sub ColumnLayout_DialogHidesAndOrdersColumns()
        Dim oGrid = NewGrid(NewTable().DefaultView)
        Using oForm = Host(NewBar(oGrid))
            Dim oBar = DirectCast(oGrid.Parent, DataGridView_ListButton)
            WaitVisible(oBar.btnColumnLayout)
            ' The callback stores what it sees, and these are checked only after PerformClick
            ' returns once the dialog closes.
            Dim vShown As String() = Nothing, sHide As String = Nothing
            OnDialog(Sub(f)
                         Dim lstShow = DirectCast(f.Controls.Find("lstToShow", True)(0), ListBox)
                         vShown = lstShow.Items.Cast(Of Object).Select(Function(o) o.ToString()).ToArray()
                         sHide = f.Controls.Find("lblToHide", True)(0).Text
                         lstShow.SetSelected(Array.IndexOf(vShown, "Kind"), True)
                         DirectCast(f.Controls.Find("btnMoveToHide", True)(0), Button).PerformClick()
                         ' With Kind gone the list is ID, Name, Length, Born, Active, so index 3
                         ' is Born and index 2 is Length; dragging Born onto Length puts it first.
                         Dim rBorn = lstShow.GetItemRectangle(3), rLength = lstShow.GetItemRectangle(2)
                         XInput.Drag(lstShow, New Point(10, rBorn.Y + 3), lstShow, New Point(10, rLength.Y + 3))
                         Find(Of CButton)(f, "Save").PerformClick()
                     End Sub)
            oBar.btnColumnLayout.PerformClick()
            Assert.Equal({"ID", "Name", "Length", "Born", "Active", "Kind"}, vShown)
            Assert.Equal("Hide", sHide)
            Assert.False(oGrid.Columns("Kind").Visible)
            ' Columns with an empty header are left out of the visible order.
            Assert.Equal({"ID", "Name", "Born", "Length", "Active"}, oGrid.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible AndAlso c.HeaderText <> "").OrderBy(Function(c) c.DisplayIndex).Select(Function(c) c.Name))
        End Using
    End Sub

    <Fact>
    Public Sub Texts_CaptionsOfDialogsAndTooltipsOfTheBar()
        Dim oGrid = NewGrid(NewTable().DefaultView)
        Using oForm = Host(NewBar(oGrid))
            Dim oBar = DirectCast(oGrid.Parent, DataGridView_ListButton)
            ' Texts set through the bar's indexer show up at once in its tooltips.
            oBar(DataGridView_List.EnumGridText.View_Save) = "Salva vista"
            oBar(DataGridView_List.EnumGridText.Filter) = "Filtro"
            oBar(DataGridView_List.EnumGridText.View_Button_Save) = "Salva"
            oBar(DataGridView_List.EnumGridText.View_Button_Cancel) = "Annulla"
            oGrid._Text(DataGridView_List.EnumGridText.View) = "Vista"
            oGrid._Text(DataGridView_List.EnumGridText.Column_Hide) = "Nascondi"
            Assert.Equal("Salva vista", oBar.oToolTip.GetToolTip(oBar.btnViewSave))
            Assert.Equal("Filtro", oBar.oToolTip.GetToolTip(oBar.btnFilter))
            WaitVisible(oBar.btnViewSave)

            Dim vCaption As New List(Of String)
            OnDialog(Sub(f)
                         vCaption.AddRange({f.Text, f.Controls.Find("lblToHide", True)(0).Text, f.Controls.Find("lblToShow", True)(0).Text})
                         Find(Of CButton)(f, "Annulla").PerformClick()
                     End Sub)
            oBar.btnColumnLayout.PerformClick()
            OnDialog(Sub(f)
                         vCaption.Add(f.Text)
                         Find(Of CButton)(f, "Annulla").PerformClick()
                     End Sub)
            oBar.btnViewSave.PerformClick()
            ' The column dialog's caption is the View text followed by a space, and "Show" keeps
            ' its default because it was never set.
            Assert.Equal({"Vista ", "Nascondi", "Show", "Vista"}, vCaption)
        End Using
    End Sub
End Class
