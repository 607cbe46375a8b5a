Imports ElreFen._Forms

Public Class DialogsTests
    ''' <summary>
    ''' The dialog's visible CButtons, left to right.
    ''' </summary>
    Private Shared Function Buttons(oForm As Form) As List(Of ElreFen._Button.CButton)
        Return oForm.Controls.OfType(Of ElreFen._Button.CButton)().Where(Function(b) b.Visible).OrderBy(Function(b) b.Left).ToList()
    End Function

    <Fact>
    Public Sub MsgBox_Question_ReturnsPressedButton()
        Dim vCaptions As List(Of String) = Nothing
        Dim sMessage As String = Nothing
        OnDialog(Sub(f)
                     vCaptions = Buttons(f).Select(Function(b) b.Text).ToList()
                     sMessage = f.Controls.OfType(Of TextBox)().First().Text
                     Buttons(f)(1).PerformClick()
                 End Sub)
        Assert.Equal(DialogResult.No, MsgBox._Question("Go on?", 1, "Yes", "No", "Cancel"))
        Assert.Equal({"Yes", "No", "Cancel"}, vCaptions)
        Assert.Equal("Go on?", sMessage)

        OnDialog(Sub(f) Buttons(f)(2).PerformClick())
        Assert.Equal(DialogResult.Cancel, MsgBox._Question("Go on?", 1, "Yes", "No", "Cancel"))
    End Sub

    <Fact>
    Public Sub MsgBox_ErrorAndMessage_ShowOneButton()
        Dim iButtons As Integer
        Dim sTitle As String = Nothing
        OnDialog(Sub(f)
                     iButtons = Buttons(f).Count
                     sTitle = f.Text
                     Buttons(f)(0).PerformClick()
                 End Sub)
        MsgBox._Error("Broken", "Close", "Failure")
        Assert.Equal(1, iButtons)
        Assert.Equal("Failure", sTitle)
        iButtons = 0
        OnDialog(Sub(f)
                     iButtons = Buttons(f).Count
                     Buttons(f)(0).PerformClick()
                 End Sub)
        MsgBox._Message("Done")
        Assert.Equal(1, iButtons)
    End Sub

    <Fact>
    Public Sub MsgBox_ExitTimeout_PressesDefaultButton()
        Dim oWatch = Stopwatch.StartNew()
        Assert.Equal(DialogResult.No, MsgBox._Question("Wait", 2, Exit_Timeout:=600))
        Assert.InRange(oWatch.ElapsedMilliseconds, 500, 5000)
    End Sub

    <Fact>
    Public Sub Description_SaveReturnsEditedText_CancelKeepsOld()
        Dim sValue = "old"
        OnDialog(Sub(f)
                     f.Controls.OfType(Of TextBox)().First().Text = "new"
                     Find(Of ElreFen._Button.CButton)(f, "Keep").PerformClick()
                 End Sub)
        Assert.True(New Description()._Show("Name", "Drop", "Keep", sValue))
        Assert.Equal("new", sValue)

        OnDialog(Sub(f)
                     f.Controls.OfType(Of TextBox)().First().Text = "other"
                     Find(Of ElreFen._Button.CButton)(f, "Drop").PerformClick()
                 End Sub)
        Assert.False(New Description()._Show("Name", "Drop", "Keep", sValue))
        Assert.Equal("new", sValue)
    End Sub

    <Fact>
    Public Sub ElementShowHideOrder_MovesAndReordersElements()
        Dim vElement(3) As ElementShowHideOrder.S_Element
        For i = 0 To 3
            vElement(i) = New ElementShowHideOrder.S_Element With {.bEnabled = i < 3, .Title = "C" & i, .bVisible = i <> 2, .DisplayIndex = i, .ColumnNumber = i}
        Next
        OnDialog(Sub(f)
                     Dim lstShow = DirectCast(Member(f, "lstToShow"), ListBox)
                     Dim lstHide = DirectCast(Member(f, "lstToHide"), ListBox)
                     Assert.Equal({"C0", "C1"}, lstShow.Items.Cast(Of Object).Select(Function(o) o.ToString()))
                     Assert.Equal({"C2"}, lstHide.Items.Cast(Of Object).Select(Function(o) o.ToString()))
                     ' C2 to the Show list, then C0 to the Hide list.
                     lstHide.SetSelected(0, True)
                     DirectCast(Member(f, "btnMoveToShow"), Button).PerformClick()
                     lstShow.ClearSelected()
                     lstShow.SetSelected(0, True)
                     DirectCast(Member(f, "btnMoveToHide"), Button).PerformClick()
                     ' Drag C2 above C1; a click focuses the list first.
                     lstShow.Focus()
                     Pump()
                     Dim r0 = lstShow.GetItemRectangle(0), r1 = lstShow.GetItemRectangle(1)
                     Fire(lstShow, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, r1.X + 2, r1.Y + 2, 0))
                     Fire(lstShow, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, r0.X + 2, r0.Y + 2, 0))
                     Fire(lstShow, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, r0.X + 2, r0.Y + 2, 0))
                     Find(Of ElreFen._Button.CButton)(f, "OK").PerformClick()
                 End Sub)
        Assert.True(New ElementShowHideOrder()._Show("Columns", "OK", "Cancel", "Show", "Hide", vElement))
        Assert.Equal({False, True, True}, vElement.Take(3).Select(Function(e) e.bVisible))
        Assert.Equal({2, 1, 0, 3}, vElement.Select(Function(e) e.DisplayIndex))
    End Sub
End Class
