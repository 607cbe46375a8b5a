' Replaces the outside library WelsaLio_GP (can't be had): only the members ElreFen calls.
Imports System.IO

Namespace _Folder
    Public Module modFolder
        Public Enum EnumFolder
            ''' <summary>The folder where the program keeps its settings</summary>
            Preferences
        End Enum

        ''' <summary>
        ''' The folder with a directory separator at its end; "" stays "".
        ''' </summary>
        Public Function _BackslashAdd(ByVal sFolder As String) As String
            If String.IsNullOrEmpty(sFolder) Then Return ""
            If sFolder.EndsWith(Path.DirectorySeparatorChar) OrElse sFolder.EndsWith(Path.AltDirectorySeparatorChar) Then Return sFolder
            Return sFolder & Path.DirectorySeparatorChar
        End Function

        ''' <summary>
        ''' Creates the folder with its parents; True when it is there.
        ''' </summary>
        Public Function _Create(ByVal sFolder As String) As Boolean
            Try
                If Not String.IsNullOrEmpty(sFolder) Then Directory.CreateDirectory(sFolder)
                Return Directory.Exists(sFolder)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The path of a folder of the program: Preferences is the program's folder under the
        ''' user's application data (~/.config on Linux).
        ''' </summary>
        Public Function _Name(ByVal eFolder As EnumFolder) As String
            Dim sProduct As String = Application.ProductName
            If String.IsNullOrEmpty(sProduct) Then sProduct = "WelsaLio_GP"
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), sProduct)
        End Function
    End Module
End Namespace
