Imports System.Drawing.Drawing2D

Namespace _WindowsExplorer
''' <summary>
''' The icons of the explorer, one shared list of 16x16 images and one of 32x32 at the same
''' indices: folder, open folder, file, and the two sort marks of the column headers.
''' </summary>
Public NotInheritable Class SystemImageListManager

#Region "enum"
    Friend Enum EnumIcon
        Folder = 0
        FolderOpen = 1
        File = 2
        SortUp = 3
        SortDown = 4
    End Enum
#End Region

    Private Shared oSmallList As ImageList = _CreateList(16)
    Private Shared oLargeList As ImageList = _CreateList(32)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Gives listView the large list (bLargeIcons), or the small one as its state images
    ''' (bStateImages) or as its small images.
    ''' </summary>
    Public Shared Sub SetListViewImageList(ByVal listView As ListView, ByVal bLargeIcons As Boolean, ByVal bStateImages As Boolean)
        If bLargeIcons Then
            listView.LargeImageList = oLargeList
        ElseIf bStateImages Then
            listView.StateImageList = oSmallList
        Else
            listView.SmallImageList = oSmallList
        End If
    End Sub

    ''' <summary>Folders and drives get the folder icon (open when bOpen or bSelected), files the file icon.</summary>
    Public Shared Function GetIconIndex(ByVal item As CShItem, ByVal bOpen As Boolean, ByVal bSelected As Boolean) As Integer
        If Not item.IsFolder Then Return EnumIcon.File
        If bOpen OrElse bSelected Then Return EnumIcon.FolderOpen
        Return EnumIcon.Folder
    End Function

#Region "Drawing"
    Private Shared Function _CreateList(ByVal iSize As Integer) As ImageList
        Dim oList As New ImageList With {.ColorDepth = ColorDepth.Depth32Bit, .ImageSize = New Size(iSize, iSize)}
        For Each eIcon As EnumIcon In [Enum].GetValues(GetType(EnumIcon))
            oList.Images.Add(_DrawIcon(eIcon, iSize))
        Next
        Return oList
    End Function

    Private Shared Function _DrawIcon(ByVal eIcon As EnumIcon, ByVal iSize As Integer) As Bitmap
        Dim oBmp As New Bitmap(iSize, iSize)
        Dim s As Single = iSize / 16.0F
        Using g As Graphics = Graphics.FromImage(oBmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.ScaleTransform(s, s)
            Select Case eIcon
                Case EnumIcon.Folder, EnumIcon.FolderOpen
                    g.FillRectangle(Brushes.Goldenrod, 1, 3, 6, 3)
                    g.FillRectangle(Brushes.Gold, 1, 5, 14, 9)
                    If eIcon = EnumIcon.FolderOpen Then g.FillPolygon(Brushes.Khaki, New PointF() {New PointF(3, 8), New PointF(16, 8), New PointF(14, 14), New PointF(1, 14)})
                    g.DrawRectangle(Pens.DarkGoldenrod, 1, 5, 14, 9)
                Case EnumIcon.File
                    g.FillRectangle(Brushes.White, 3, 1, 10, 14)
                    g.DrawRectangle(Pens.DimGray, 3, 1, 10, 14)
                    For y As Integer = 5 To 12 Step 3
                        g.DrawLine(Pens.SteelBlue, 5, y, 11, y)
                    Next
                Case EnumIcon.SortUp
                    g.FillPolygon(Brushes.DimGray, New PointF() {New PointF(4, 11), New PointF(12, 11), New PointF(8, 5)})
                Case EnumIcon.SortDown
                    g.FillPolygon(Brushes.DimGray, New PointF() {New PointF(4, 5), New PointF(12, 5), New PointF(8, 11)})
            End Select
        End Using
        Return oBmp
    End Function
#End Region
End Class

Public Module modListViewSort
    ''' <summary>
    ''' Marks iNewColumn with the sort mark of listView.Sorting, clears the mark of iPreviousColumn
    ''' and hands iNewColumn back through iPreviousColumn. The marks are images of the small list.
    ''' </summary>
    Public Sub SetSortIcons(ByVal listView As ListView, ByRef iPreviousColumn As Integer, ByVal iNewColumn As Integer)
        If iPreviousColumn >= 0 AndAlso iPreviousColumn < listView.Columns.Count Then listView.Columns(iPreviousColumn).ImageIndex = -1
        If listView.Sorting = SortOrder.Descending Then
            listView.Columns(iNewColumn).ImageIndex = SystemImageListManager.EnumIcon.SortDown
        Else
            listView.Columns(iNewColumn).ImageIndex = SystemImageListManager.EnumIcon.SortUp
        End If
        iPreviousColumn = iNewColumn
    End Sub
End Module
End Namespace
