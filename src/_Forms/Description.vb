' Shows the frmDescription text-entry dialog modally, with a title, an initial value and captions
' for its Save and Cancel buttons. It applies only the colour overrides that were set to something
' other than Color.Empty. It returns True and writes the edited text back through Value only when
' the form reports that Save was pressed; otherwise Value is left unchanged. The form is closed
' and disposed afterwards.
Namespace _Forms
Public Class Description

    Public Property _BackcolorForm As Color = Color.Empty

    Public Property _BackcolorButton1 As Color = Color.Empty

    Public Property _BackcolorButton2 As Color = Color.Empty

    Public Property _ForecolorForm As Color = Color.Empty

    Public Property _ForecolorButton As Color = Color.Empty

    Public Function _Show(Title As String, CaptionCancel As String, CaptionSave As String, ByRef Value As String) As Boolean

        Dim oFrmDescription As frmDescription = Nothing
        Dim IsSaved As Boolean = False
        Try
            oFrmDescription = New frmDescription(Title, Value, CaptionSave, CaptionCancel)
            ' Errors while applying colours are swallowed so the dialog still opens with its
            ' designer colours.
            Try
                If Me._BackcolorForm <> Color.Empty Then
                    oFrmDescription.BackColor = Me._BackcolorForm
                End If
                If Me._ForecolorForm <> Color.Empty Then
                    oFrmDescription.ForeColor = Me._ForecolorForm
                End If
                If Me._BackcolorButton1 <> Color.Empty Then
                    oFrmDescription.btnSave._Color1 = Me._BackcolorButton1
                    oFrmDescription.btnCancel._Color1 = Me._BackcolorButton1
                End If
                If Me._BackcolorButton2 <> Color.Empty Then
                    oFrmDescription.btnSave._Color2 = Me._BackcolorButton2
                    oFrmDescription.btnCancel._Color2 = Me._BackcolorButton2
                End If
                If Me._ForecolorButton <> Color.Empty Then
                    oFrmDescription.btnSave.ForeColor = Me._ForecolorButton
                    oFrmDescription.btnCancel.ForeColor = Me._ForecolorButton
                End If
            Catch ex As Exception

            End Try
            ' Any way of closing the dialog other than the Save button leaves _SaveIsPressed
            ' False. The method then returns False and keeps the caller's text.
            oFrmDescription.ShowDialog()
            IsSaved = oFrmDescription._SaveIsPressed
            If IsSaved Then
                Value = oFrmDescription.txtInput.Text
            End If
        Catch ex As Exception

        End Try

        ' The result is assigned before cleanup so that a failure in Close or Dispose cannot
        ' change it.
        _Show = IsSaved
        If oFrmDescription IsNot Nothing Then
            Try
                oFrmDescription.Close()
                oFrmDescription.Dispose()
            Catch ex As Exception

            End Try
            oFrmDescription = Nothing
        End If
    End Function

End Class
End Namespace
