Namespace _WindowsExplorer
''' <summary>
''' The folder tree of the explorer. Each node's Tag is its CShItem; the folders of a node are
''' read when it is first expanded, hidden ones left out. Selecting a node raises
''' ExpTreeNodeSelected.
''' </summary>
Public Class ExpTree
    Inherits TreeView

#Region "Constants"
    ''' <summary>Text of the placeholder child that gives an unread folder its expand button.</summary>
    Const DUMMY_NODE As String = " "
#End Region

#Region "Event dichiarations"
    Public Event ExpTreeNodeSelected(ByVal SelPath As String, ByVal Item As CShItem)
#End Region

    Dim oRootItem As CShItem

    ''' <summary>Builds the tree from this item, shown expanded with its folders.</summary>
    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property RootItem() As CShItem
        Get
            Return oRootItem
        End Get
        Set(ByVal value As CShItem)
            oRootItem = value
            Me.Nodes.Clear()
            If value Is Nothing Then Exit Property
            Dim oNode As TreeNode = _NewNode(value)
            Me.Nodes.Add(oNode)
            oNode.Expand()
        End Set
    End Property

    ''' <summary>Selects (and so lists) the node of the folder at sPath.</summary>
    Public Sub OnStartUpDirectoryChanged(ByVal sPath As String)
        Me.SelectedNode = _FindNode(System.IO.Path.GetFullPath(sPath))
    End Sub

    ''' <summary>Selects and expands the node of item, reading the folders on its way.</summary>
    Public Sub ExpandANode(ByVal item As CShItem)
        Dim oNode As TreeNode = _FindNode(item.Path)
        Me.SelectedNode = oNode
        oNode.Expand()
    End Sub

    ''' <summary>
    ''' Reads the folders again: under item's node, or the whole tree when item is Nothing, in which
    ''' case the selected folder is selected again.
    ''' </summary>
    Public Sub RefreshTree(Optional ByVal item As CShItem = Nothing)
        If item Is Nothing Then
            Dim sPath As String = ""
            If Me.SelectedNode IsNot Nothing Then sPath = CType(Me.SelectedNode.Tag, CShItem).Path
            Me.RootItem = oRootItem
            If sPath <> "" Then Me.SelectedNode = _FindNode(sPath)
        Else
            _FillNode(_FindNode(item.Path))
        End If
    End Sub

#Region "Nodes"
    Private Function _NewNode(ByVal item As CShItem) As TreeNode
        Dim oNode As New TreeNode(item.DisplayName)
        oNode.Tag = item
        oNode.Nodes.Add(DUMMY_NODE)
        Return oNode
    End Function

    Private Sub _FillNode(ByVal oNode As TreeNode)
        Dim vDirs As ArrayList
        Try
            vDirs = CType(oNode.Tag, CShItem).GetDirectories(True)
        Catch ex As Exception
            vDirs = New ArrayList ' a folder that can't be read shows empty
        End Try
        vDirs.Sort()
        Me.BeginUpdate()
        oNode.Nodes.Clear()
        For Each csiA As CShItem In vDirs
            If Not CBool(csiA.Attributes And System.IO.FileAttributes.Hidden) Then oNode.Nodes.Add(_NewNode(csiA))
        Next
        Me.EndUpdate()
    End Sub

    ''' <summary>
    ''' The node whose item is at sPath, walking down from the root through the folder holding it;
    ''' the deepest node reached when the path is not in the tree.
    ''' </summary>
    Private Function _FindNode(ByVal sPath As String) As TreeNode
        Dim oNode As TreeNode = Me.Nodes(0)
        Dim oNext As TreeNode
        Do
            If CType(oNode.Tag, CShItem).Path = sPath Then Return oNode
            If oNode.Nodes.Count = 1 AndAlso oNode.Nodes(0).Tag Is Nothing Then _FillNode(oNode)
            oNext = Nothing
            ' The longest holding path wins, so a mount point is preferred to the drive "/".
            For Each oChild As TreeNode In oNode.Nodes
                Dim sChild As String = CType(oChild.Tag, CShItem).Path
                If (sPath = sChild OrElse sPath.StartsWith(sChild.TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar)) _
                    AndAlso (oNext Is Nothing OrElse sChild.Length > CType(oNext.Tag, CShItem).Path.Length) Then oNext = oChild
            Next
            If oNext Is Nothing Then Return oNode
            oNode = oNext
        Loop
    End Function
#End Region

    Protected Overrides Sub OnBeforeExpand(ByVal e As TreeViewCancelEventArgs)
        If e.Node.Nodes.Count = 1 AndAlso e.Node.Nodes(0).Tag Is Nothing Then _FillNode(e.Node)
        MyBase.OnBeforeExpand(e)
    End Sub

    Protected Overrides Sub OnAfterSelect(ByVal e As TreeViewEventArgs)
        MyBase.OnAfterSelect(e)
        Dim csiA As CShItem = CType(e.Node.Tag, CShItem)
        RaiseEvent ExpTreeNodeSelected(csiA.Path, csiA)
    End Sub
End Class
End Namespace
