Namespace _WindowsExplorer
''' <summary>
''' One entry of the explorer: the desktop (holding the machine's drives), a drive, a folder or a
''' file, read from the file system. Items compare by DisplayName, so their lists sort by name.
''' </summary>
Public Class CShItem
    Implements IComparable
    Implements IDisposable

#Region "Structure"
    Private Structure S_Private
        Dim Path As String
        Dim DisplayName As String
        Dim IsDisk As Boolean
        Dim IsDesktop As Boolean
        Dim oDrive As System.IO.DriveInfo
        Dim oInfo As System.IO.FileSystemInfo
        ''' <summary>Folders read by the last GetDirectories; Nothing until the first.</summary>
        Dim vDirectories As ArrayList
    End Structure
#End Region

    ''' <summary>Display name of the desktop item, the root of the tree.</summary>
    Public Shared strMyComputer As String = "My Computer"

    Dim stPrivate As S_Private

#Region "Initalisation"
    Public Sub New(ByVal sPath As String)
        With stPrivate
            .Path = sPath
            If System.IO.Directory.Exists(sPath) Then
                .oInfo = New System.IO.DirectoryInfo(sPath)
            Else
                .oInfo = New System.IO.FileInfo(sPath)
            End If
            .DisplayName = .oInfo.Name
        End With
    End Sub
    Private Sub New()
    End Sub

    ''' <summary>The root of the tree: its folders are the machine's drives.</summary>
    Public Shared Function GetDeskTop() As CShItem
        Dim csiA As New CShItem
        csiA.stPrivate.IsDesktop = True
        csiA.stPrivate.Path = ""
        csiA.stPrivate.DisplayName = strMyComputer
        Return csiA
    End Function
#End Region

#Region "Property"
    Public ReadOnly Property DisplayName() As String
        Get
            Return stPrivate.DisplayName
        End Get
    End Property
    Public ReadOnly Property Path() As String
        Get
            Return stPrivate.Path
        End Get
    End Property
    Public ReadOnly Property IsDisk() As Boolean
        Get
            Return stPrivate.IsDisk
        End Get
    End Property
    Public ReadOnly Property IsFolder() As Boolean
        Get
            Return stPrivate.IsDesktop OrElse stPrivate.IsDisk OrElse TypeOf stPrivate.oInfo Is System.IO.DirectoryInfo
        End Get
    End Property
    Public ReadOnly Property IsFileSystem() As Boolean
        Get
            Return Not stPrivate.IsDesktop
        End Get
    End Property
    ''' <summary>Drive kind for a drive ("Fixed disk"), "File folder", or "File .EXT" for a file.</summary>
    Public ReadOnly Property TypeName() As String
        Get
            If stPrivate.IsDesktop Then Return strMyComputer
            If stPrivate.IsDisk Then Return stPrivate.oDrive.DriveType.ToString & " disk"
            If IsFolder Then Return "File folder"
            Return "File " & stPrivate.oInfo.Extension.ToUpper
        End Get
    End Property
    ''' <summary>Size in bytes of a file; 0 for anything else.</summary>
    Public ReadOnly Property Length() As Long
        Get
            If TypeOf stPrivate.oInfo Is System.IO.FileInfo Then Return CType(stPrivate.oInfo, System.IO.FileInfo).Length
            Return 0
        End Get
    End Property
    ''' <summary>The default Date for the desktop and drives.</summary>
    Public ReadOnly Property LastWriteTime() As Date
        Get
            If stPrivate.oInfo Is Nothing Then Return Nothing
            Return stPrivate.oInfo.LastWriteTime
        End Get
    End Property
    Public ReadOnly Property Attributes() As System.IO.FileAttributes
        Get
            If stPrivate.oInfo Is Nothing Then Return System.IO.FileAttributes.Directory
            Return stPrivate.oInfo.Attributes
        End Get
    End Property
#End Region

#Region "Content"
    ''' <summary>
    ''' The sub-folders as CShItem, hidden ones included; the drives for the desktop. With bRefresh
    ''' False the list read by the previous call is given back.
    ''' </summary>
    Public Function GetDirectories(ByVal bRefresh As Boolean) As ArrayList
        If bRefresh OrElse stPrivate.vDirectories Is Nothing Then
            Dim vList As New ArrayList
            If stPrivate.IsDesktop Then
                For Each oDrive As System.IO.DriveInfo In System.IO.DriveInfo.GetDrives
                    Dim csiA As New CShItem
                    csiA.stPrivate.IsDisk = True
                    csiA.stPrivate.oDrive = oDrive
                    csiA.stPrivate.Path = oDrive.Name
                    csiA.stPrivate.DisplayName = oDrive.Name
                    vList.Add(csiA)
                Next
            ElseIf IsFolder Then
                For Each sDir As String In System.IO.Directory.GetDirectories(stPrivate.Path)
                    vList.Add(New CShItem(sDir))
                Next
            End If
            stPrivate.vDirectories = vList
        End If
        Return New ArrayList(stPrivate.vDirectories)
    End Function

    ''' <summary>The files of the folder as System.IO.FileInfo; none for the desktop or a file.</summary>
    Public Function GetFiles() As ArrayList
        Return GetFiles("*")
    End Function
    Public Function GetFiles(ByVal sFilter As String) As ArrayList
        If stPrivate.IsDesktop OrElse Not IsFolder Then Return New ArrayList
        Return New ArrayList(New System.IO.DirectoryInfo(stPrivate.Path).GetFiles(sFilter))
    End Function
#End Region

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Return String.Compare(DisplayName, CType(obj, CShItem).DisplayName)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        stPrivate.vDirectories = Nothing
        stPrivate.oInfo = Nothing
        stPrivate.oDrive = Nothing
    End Sub
End Class
End Namespace
