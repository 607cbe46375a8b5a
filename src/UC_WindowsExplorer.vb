' A user control that pairs a shell folder tree (ExpTree1) with a virtual-mode list view (lv1)
' showing the contents of the selected folder. Selecting a tree node records the shell item and
' raises a request flag. tmrMain turns that request into a background thread, first stopping any
' thread still running. The thread gathers folders and files, copies the non-hidden ones into
' vListArray, sorts them and sets the virtual row count. The list then builds each row on demand
' from vListArray, with type names and icons cached per extension in vInfoExt, while column
' clicks, type-ahead search and drag-out all work on that same array.
Imports ElreFen._WindowsExplorer

Public Class UC_WindowsExplorer
    ''' <summary>
    ''' RetrieveVirtualItem compares last-write times against this default DateTime value; a time
    ''' equal to it shows an empty date cell instead of a date.
    ''' </summary>
    Dim testTime As New DateTime(1, 1, 1, 0, 0, 0) 'doit toujours être : {01/01/0001 00:00:00}

    Private Shared Event1 As New System.Threading.ManualResetEvent(True) 'pour la synchronisation des threads
    ''' <summary>
    ''' Shell item of the most recently selected tree node. AfterNodeSelect writes it and the worker
    ''' thread reads it once when it starts, so a newer selection only takes effect through the next
    ''' timer-driven run.
    ''' </summary>
    Dim LastSelectedCSI As CShItem

    ''' <summary>
    ''' Worker thread for the current listing. The timer checks IsAlive on it before starting
    ''' another, so the timer never starts a second listing while this one runs.
    ''' </summary>
    Dim thr_ListFile As System.Threading.Thread = Nothing
    ''' <summary>
    ''' Cooperative stop flag. The timer sets it while a worker is alive, and the worker polls it
    ''' before filling and again for each entry. The worker resets it on exit, and the timer resets
    ''' it before each new start.
    ''' </summary>
    Dim bThreadListFileAbort As Boolean
    Dim sFolderInitial As String = ""
    ''' <summary>
    ''' Column index that each finished listing re-sorts by, and whose Tag type-ahead search reads
    ''' to pick the field; it starts at 0.
    ''' </summary>
    Private _previouslySortedColumn As Integer

#Region "type de variables"
    ''' <summary>
    ''' Order matters: Folder (0) compares below File (1), which is what groups folders before files
    ''' in either sort direction.
    ''' </summary>
    Private Enum Enum_FileOrFolder
        Folder
        File
    End Enum
    ''' <summary>
    ''' Request state polled by tmrMain. None means idle and Start means a new folder was selected.
    ''' StartWait means any previous worker has been told to stop and the timer is waiting for it to
    ''' end.
    ''' </summary>
    Private Enum Enum_AsyncStatus
        None
        Start
        StartWait
    End Enum
    Private _ListFile_StatusAsync As Enum_AsyncStatus
    ''' <summary>
    ''' One display row. bFileInfoStruct tells whether itemFileInfo (a plain file) or item (a shell
    ''' item) holds the source. bLength marks Length as meaningful, which is not the case for
    ''' folders and disks, and iFolderOrFile drives the folders-first grouping in the comparer.
    ''' </summary>
    Private Structure S_ListData
        Dim bFileInfoStruct As Boolean
        Dim itemFileInfo As System.IO.FileInfo
        Dim item As CShItem
        Dim iFolderOrFile As Enum_FileOrFolder
        Dim bLength As Boolean
        Dim Length As Long
        Dim Typename As String
        Dim Name As String
        Dim dDate As Date
        Dim Fullname As String
    End Structure
    ''' <summary>
    ''' Rows backing the virtual list: index i is the row shown at position i, so sorting this array
    ''' reorders the view without touching any list items.
    ''' </summary>
    Private vListArray() As S_ListData = {}
    ''' <summary>
    ''' Held while the worker fills and sorts vListArray and while a header click sorts it, so a
    ''' click during a listing waits for the rows instead of moving them under the worker.
    ''' </summary>
    Private oListArrayLock As New Object
    'type de pointeur
    Private Structure S_InfoExtension
        Dim Extension As String
        Dim Typename As String
        ''' <summary>
        ''' -1 means no icon has been fetched yet for this extension; RetrieveVirtualItem fills it
        ''' in on first use.
        ''' </summary>
        Dim IconIndex As Integer
    End Structure
    ''' <summary>
    ''' Cache keyed by lower-case extension and shared by _GetTypeName and RetrieveVirtualItem; once
    ''' it grows past 15000 entries, the oldest 100 are dropped.
    ''' </summary>
    Private vInfoExt As New List(Of S_InfoExtension)
#End Region


    ''' <summary> Le nom du dossier initial qui doit être affiché à l'ouverture de cette fenêtre</summary>
    Public Property FolderInitial() As String
        Get
            Return sFolderInitial
        End Get
        Set(ByVal value As String)
            ' The value is stored before it is forwarded to the tree, and any exception from the
            ' tree is swallowed, so the getter can return a folder the tree did not accept.
            sFolderInitial = value
            Try
                ExpTree1.OnStartUpDirectoryChanged(value)
            Catch ex As Exception

            End Try
        End Set
    End Property

#Region "property caption"
    Public Enum EnumCaption
        View
        View_LargeIcon
        View_SmallIcon
        View_Detail
        View_List
        Refresh
        ColumnHeader_Name
        ColumnHeader_Size
        ColumnHeader_Type
        ColumnHeader_Modified
    End Enum
    ''' <summary>
    ''' Default indexed, write-only property. Each enum value routes the text to exactly one menu
    ''' item or column header, so a host can relabel the control with, for example,
    ''' ctl(EnumCaption.Refresh) = "Reload".
    ''' </summary>
    Default Public WriteOnly Property _Caption(ByVal Index As EnumCaption) As String
        Set(ByVal value As String)
            With Me
                Select Case Index
                    Case EnumCaption.Refresh
                        .mnuRefreshTree.Text = value
                    Case EnumCaption.View
                        .mnuView.Text = value
                    Case EnumCaption.View_Detail
                        .mnuViewDetails.Text = value
                    Case EnumCaption.View_LargeIcon
                        .mnuViewLargeIcons.Text = value
                    Case EnumCaption.View_List
                        .mnuViewList.Text = value
                    Case EnumCaption.View_SmallIcon
                        .mnuViewSmallIcons.Text = value
                    Case EnumCaption.ColumnHeader_Modified
                        .ColumnHeaderModifyDate.Text = value
                    Case EnumCaption.ColumnHeader_Name
                        .ColumnHeaderName.Text = value
                    Case EnumCaption.ColumnHeader_Size
                        .ColumnHeaderSize.Text = value
                    Case EnumCaption.ColumnHeader_Type
                        .ColumnHeaderType.Text = value
                End Select
            End With
        End Set
    End Property
#End Region

#Region "Initalisation"
    Public Sub New()
        InitializeComponent()

        With Me
            ' The two calls differ only in the second flag; SortByColumn repeats this same pair
            ' after every sort.
            SystemImageListManager.SetListViewImageList(.lv1, False, False)
            SystemImageListManager.SetListViewImageList(.lv1, True, False)

            ' The worker thread resizes and lays out lv1 directly, and this line turns off the
            ' check that would otherwise throw on those calls.
            CheckForIllegalCrossThreadCalls = False

            ._Caption(EnumCaption.View) = "View"
            ._Caption(EnumCaption.View_Detail) = "Detail"
            ._Caption(EnumCaption.View_List) = "List"
            ._Caption(EnumCaption.View_LargeIcon) = "Large icon"
            ._Caption(EnumCaption.View_SmallIcon) = "Small icon"

            ._Caption(EnumCaption.Refresh) = "Refresh"

            ._Caption(EnumCaption.ColumnHeader_Modified) = "Modified"
            ._Caption(EnumCaption.ColumnHeader_Name) = "Name"
            ._Caption(EnumCaption.ColumnHeader_Size) = "Size"
            ._Caption(EnumCaption.ColumnHeader_Type) = "Type"

            ' The desktop is the tree's root, so every folder the list can show is reached from
            ' it.
            .ExpTree1.RootItem = CShItem.GetDeskTop

            ' Simulated click on column 0 before any data exists. Because _previouslySortedColumn
            ' is 0 and Sorting is still None, the direction becomes Ascending, so the first
            ' listing sorts by the first column in ascending order.
            .lv1_ColumnClick(.lv1, New System.Windows.Forms.ColumnClickEventArgs(0))

            ' In virtual mode, rows come from lv1_RetrieveVirtualItem reading vListArray; the size
            ' stays 0 until a listing completes.
            .lv1.VirtualMode = True
            .lv1.VirtualListSize() = 0


            ' Starts the polling that turns node selections into listing threads.
            .tmrMain.Enabled = True

        End With
    End Sub

#End Region

    Private Sub lv1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lv1.DoubleClick
        'ouvre un dossier qui est sélectionné
        Dim csiA As CShItem
        Try
            ' Tag holds the S_ListData copy attached in RetrieveVirtualItem. Only folder rows
            ' react, and SelectedIndices(0) throws when nothing is selected, which the Catch
            ' absorbs.
            If CType(lv1.Items(lv1.SelectedIndices(0)).Tag, S_ListData).iFolderOrFile = Enum_FileOrFolder.Folder Then
                csiA = CType(lv1.Items(lv1.SelectedIndices(0)).Tag, S_ListData).item
                If csiA.IsFolder Then ExpTree1.ExpandANode(csiA)
            End If
        Catch ex As Exception

        End Try
        csiA = Nothing
    End Sub
    Private Sub lv1_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lv1.LostFocus
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub lv1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lv1.MouseUp
        Me.Cursor = Cursors.Default
    End Sub

#Region "Event"
    ''' <summary>
    ''' Raised before any drag starts; a handler sets bCancel to True to stop the drag.
    ''' </summary>
    Public Event _evDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs, ByRef bCancel As Boolean)
    Private Sub lv1_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles lv1.ItemDrag
        Dim bCancel As Boolean
        Dim iA As Integer
        Dim drde As DragDropEffects
        Dim lv As ListViewItem
        Dim DataObject As DataObject
        Dim vFilesArray() As String

        vFilesArray = {} 'initalise le tableau
        RaiseEvent _evDrag(sender, e, bCancel)
        If bCancel = False Then
            With lv1
                If .SelectedIndices.Count > 0 Then
                    ReDim vFilesArray(.SelectedIndices.Count - 1)
                    For iA = 0 To .SelectedIndices.Count - 1
                        ' In virtual mode, reading Items(index) raises RetrieveVirtualItem, so
                        ' each dragged path comes from the Tag copy built there.
                        lv = .Items(.SelectedIndices(iA))
                        vFilesArray(iA) = CType(lv.Tag, S_ListData).Fullname
                    Next iA

                    DataObject = New DataObject
                    With DataObject
                        ' FileDrop carries full paths, one per selected row: for example, two
                        ' selected files give a two-element string array.
                        .SetData(DataFormats.FileDrop, vFilesArray)
                    End With

                    ' A right-button drag also offers Link, so the drop target can show its own
                    ' choice of effects.
                    If (e.Button = Windows.Forms.MouseButtons.Right) Then
                        drde = DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link
                    Else
                        drde = DragDropEffects.Copy Or DragDropEffects.Move
                    End If
                    .DoDragDrop(DataObject, drde)
                End If
            End With
        End If

        vFilesArray = Nothing
        DataObject = Nothing
        lv = Nothing
    End Sub

    Public Event _evCursor(ByVal sender As Object)
    Private Sub lv1_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles lv1.GiveFeedback
        Select Case (e.Effect)
            Case DragDropEffects.None
                e.UseDefaultCursors = True
            Case DragDropEffects.Copy
                e.UseDefaultCursors = False
                ' Copy feedback swaps in the hand cursor and notifies the host; lv1_LostFocus and
                ' lv1_MouseUp put the default cursor back.
                Me.Cursor = Cursors.Hand
                RaiseEvent _evCursor(Me)
            Case Else
                e.UseDefaultCursors = True
        End Select
    End Sub
#End Region

#Region "Tri de la listview"
    'tri colonne
    Private Class ListViewComparer
        Implements IComparer

        Private m_sortColumn As Integer
        Private m_sortOrder As SortOrder
        ''' <summary>
        ''' Multiplier set together with SortOrder: 1 for Ascending and -1 for anything else,
        ''' including None. It only reverses the order within the folder group or the file group.
        ''' </summary>
        Private ascDesc As Integer
        ''' <summary>
        ''' Receives the Tag text of the sorted column. Only "name", "type", "size" and "date" are
        ''' handled; any other value leaves two items of the same group equal.
        ''' </summary>
        Public Property SortType() As String = ""

        Public Property SortColumn() As Integer
            Get
                Return m_sortColumn
            End Get
            Set(ByVal Value As Integer)
                m_sortColumn = Value
            End Set
        End Property
        Public Property SortOrder() As SortOrder
            Get
                Return m_sortOrder
            End Get
            Set(ByVal Value As SortOrder)
                m_sortOrder = Value
                If m_sortOrder = SortOrder.Ascending Then
                    ascDesc = 1
                Else
                    ascDesc = -1
                End If
            End Set
        End Property

        ''' <summary>
        ''' Example: folders "a" and "b" plus a file "c", sorted by "name" descending. The folders
        ''' compare by name times -1, so "b" comes before "a", yet both stay above "c" because the
        ''' group compare runs first.
        ''' </summary>
        Public Function Compare(ByVal objItem1 As Object, ByVal objItem2 As Object) As Integer Implements IComparer.Compare
            Dim iIntergerCompare As Integer
            Dim vListTemp1 As S_ListData = CType(objItem1, S_ListData)
            Dim vListTemp2 As S_ListData = CType(objItem2, S_ListData)

            ' The folder/file grouping does not follow the direction: folders always come first
            ' (0 vs 1 gives -1).
            iIntergerCompare = vListTemp1.iFolderOrFile.CompareTo(vListTemp2.iFolderOrFile)
            If iIntergerCompare = 0 Then
                Select Case SortType
                    Case "name"
                        iIntergerCompare = String.Compare(vListTemp1.Name, vListTemp2.Name) * ascDesc
                    Case "type"
                        iIntergerCompare = String.Compare(vListTemp1.Typename, vListTemp2.Typename) * ascDesc
                    Case "size"
                        iIntergerCompare = vListTemp1.Length.CompareTo(vListTemp2.Length) * ascDesc
                    Case "date"
                        iIntergerCompare = vListTemp1.dDate.CompareTo(vListTemp2.dDate) * ascDesc
                End Select
            End If

            Return iIntergerCompare

        End Function
    End Class

    'permet de trier les colonnes
    Sub lv1_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lv1.ColumnClick
        Dim SortType As SortOrder
        ' A click on a column other than _previouslySortedColumn always starts Ascending. A click
        ' on that same column flips Ascending to Descending and anything else to Ascending.
        If e.Column <> _previouslySortedColumn Then
            ' Nouvelle colonne
            ' Définir le type de tri comme étant None
            SortType = SortOrder.None
        Else
            SortType = lv1.Sorting
        End If

        ' Déterminer ce que doit être la prochaine direction de tri
        If SortType = SortOrder.Ascending Then
            SortType = SortOrder.Descending
        Else
            SortType = SortOrder.Ascending
        End If

        ' Assigner le nouveau tri
        lv1.Sorting = SortType
        ' The array is re-sorted rather than the view, because virtual-mode rows are drawn
        ' straight from vListArray.
        SortByColumn(e.Column)

        ' Ajoutons une image de tri à la ligne sélectionnée
        SetSortIcons(lv1, _previouslySortedColumn, e.Column)
    End Sub

    Private Sub SortByColumn(ByVal iColumn As Integer)
        Dim ColComparer As New ListViewComparer
        ColComparer.SortOrder = lv1.Sorting
        ColComparer.SortColumn = iColumn

        'Try catch car lorsque l'on clique à l'extérieur de la listeview, cela fait planter l'application
        Try
            ' If the column or its Tag cannot be read, SortType stays "" and Compare only groups
            ' folders before files.
            ColComparer.SortType = lv1.Columns.Item(ColComparer.SortColumn).Tag.ToString
        Catch ex As Exception

        End Try

        SyncLock oListArrayLock
            ' Taking the lock keeps the sort from interleaving with the worker's fill. The worker
            ' calls this method while already holding the same lock, which Monitor allows for the
            ' same thread.
            System.Array.Sort(vListArray, ColComparer)
        End SyncLock
        SystemImageListManager.SetListViewImageList(lv1, False, False)
        SystemImageListManager.SetListViewImageList(lv1, True, False)

        ColComparer = Nothing
    End Sub

#End Region

#Region "Systeme de list file"
    ''' <summary>
    ''' Thread body. It gathers the selected item's children, sorts the directories and places them
    ''' first, then hands the combined list and the directory count to _Execute_ListFile, clearing
    ''' the temporary lists afterwards whatever happened.
    ''' </summary>
    Private Sub _Execute_Thread_ListFile()
        Dim DirectoriesList As New ArrayList
        Dim FilesList As New ArrayList
        Dim combList As ArrayList = Nothing

        Try
            Dim CSI As CShItem = LastSelectedCSI

            ' For My Computer only child directories (drives) are gathered, with no files.
            If CSI.DisplayName.Equals(CShItem.strMyComputer) Then
                DirectoriesList = CSI.GetDirectories(True)
            Else
                DirectoriesList = CSI.GetDirectories(True)
                ' Paths starting with ":" get their files from GetFiles() and are sorted here;
                ' other paths use the "*.*" pattern.
                If CSI.Path.StartsWith(":") Then
                    FilesList = CSI.GetFiles
                    FilesList.Sort()
                Else
                    FilesList = CSI.GetFiles("*.*")
                End If
            End If

            ' Directories go ahead of files, so a position below DirectoriesList.Count marks a
            ' folder: for example, 3 directories and 5 files give combined indices 0–2 for folders
            ' and 3–7 for files.
            Dim iLong As Integer = DirectoriesList.Count + FilesList.Count
            If iLong > 0 Then
                DirectoriesList.Sort()
                combList = New ArrayList(iLong)
                combList.AddRange(DirectoriesList) ' ajoute les dossiers en premier
                combList.AddRange(FilesList) 'puis ajoute les fichiers à la liste
            End If

            ' A stop requested while gathering skips the fill entirely; the timer has already
            ' emptied vListArray before starting this thread.
            If bThreadListFileAbort = False Then
                lv1.SuspendLayout()
                _Execute_ListFile(DirectoriesList.Count, combList)
                lv1.ResumeLayout()
            End If
        Catch ex As Exception
        End Try

        Try
            DirectoriesList.Clear()
        Catch ex As Exception
        End Try
        Try
            FilesList.Clear()
        Catch ex As Exception
        End Try
        Try
            If combList IsNot Nothing Then combList.Clear()
        Catch ex As Exception
        End Try
        ' Reset on exit so that a stop request left over from this run cannot cancel the next one.
        bThreadListFileAbort = False
    End Sub
    Private Sub _Execute_ListFile(ByVal DirItems As Integer, ByVal combList As ArrayList)
        Dim i As Integer
        Dim ilv As Integer = -1
        Dim bVisible As Boolean

        ' The lock covers the whole fill and the following sort, so a header click made during a
        ' listing waits for complete rows.
        Threading.Monitor.Enter(oListArrayLock)
        Try
            If combList.Count > 0 Then
                vListArray = Nothing 'Force la suppresion de l'objet avant d'en crée un nouveau
                ReDim vListArray(combList.Count - 1)

                For i = 0 To combList.Count - 1
                    If bThreadListFileAbort Then Exit Try
                    Try
                        bVisible = False
                        ' Attributes is read late-bound and works for both FileInfo and CShItem
                        ' entries. bVisible is True for an entry that is not hidden, meaning it is
                        ' kept.
                        If Not CBool(combList.Item(i).Attributes And System.IO.FileAttributes.Hidden) Then bVisible = True
                        ' ilv counts only the kept entries while i walks combList, so hidden
                        ' entries leave no gaps in vListArray.
                        If bVisible Then
                            ilv += 1
                            vListArray(ilv).bFileInfoStruct = (combList.Item(i).GetType Is GetType(System.IO.FileInfo))

                            If vListArray(ilv).bFileInfoStruct Then
                                'si c'est un Fichier
                                vListArray(ilv).itemFileInfo = CType(combList.Item(i), System.IO.FileInfo)
                                vListArray(ilv).Fullname = vListArray(ilv).itemFileInfo.FullName
                                vListArray(ilv).bLength = True
                                vListArray(ilv).Name = vListArray(ilv).itemFileInfo.Name
                                vListArray(ilv).Length = vListArray(ilv).itemFileInfo.Length
                                vListArray(ilv).dDate = vListArray(ilv).itemFileInfo.LastWriteTime
                                vListArray(ilv).Typename = _GetTypeName(vListArray(ilv).itemFileInfo.Extension)
                            Else
                                'si c'<est un folder ou D:/ ... 
                                vListArray(ilv).item = CType(combList.Item(i), CShItem)
                                vListArray(ilv).Name = vListArray(ilv).item.DisplayName
                                If vListArray(ilv).item.IsDisk = False AndAlso vListArray(ilv).item.IsFileSystem = True AndAlso vListArray(ilv).item.IsFolder = False Then
                                    vListArray(ilv).bLength = True
                                    vListArray(ilv).Length = vListArray(ilv).item.Length
                                End If
                                If vListArray(ilv).item.IsDisk = False Then vListArray(ilv).dDate = vListArray(ilv).item.LastWriteTime
                                vListArray(ilv).Typename = vListArray(ilv).item.TypeName
                                vListArray(ilv).Fullname = vListArray(ilv).item.Path
                            End If

                            ' The folder test uses i, not ilv: with 3 directories where index 1 is
                            ' hidden, i = 0 and 2 are still folders and i = 3 onward are files,
                            ' even though they land at ilv 0, 1, 2 and so on.
                            If i < DirItems Then
                                vListArray(ilv).iFolderOrFile = Enum_FileOrFolder.Folder
                            Else
                                vListArray(ilv).iFolderOrFile = Enum_FileOrFolder.File
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next i

                ' A stop in the middle of the fill discards the partial rows. Otherwise the unused
                ' tail left by hidden entries is trimmed: 10 entries with 2 hidden end with ilv =
                ' 7 and an 8-element array.
                If bThreadListFileAbort Then
                    vListArray = Nothing
                    ReDim vListArray(-1)
                Else
                    If (ilv + 1) < vListArray.Length Then
                        ReDim Preserve vListArray(ilv)
                    End If
                End If
            Else
                vListArray = Nothing
                ReDim vListArray(-1)
            End If

            ' New rows are ordered by the current column before the count is published, so the
            ' first rows drawn are already sorted.
            SortByColumn(_previouslySortedColumn)
        Catch ex As Exception
        Finally
            Threading.Monitor.Exit(oListArrayLock)
        End Try

        ' Setting the count after the lock is released makes the view request rows through
        ' RetrieveVirtualItem.
        lv1.VirtualListSize = vListArray.Length
    End Sub
#End Region

    ''' <summary>
    ''' Only records the selection and raises the request. tmrMain does the work, so several
    ''' selections between ticks produce a single listing of the last one.
    ''' </summary>
    Private Sub AfterNodeSelect(ByVal pathName As String, ByVal CSI As CShItem) Handles ExpTree1.ExpTreeNodeSelected
        LastSelectedCSI = CSI
        _ListFile_StatusAsync = Enum_AsyncStatus.Start
    End Sub

#Region "Get the type name of the file -- Cache and asynchronous system"
    'get the info type of the extension
    Private Function _GetTypeName(ByVal extension As String) As String
        Dim iA As Integer
        Dim InfoExt As S_InfoExtension
        Dim sKey As String = ""
        Dim sKeysValue As String = ""

        ' The cache lookup is by lower-case extension; on a miss the name comes from the registry
        ' in two steps. First the extension key's default value is read, then the default value of
        ' the key it names.
        InfoExt.Extension = extension.ToLower
        iA = vInfoExt.FindIndex(Function(x) x.Extension = InfoExt.Extension)

        If iA < 0 Then
            Using rkey As Microsoft.Win32.RegistryKey = _
                        Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(extension)
                If rkey IsNot Nothing Then
                    sKey = rkey.GetValue("", "").ToString
                    rkey.Close()
                End If
            End Using

            Using rkey As Microsoft.Win32.RegistryKey = _
                        Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(sKey)
                If rkey IsNot Nothing Then
                    sKeysValue = rkey.GetValue("", "").ToString
                    rkey.Close()
                End If
            End Using

            ' The fallback covers extensions with no registered description: ".xyz" becomes "File
            ' .XYZ".
            If String.IsNullOrEmpty(sKeysValue) Then sKeysValue = "File " & extension.ToUpper

            InfoExt.Typename = sKeysValue
            InfoExt.IconIndex = -1
            vInfoExt.Add(InfoExt)
            iA = vInfoExt.Count - 1

            ' The new entry is always last, so its index shifts with the trim: adding the 15001st
            ' entry gives iA = 15000, and after removing 100 it becomes 14900, still the last
            ' element.
            If vInfoExt.Count > 15000 Then
                vInfoExt.RemoveRange(0, 100)
                iA -= 100
            End If
        End If

        Return vInfoExt.Item(iA).Typename
    End Function

    'asynchronus
    Private Sub lv1_RetrieveVirtualItem(ByVal sender As Object, ByVal e As System.Windows.Forms.RetrieveVirtualItemEventArgs) Handles lv1.RetrieveVirtualItem
        Dim csiA As CShItem
        Dim i, il, t As Integer
        Dim stitles(3) As String
        Dim lv As ListViewItem
        Dim stInfoExt As S_InfoExtension

        Try
            ' Rows requested past the array's end, which can happen while a new listing shrinks
            ' it, get no item.
            If e.ItemIndex < vListArray.Length Then
                With vListArray(e.ItemIndex)
                    stitles(0) = "" : stitles(1) = "" : stitles(2) = "" : stitles(3) = ""

                    Try
                        ' Sizes above 1024 bytes are shown in KB, rounded: 2048 gives "2 KB" and
                        ' 1536 gives "2 KB", while exactly 1024 stays "1024 Bytes".
                        If .bLength AndAlso .Length > 1024 Then
                            stitles(2) = (.Length / 1024).ToString("#,### KB")
                        ElseIf .bLength Then
                            stitles(2) = .Length.ToString("##0 Bytes")
                        End If

                        If .bFileInfoStruct Then
                            stitles(0) = .itemFileInfo.Name
                            If Not .itemFileInfo.LastWriteTime.Equals(testTime) Then stitles(1) = .itemFileInfo.LastWriteTime
                        Else
                            stitles(0) = .item.DisplayName
                            If .item.IsDisk = False AndAlso Not .item.LastWriteTime.Equals(testTime) Then stitles(1) = .item.LastWriteTime
                        End If

                        stitles(3) = .Typename
                    Catch ex As Exception

                    End Try

                    lv = New ListViewItem(stitles)
                    ' The title order is name, date, size, type. The loop pads to the column
                    ' count: with 6 columns, il = 5 and two blank sub-items are added.
                    il = lv.SubItems.Count + 1
                    t = CType(sender, ListView).Columns.Count
                    For i = il To t
                        lv.SubItems.Add("")
                    Next i

                    e.Item = lv
                    e.Item.Tag = vListArray(e.ItemIndex)

                    ' Plain files share one icon per extension; shell items are looked up
                    ' individually.
                    If vListArray(e.ItemIndex).bFileInfoStruct Then
                        With vListArray(e.ItemIndex).itemFileInfo
                            stInfoExt.Extension = .Extension.ToLower
                            i = vInfoExt.FindIndex(Function(x) x.Extension = stInfoExt.Extension)

                            If i < 0 Then
                                stInfoExt.Extension = .Extension.ToLower
                                stInfoExt.Typename = ""
                                stInfoExt.IconIndex = -1

                                vInfoExt.Add(stInfoExt)
                                i = vInfoExt.Count - 1

                                If vInfoExt.Count > 15000 Then
                                    vInfoExt.RemoveRange(0, 100)
                                    i -= 100
                                End If
                            End If

                            ' The first file seen with a given extension supplies the icon through
                            ' a CShItem built from its path. Every later file with that extension,
                            ' for example every ".txt", reuses that cached index.
                            If vInfoExt(i).IconIndex < 0 Then
                                stInfoExt = vInfoExt(i)
                                csiA = New CShItem(.FullName)
                                stInfoExt.IconIndex = SystemImageListManager.GetIconIndex(csiA, False, False)
                                vInfoExt(i) = stInfoExt

                                csiA.Dispose()
                                csiA = Nothing
                            End If

                            e.Item.ImageIndex = vInfoExt(i).IconIndex
                        End With
                    Else
                        ' Folders and drives go through GetIconIndex on each request, with no
                        ' caching.
                        e.Item.ImageIndex = SystemImageListManager.GetIconIndex(vListArray(e.ItemIndex).item, False, False)
                    End If
                End With
            End If
        Catch ex As Exception

        End Try
        stitles = Nothing
        csiA = Nothing
        lv = Nothing
    End Sub
#End Region

#Region "Menu Context"
    'menu View
    Private Sub mnuViewLargeIcons_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewLargeIcons.Click
        lv1.View = View.LargeIcon
    End Sub
    Private Sub mnuViewSmallIcons_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewSmallIcons.Click
        lv1.View = View.SmallIcon
    End Sub
    Private Sub mnuViewList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewList.Click
        lv1.View = View.List
    End Sub
    Private Sub mnuViewDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewDetails.Click
        lv1.View = View.Details
    End Sub

    'Menu Refresh
    Private Sub mnuRefreshTree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefreshTree.Click
        ExpTree1.RefreshTree(Nothing)
    End Sub

#End Region

    Private Sub tmrMain_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrMain.Tick
        ' The timer is disabled during the tick so that a slow tick cannot re-enter; it is
        ' re-enabled at the end.
        tmrMain.Enabled = False
        Dim bStartNewSearch As Boolean

        Select Case _ListFile_StatusAsync
            Case Enum_AsyncStatus.Start
                ' Start only signals a running worker to stop and moves on. The new thread is
                ' created on a later tick, once the old one has ended.
                If thr_ListFile IsNot Nothing Then
                    If thr_ListFile.IsAlive Then
                        bThreadListFileAbort = True
                    End If
                End If

                _ListFile_StatusAsync = Enum_AsyncStatus.StartWait
            Case Enum_AsyncStatus.StartWait
                ' The timer keeps waiting in StartWait until the previous worker has finished, so
                ' two workers never fill vListArray from this path.
                If thr_ListFile Is Nothing OrElse Not thr_ListFile.IsAlive Then
                    bStartNewSearch = True
                    thr_ListFile = Nothing
                End If

                If bStartNewSearch Then
                    bThreadListFileAbort = False
                    _ListFile_StatusAsync = Enum_AsyncStatus.None
                    ' The old rows are dropped and the count is set to zero before the new thread
                    ' starts, so the view never draws stale data while the listing runs.
                    vListArray = Nothing
                    ReDim vListArray(-1)
                    Try
                        lv1.Items.Clear()
                    Catch ex As Exception
                    End Try
                    lv1.VirtualListSize() = 0
                    lv1.Refresh()

                    Try
                        thr_ListFile = New System.Threading.Thread(AddressOf _Execute_Thread_ListFile)
                        thr_ListFile.IsBackground = True
                        thr_ListFile.Start()
                    Catch ex As Exception
                    End Try
                End If
        End Select

        tmrMain.Enabled = True
    End Sub

    ''' <summary>
    ''' Type-ahead search over vListArray using the field of the current sort column. Size and date
    ''' are matched by their ToString text, with the prefix compared case-insensitively.
    ''' </summary>
    Private Sub lv1_SearchForVirtualItem(ByVal sender As Object, ByVal e As System.Windows.Forms.SearchForVirtualItemEventArgs) Handles lv1.SearchForVirtualItem
        Dim itest As Integer
        Dim sFound As String = ""
        Dim iFound As Integer = -1
        Dim sCol As String

        Try
            ' The start is clamped to the last row, because the requested index can lie past the
            ' end of the list.
            itest = Math.Min(e.StartIndex, lv1.VirtualListSize - 1)
            sCol = lv1.Columns(_previouslySortedColumn).Tag.ToString

            If e.Direction = SearchDirectionHint.Down Then
                Select Case sCol
                    Case "name"
                        iFound = Array.FindIndex(vListArray, itest, Function(x) x.Name.StartsWith(e.Text, StringComparison.CurrentCultureIgnoreCase))
                    Case "type"
                        iFound = Array.FindIndex(vListArray, itest, Function(x) x.Typename.StartsWith(e.Text, StringComparison.CurrentCultureIgnoreCase))
                    Case "size"
                        iFound = Array.FindIndex(vListArray, itest, Function(x) x.Length.ToString.StartsWith(e.Text, StringComparison.CurrentCultureIgnoreCase))
                    Case "date"
                        iFound = Array.FindIndex(vListArray, itest, Function(x) x.dDate.ToString.StartsWith(e.Text, StringComparison.CurrentCultureIgnoreCase))
                End Select

                ' If nothing matches from the start onward, the search wraps to rows 0 through
                ' itest-1: starting at row 5, for example, rows 5 to the end are searched first,
                ' then rows 0–4.
                If iFound < 0 AndAlso itest > 0 Then
                    Select Case sCol
                        Case "name"
                            iFound = Array.FindIndex(vListArray, 0, itest, Function(x) x.Name.StartsWith(e.Text, StringComparison.CurrentCultureIgnoreCase))
                        Case "type"
                            iFound = Array.FindIndex(vListArray, 0, itest, Function(x) x.Typename.StartsWith(e.Text, StringComparison.CurrentCultureIgnoreCase))
                        Case "size"
                            iFound = Array.FindIndex(vListArray, 0, itest, Function(x) x.Length.ToString.StartsWith(e.Text, StringComparison.CurrentCultureIgnoreCase))
                        Case "date"
                            iFound = Array.FindIndex(vListArray, 0, itest, Function(x) x.dDate.ToString.StartsWith(e.Text, StringComparison.CurrentCultureIgnoreCase))
                    End Select
                End If
            Else
                ' If no row matches, this loop ends with iFound = -1, which triggers the
                ' wrap-around search from the end.
                For iFound = itest To 0 Step -1
                    Select Case sCol
                        Case "name"
                            sFound = vListArray(iFound).Name
                        Case "type"
                            sFound = vListArray(iFound).Typename
                        Case "size"
                            sFound = vListArray(iFound).Length
                        Case "date"
                            sFound = vListArray(iFound).dDate
                    End Select
                    If sFound.StartsWith(e.Text, StringComparison.CurrentCultureIgnoreCase) = True Then Exit For
                Next iFound

                If iFound < 0 AndAlso itest < (lv1.VirtualListSize - 1) Then
                    For iFound = (lv1.VirtualListSize - 1) To itest + 1 Step -1
                        Select Case sCol
                            Case "name"
                                sFound = vListArray(iFound).Name
                            Case "type"
                                sFound = vListArray(iFound).Typename
                            Case "size"
                                sFound = vListArray(iFound).Length
                            Case "date"
                                sFound = vListArray(iFound).dDate
                        End Select
                        If sFound.StartsWith(e.Text, StringComparison.CurrentCultureIgnoreCase) = True Then Exit For
                    Next iFound
                    ' A completed loop leaves iFound at itest, which was already checked without a
                    ' match, so that case becomes -1.
                    If iFound > itest = False Then iFound = -1
                End If
            End If
        Catch ex As Exception
            iFound = -1
        End Try

        ' The view's selection only moves when a match is found; otherwise e.Index keeps its
        ' incoming value.
        If iFound <> -1 Then e.Index = iFound

        sFound = Nothing
        sCol = ""
    End Sub


End Class
