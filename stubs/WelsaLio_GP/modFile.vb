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
    End Module
End Namespace
