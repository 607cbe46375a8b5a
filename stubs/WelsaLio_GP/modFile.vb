' Replaces the outside library WelsaLio_GP (can't be had): only the members ElreFen calls.
Imports System.IO

Namespace _File
    Public Module modFile
        ''' <summary>
        ''' The folder of a path: the path itself when it is a folder, "" when there is none.
        ''' </summary>
        Public Function _GetFolder(ByVal sPath As String) As String
            If String.IsNullOrEmpty(sPath) Then Return ""
            If Directory.Exists(sPath) Then Return sPath
            Try
                Return If(Path.GetDirectoryName(sPath), "")
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' True when the file is there.
        ''' </summary>
        Public Function _Exist(ByVal sFile As String) As Boolean
            If String.IsNullOrEmpty(sFile) Then Return False
            Return File.Exists(sFile)
        End Function

        ''' <summary>
        ''' The file name of a path, with or without its extension.
        ''' </summary>
        Public Function _GetFileName(ByVal sPath As String, ByVal bExtension As Boolean) As String
            If String.IsNullOrEmpty(sPath) Then Return ""
            If bExtension Then Return Path.GetFileName(sPath)
            Return Path.GetFileNameWithoutExtension(sPath)
        End Function

        ''' <summary>
        ''' The last write time (UTC ticks) and the size in bytes (as text) of a file; 0 and "" when
        ''' the file is not there.
        ''' </summary>
        Public Sub _DateTime_Size(ByVal sFile As String, ByRef lDateTime As Long, ByRef sSize As String)
            lDateTime = 0 : sSize = ""
            Try
                Dim oInfo As New FileInfo(sFile)
                If oInfo.Exists Then
                    lDateTime = oInfo.LastWriteTimeUtc.Ticks
                    sSize = oInfo.Length.ToString()
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Deletes a file; True when it is gone.
        ''' </summary>
        Public Function _Delete(ByVal sFile As String) As Boolean
            Try
                If File.Exists(sFile) Then File.Delete(sFile)
                Return Not File.Exists(sFile)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The files matching a pattern such as "folder/*.xml", sorted by name; an empty list when
        ''' the folder is not there.
        ''' </summary>
        Public Function _List(ByVal sPattern As String, ByRef vFile() As String) As Integer
            Dim sFolder As String = Path.GetDirectoryName(sPattern)
            If String.IsNullOrEmpty(sFolder) Then sFolder = "."
            If Directory.Exists(sFolder) Then
                vFile = Directory.GetFiles(sFolder, Path.GetFileName(sPattern))
                Array.Sort(vFile, StringComparer.OrdinalIgnoreCase)
            Else
                vFile = New String() {}
            End If
            Return vFile.Length
        End Function
    End Module
End Namespace
