Imports ElreFen._WindowsExplorer

Public Class UC_WindowsExplorerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own uniquely named folder
    ''' and its own explorer.
    ''' </summary>
    Private ReadOnly sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "ElreFenExplorer" & Guid.NewGuid.ToString("N"))
    Private ReadOnly oExp As New UC_WindowsExplorer With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' The list and the tree are looked up inside the explorer once, when the instance is built.
    ''' </summary>
    Private ReadOnly oList As ListView = Find(Of ListView)(oExp)
    Private ReadOnly oTree As ExpTree = Find(Of ExpTree)(oExp)
    Private oForm As Form

    ' Folders Alpha (holding Sub) and beta, files a.abc (100 bytes) and b.txt (2048), hidden .hid and .h.txt.
    Public Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(sDir, "Alpha", "Sub"))
        IO.Directory.CreateDirectory(IO.Path.Combine(sDir, "beta"))
        IO.Directory.CreateDirectory(IO.Path.Combine(sDir, ".hid"))
        IO.File.WriteAllBytes(IO.Path.Combine(sDir, "a.abc"), New Byte(99) {})
        IO.File.WriteAllBytes(IO.Path.Combine(sDir, "b.txt"), New Byte(2047) {})
        IO.File.WriteAllText(IO.Path.Combine(sDir, ".h.txt"), "x")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If oForm IsNot Nothing Then oForm.Dispose()
        ' Deletes the folder tree recursively, including anything a test added to it.
        IO.Directory.Delete(sDir, True)
    End Sub

    ''' <summary>Hosts the explorer (with any other controls) and waits for FolderInitial's listing.</summary>
    Private Sub Open(ParamArray oOthers As Control())
        oForm = Host(New Control() {oExp}.Concat(oOthers).ToArray())
        oForm.Size = New Size(1000, 600)
        oExp.FolderInitial = sDir
        ' The listing arrives in the background, so opening waits until b.txt shows up.
        WaitFor(Function() Names().Contains("b.txt"))
    End Sub

    Private Sub WaitFor(oDone As Func(Of Boolean))
        Dim dEnd = Date.Now.AddSeconds(10)
        ' Pumps messages for up to 10 seconds. The final assert puts the current list into the
        ' failure message.
        Do Until oDone() OrElse Date.Now > dEnd
            Pump()
        Loop
        Assert.True(oDone(), "timed out; list: " & String.Join(",", Names()))
    End Sub

    Private Function Names() As String()
        ' The list is virtual, so each Items(i) is fetched on request, and only the first
        ' VirtualListSize rows exist.
        Return Enumerable.Range(0, oList.VirtualListSize).Select(Function(i) oList.Items(i).Text).ToArray()
    End Function

    Private Function RowPoint(iRow As Integer) As Point
        Dim r = oList.Items(iRow).Bounds
        ' A point 30 pixels in from the row's left edge, at its vertical middle, which lands on
        ' the Name text.
        Return New Point(r.Left + 30, r.Top + r.Height \ 2)
    End Function

    Private Sub ClickHeader(iColumn As Integer)
        ' The x position is the sum of the widths of the preceding columns plus 20 pixels, and y
        ' is 5 pixels down, inside that column's header.
        Dim x = oList.Columns.Cast(Of ColumnHeader).Take(iColumn).Sum(Function(c) c.Width) + 20
        Click(oList, New Point(x, 5))
    End Sub

    <Fact>
    Public Sub Browse_ListsFoldersThenFiles_WithDetails_SkipsHidden()
        Open()
        Assert.Equal(sDir, CType(oTree.SelectedNode.Tag, CShItem).Path)
        ' Folders come before files, and names starting with a dot are left out.
        Assert.Equal({"Alpha", "beta", "a.abc", "b.txt"}, Names())
        Dim oFile = oList.Items(3), oFolder = oList.Items(0)
        Assert.Equal(CStr(IO.File.GetLastWriteTime(IO.Path.Combine(sDir, "b.txt"))), oFile.SubItems(1).Text)
        ' b.txt holds 2048 bytes and shows as "2 KB", while a.abc's 100 bytes show as "100 Bytes".
        Assert.Equal("2 KB", oFile.SubItems(2).Text)
        ' The type is "File " followed by the extension in upper case.
        Assert.Equal("File .TXT", oFile.SubItems(3).Text)
        Assert.Equal("100 Bytes", oList.Items(2).SubItems(2).Text)
        ' Folders show no size and the type "File folder".
        Assert.Equal("", oFolder.SubItems(2).Text)
        Assert.Equal("File folder", oFolder.SubItems(3).Text)
        Assert.NotEqual(oFolder.ImageIndex, oFile.ImageIndex)
        Assert.NotNull(oList.SmallImageList.Images(oFile.ImageIndex))
        ' The tree also leaves out the hidden .hid folder.
        Assert.DoesNotContain(oTree.SelectedNode.Nodes.Cast(Of TreeNode), Function(n) n.Text = ".hid")
    End Sub

    <Fact>
    Public Sub FolderInitial_Missing_KeepsValue_ListsNearestFolder()
        Open()
        ' This path does not exist. The property keeps it as given, while the tree selects its
        ' nearest existing ancestor, beta.
        oExp.FolderInitial = IO.Path.Combine(sDir, "beta", "gone")
        Assert.Equal(IO.Path.Combine(sDir, "beta", "gone"), oExp.FolderInitial)
        Assert.Equal("beta", oTree.SelectedNode.Text)
    End Sub

    <Fact>
    Public Sub TreeRoot_ListsTheDrives()
        Open()
        oTree.SelectedNode = oTree.Nodes(0)
        ' Selecting the root lists the drives, and the wait ends once an entry named "/" appears.
        WaitFor(Function() Names().Contains("/"))
        Assert.Equal(CShItem.strMyComputer, oTree.Nodes(0).Text)
        ' No drive entry shows a Modified value.
        Assert.All(Enumerable.Range(0, oList.VirtualListSize), Sub(i) Assert.Equal("", oList.Items(i).SubItems(1).Text))
    End Sub

    <Fact>
    Public Sub DoubleClickFolder_SelectsItInTree_AndListsIt()
        Open()
        ' A double click on row 0, Alpha, opens that folder.
        Click(oList, RowPoint(0), 2)
        WaitFor(Function() Names().SequenceEqual({"Sub"}))
        Assert.Equal(IO.Path.Combine(sDir, "Alpha"), CType(oTree.SelectedNode.Tag, CShItem).Path)
    End Sub

    <Fact>
    Public Sub ViewMenu_SetsView_Refresh_RereadsTree()
        Open()
        Dim oMenu = Find(Of MenuStrip)(oExp)
        Dim oView = CType(oMenu.Items(0), ToolStripMenuItem)
        ' Entries 0 to 3 of the View menu map to LargeIcon, SmallIcon, List and Details.
        For Each oCase In {Tuple.Create(0, View.LargeIcon), Tuple.Create(1, View.SmallIcon), Tuple.Create(2, View.List), Tuple.Create(3, View.Details)}
            oView.DropDownItems(oCase.Item1).PerformClick()
            Assert.Equal(oCase.Item2, oList.View)
        Next
        ' Expanding first loads the node's children, so Gamma appearing later shows that Refresh
        ' rereads them.
        oTree.SelectedNode.Expand()
        IO.Directory.CreateDirectory(IO.Path.Combine(sDir, "Gamma"))
        oMenu.Items(1).PerformClick()
        WaitFor(Function() Names().Contains("Gamma"))
        oTree.SelectedNode.Expand()
        Assert.Equal({"Alpha", "beta", "Gamma"}, oTree.SelectedNode.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
    End Sub

    <Fact>
    Public Sub HeaderClick_SortsByColumn_SecondClickReverses_FoldersFirst()
        ' c.dat's 10 bytes make it the smallest file, ahead of a.abc (100) and b.txt (2048).
        IO.File.WriteAllBytes(IO.Path.Combine(sDir, "c.dat"), New Byte(9) {})
        Open()
        ClickHeader(2)
        ' The first click on Size sorts ascending with folders first. Folders have no size, so
        ' either order of the two folders is accepted.
        WaitFor(Function() Names().SequenceEqual({"Alpha", "beta", "c.dat", "a.abc", "b.txt"}) OrElse Names().SequenceEqual({"beta", "Alpha", "c.dat", "a.abc", "b.txt"}))
        Dim iMark = oList.Columns(2).ImageIndex
        Assert.Equal(-1, oList.Columns(0).ImageIndex)
        Assert.True(iMark >= 0)
        ClickHeader(2)
        ' Skip(2) passes over the folders, which stay first; only the files reverse.
        Assert.Equal({"b.txt", "a.abc", "c.dat"}, Names().Skip(2))
        ' The header's sort mark changes with the direction.
        Assert.NotEqual(iMark, oList.Columns(2).ImageIndex)
        ClickHeader(0)
        ClickHeader(0)
        ' Two clicks on Name give descending order: folders still come first with beta before
        ' Alpha, then c.dat, b.txt and a.abc.
        Assert.Equal({"beta", "Alpha", "c.dat", "b.txt", "a.abc"}, Names())
    End Sub

    <Fact>
    Public Sub Typing_SelectsFirstMatch_OnSortedColumn()
        Open()
        Click(oList, RowPoint(0))
        Type("b")
        ' "b" selects index 1, beta, the first name starting with b, ahead of b.txt.
        Assert.Equal({1}, oList.SelectedIndices.Cast(Of Integer))
        ClickHeader(2)
        Click(oList, RowPoint(0))
        Threading.Thread.Sleep(1100) ' lets the list forget the text typed before
        ' With the list sorted by Size, "2" matches b.txt's "2 KB", so typing searches the sorted
        ' column.
        Type("2")
        Assert.Equal("b.txt", oList.Items(oList.SelectedIndices(0)).Text)
    End Sub

    <Fact>
    Public Sub DragItems_DropsTheirPaths_AndRaisesCursor()
        Dim oTarget As New TextBox With {.Dock = DockStyle.Bottom, .AllowDrop = True}
        Dim vDropped As String() = Nothing, iCursor As Integer
        AddHandler oTarget.DragEnter, Sub(s, e) e.Effect = DragDropEffects.Copy
        AddHandler oTarget.DragDrop, Sub(s, e) vDropped = CType(e.Data.GetData(DataFormats.FileDrop), String())
        AddHandler oExp._evCursor, Sub(s) iCursor += 1
        Open(oTarget)
        ' Drags row 3, b.txt, onto the text box.
        Drag(oList, RowPoint(3), oTarget, New Point(10, 5))
        ' The drop carries the file's full path as FileDrop data.
        Assert.Equal({IO.Path.Combine(sDir, "b.txt")}, vDropped)
        Assert.True(iCursor > 0)
    End Sub

    <Fact>
    Public Sub DragCancelledByEvDrag_DropsNothing()
        Dim oTarget As New TextBox With {.Dock = DockStyle.Bottom, .AllowDrop = True}
        Dim bDropped As Boolean, iDrags As Integer
        AddHandler oTarget.DragEnter, Sub(s, e) e.Effect = DragDropEffects.Copy
        AddHandler oTarget.DragDrop, Sub(s, e) bDropped = True
        ' Cancelling in _evDrag stops the drag before any drop happens.
        AddHandler oExp._evDrag, Sub(s, e, ByRef bCancel)
                                     iDrags += 1
                                     bCancel = True
                                 End Sub
        Open(oTarget)
        Drag(oList, RowPoint(3), oTarget, New Point(10, 5))
        Assert.Equal(1, iDrags)
        Assert.False(bDropped)
    End Sub

    <Fact>
    Public Sub Caption_SetsMenuAndColumnTexts()
        ' Runs without hosting: the captions are set and read without a form or a listing.
        Dim oMenu = Find(Of MenuStrip)(oExp)
        Assert.Equal({"View", "Refresh"}, oMenu.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
        Assert.Equal({"Large icon", "Small icon", "List", "Detail"}, CType(oMenu.Items(0), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text))
        Assert.Equal({"Name", "Modified", "Size", "Type"}, oList.Columns.Cast(Of ColumnHeader).Take(4).Select(Function(c) c.Text))
        ' The indexer keyed by EnumCaption changes the matching header or menu text.
        oExp(UC_WindowsExplorer.EnumCaption.ColumnHeader_Size) = "Taille"
        oExp(UC_WindowsExplorer.EnumCaption.View_List) = "Liste"
        Assert.Equal("Taille", oList.Columns(2).Text)
        Assert.Equal("Liste", CType(oMenu.Items(0), ToolStripMenuItem).DropDownItems(2).Text)
    End Sub

    <Fact>
    Public Sub HeaderClick_WhileAFolderIsListed_KeepsEveryRowWhole()
        Dim sMany = IO.Path.Combine(sDir, "Many")
        IO.Directory.CreateDirectory(sMany)
        Dim vExpected As New List(Of String)
        For i = 0 To 2999
            ' Zero-padded numbers make the ordinal order of the names match their creation order,
            ' and each file gets its own extension, for example f0042.e0042.
            vExpected.Add("f" & i.ToString("0000") & ".e" & i.ToString("0000"))
            IO.File.WriteAllText(IO.Path.Combine(sMany, vExpected(i)), "")
        Next
        Open()
        oExp.FolderInitial = sMany
        ' Switching folders clears the list first, and the wait sees it empty before any rows
        ' arrive.
        WaitFor(Function() oList.VirtualListSize = 0)
        ' Header clicks while the background listing fills the rows.
        Dim dEnd = Date.Now.AddSeconds(10)
        Do Until oList.VirtualListSize > 0 OrElse Date.Now > dEnd
            ' Keeps firing header clicks on Name while the background listing fills the rows.
            Fire(oList, "OnColumnClick", New ColumnClickEventArgs(0))
            Application.DoEvents()
        Loop
        WaitFor(Function() oList.VirtualListSize = 3000)
        Dim vRows = Enumerable.Range(0, 3000).Select(Function(i) oList.Items(i)).ToList()
        ' Sorted ordinally, the rows must equal the created names exactly, with none lost or
        ' repeated.
        Assert.Equal(vExpected, vRows.Select(Function(r) r.Text).OrderBy(Function(s) s, StringComparer.Ordinal))
        ' Each row's type must come from its own name's extension, for example f0042.e0042 shows
        ' "File .E0042", so no row mixes data from two files.
        Assert.All(vRows, Sub(r) Assert.Equal("File " & IO.Path.GetExtension(r.Text).ToUpper, r.SubItems(3).Text))
    End Sub
End Class
