' The library's example: one form hosting its controls.
Imports ElreFen._Button
Imports ElreFen._CheckBox
Imports ElreFen._Forms
Imports ElreFen._MaskedTextBox
Imports ElreFen._TabControl
Imports ElreFen._TextBox

Public Module Program
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New frmExample())
    End Sub
End Module

Public Class frmExample
    Inherits Form

    Private WithEvents btnMessage As New CButton With {.Text = "Message", .Left = 10, .Top = 10, .Width = 120, .Height = 30, ._RoundedCorner = 6}
    Private WithEvents btnDescription As New CButton With {.Text = "Description", .Left = 140, .Top = 10, .Width = 120, .Height = 30}
    Private WithEvents chkImage As New CCheckBoxImage With {._Text = "Off", ._TextChecked = "On", .Left = 280, .Top = 10, .Width = 120, .Height = 30}
    Private txtNumber As New TextBox_Input With {._Style = TextBox_Input.EnumStyleTextBox.Number, ._DecimalsNumber = 2, ._AllowMinus = True, .Left = 10, .Top = 50, .Width = 120}
    Private txtTime As New MaskedTextBox_InputTime With {.Left = 140, .Top = 50, .Width = 80}
    Private txtFile As New TextBox_File With {.Left = 10, .Top = 80, .Width = 360}
    Private pnlInfo As New CPanel With {.Left = 10, .Top = 120, .Width = 360, .Height = 60, ._RoundedCorner = 10, ._BorderSize = 1}
    Private tabMain As New CTabControl With {.Left = 10, .Top = 190, .Width = 760, .Height = 360}
    Private expFiles As New UC_WindowsExplorer With {.Dock = DockStyle.Fill, .FolderInitial = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)}

    Public Sub New()
        Me.Text = "ElreFen example"
        Me.Size = New Size(800, 600)
        tabMain.TabPages.Add("Controls")
        tabMain.TabPages.Add("Explorer")
        tabMain.TabPages(1).Controls.Add(expFiles)
        Me.Controls.AddRange(New Control() {btnMessage, btnDescription, chkImage, txtNumber, txtTime, txtFile, pnlInfo, tabMain})
    End Sub

    Private Sub btnMessage_Click(sender As Object, e As EventArgs) Handles btnMessage.Click
        Dim eRes = MsgBox._Question("Keep the number " & txtNumber.Text & "?")
        MsgBox._Message("You chose " & eRes.ToString())
    End Sub

    Private Sub btnDescription_Click(sender As Object, e As EventArgs) Handles btnDescription.Click
        Dim sValue As String = pnlInfo.Text
        If New Description()._Show("Panel text", "Cancel", "Save", sValue) Then pnlInfo.Text = sValue
    End Sub

    Private Sub chkImage_CheckedChanged(sender As Object, e As EventArgs) Handles chkImage.CheckedChanged
        pnlInfo.Enabled = Not chkImage.Checked
    End Sub
End Class
