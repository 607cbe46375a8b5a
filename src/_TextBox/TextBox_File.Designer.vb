Namespace _TextBox
Partial Class TextBox_File
    Inherits System.Windows.Forms.TextBox
    Implements IDisposable

    Private disposed As Boolean

    Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                'libera risorse gestite
            End If
            'libera risorse non gestite
            Local_Finalize()
            Try : MyBase.Dispose() : Catch ex As Exception : End Try
            Me.disposed = True
        End If
    End Sub

#Region "Controls dichiarations - Start"
    WithEvents btnPath As New Button
#End Region

End Class
End Namespace
