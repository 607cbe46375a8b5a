Imports System.Windows.Forms

Friend Class frmDescription

    Public Property _SaveIsPressed As Boolean = False

    Public Sub New(Title As String, Description As String, CaptionSave As String, CaptionCancel As String)

        ' This call is required by the designer.
        Me.InitializeComponent()
        Try
            Me.Text = Title
            Me.txtInput.Text = Description

            Me.btnSave.Text = CaptionSave
            Me.btnCancel.Text = CaptionCancel
        Catch ex As Exception


        End Try
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' The flag must be set before hiding, because hiding ends ShowDialog in the caller. Neither
    ''' button sets DialogResult, so the flag is what tells Save from Cancel.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

        Me._SaveIsPressed = True

        Try
            Me.btnCancel_Click(Nothing, Nothing)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Hides rather than closes, so the caller can still read txtInput and the flag. The caller
    ''' closes and disposes the form.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' A DialogResult ends ShowDialog and hides the form; Hide() under Mono leaves the other forms disabled.
        Me.DialogResult = DialogResult.Cancel
    End Sub

End Class
