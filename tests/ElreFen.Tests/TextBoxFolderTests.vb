Imports System.IO
Imports ElreFen._TextBox

Public Class TextBoxFolderTests
    <Fact>
    Public Sub BrowseButton_OpensFolderDialog_PutsChosenFolderInBox()
        ' The temp folder without its trailing separator, which is the form the box's Text takes
        ' in the asserts.
        Dim sRoot As String = Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar)
        ' A fresh subfolder for the dialog to start in and return; it is removed in the Finally
        ' block.
        Dim sChosen As String = Path.Combine(sRoot, "tbf_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sChosen)
        Dim oBox As New TextBox_Folder With {.Location = New Point(10, 10), .Width = 200, .Text = sRoot, ._Title = "Pick one"}
        Dim sBefore As String = Nothing, sAfter As String = Nothing, sDialogTexts As String = Nothing
        ' The Before handler moves the folder the dialog starts from, the dialog is confirmed.
        AddHandler oBox._evButtonClickBefore, Sub(ByRef s)
                                                    sBefore = s
                                                    s = sChosen
                                                End Sub
        AddHandler oBox._evButtonClickAfter, Sub(ByRef s) sAfter = s
        Try
            Using oForm = Host(oBox)
                ' The browse button sits on the form beside the box, and it is the only button
                ' there.
                Dim oButton = oForm.Controls.OfType(Of Button)().Single()
                OnDialog(Sub(oDialog)
                             ' Joins the texts of every control in the dialog, so the title is
                             ' found wherever the dialog shows it.
                             sDialogTexts = String.Join("|", AllTexts(oDialog))
                             Find(Of Button)(oDialog, "OK").PerformClick()
                         End Sub)
                oButton.PerformClick()
                Assert.Contains("Pick one", sDialogTexts)
                ' Before receives the box's text as it stood. After, and then the box itself, get
                ' the folder that Before substituted, which shows the dialog returned it.
                Assert.Equal(sRoot, sBefore)
                Assert.Equal(sChosen, sAfter)
                Assert.Equal(sChosen, oBox.Text)

                sAfter = Nothing
                OnDialog(Sub(oDialog) Find(Of Button)(oDialog, "Cancel").PerformClick())
                oBox.Text = sRoot
                oButton.PerformClick()
                ' Cancelling raises no After event and leaves the text as it was.
                Assert.Null(sAfter)
                Assert.Equal(sRoot, oBox.Text)
            End Using
        Finally
            ' Runs even if an assert fails, so the subfolder does not outlive the test.
            Directory.Delete(sChosen)
        End Try
    End Sub

    Private Iterator Function AllTexts(oParent As Control) As IEnumerable(Of String)
        For Each oChild As Control In oParent.Controls
            Yield oChild.Text
            For Each s In AllTexts(oChild)
                Yield s
            Next
        Next
    End Function
End Class
