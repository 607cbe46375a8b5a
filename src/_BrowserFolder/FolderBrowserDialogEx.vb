Namespace _BrowserFolder
''' <summary>
''' The folder dialog of TextBox_Folder and EditorFolder. FolderBrowserDialog cannot be inherited,
''' so this holds one and passes its members through.
''' </summary>
Public Class FolderBrowserDialogEx
    Inherits System.ComponentModel.Component

    Private oDialog As New FolderBrowserDialog

    ''' <summary>
    ''' The text shown above the folder tree.
    ''' </summary>
    Public Property Description As String
        Get
            Return oDialog.Description
        End Get
        Set(ByVal value As String)
            oDialog.Description = value
        End Set
    End Property

    ''' <summary>
    ''' The folder selected when the dialog opens, and the one chosen after OK.
    ''' </summary>
    Public Property SelectedPath As String
        Get
            Return oDialog.SelectedPath
        End Get
        Set(ByVal value As String)
            oDialog.SelectedPath = value
        End Set
    End Property

    Public Property ShowNewFolderButton As Boolean
        Get
            Return oDialog.ShowNewFolderButton
        End Get
        Set(ByVal value As Boolean)
            oDialog.ShowNewFolderButton = value
        End Set
    End Property

    Public Function ShowDialog() As DialogResult
        Return oDialog.ShowDialog()
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso oDialog IsNot Nothing Then
            oDialog.Dispose()
            oDialog = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
