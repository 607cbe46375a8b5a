Imports ElreFen._Forms

Public Class DialogsTests
    ''' <summary>
    ''' The dialog's visible CButtons, left to right.
    ''' </summary>
    Private Shared Function Buttons(oForm As Form) As List(Of ElreFen._Button.CButton)
        ' Sorting by Left makes an index match the button's place on screen, so index 1 is the
        ' middle button.
        Return oForm.Controls.OfType(Of ElreFen._Button.CButton)().Where(Function(b) b.Visible).OrderBy(Function(b) b.Left).ToList()
    End Function

    ''' <summary>
    ''' The dialog's buttons cut by its bottom or right edge.
    ''' </summary>
    Private Shared Function ButtonsOutside(oForm As Form) As List(Of String)
        ' Each button whose bounds are not fully inside the client area is reported by name and
        ' bounds, so a failed assertion shows what was cut off.
        Return oForm.Controls.OfType(Of ButtonBase)().Where(Function(b) b.Visible AndAlso Not oForm.ClientRectangle.Contains(b.Bounds)).Select(Function(b) b.Name & b.Bounds.ToString).ToList()
    End Function

    <Fact>
    Public Sub MsgBox_Question_ReturnsPressedButton()
        Dim vOutside As New List(Of String)
        Dim vCaptions As List(Of String) = Nothing
        Dim sMessage As String = Nothing
        OnDialog(Sub(f)
                     vCaptions = Buttons(f).Select(Function(b) b.Text).ToList()
                     sMessage = f.Controls.OfType(Of TextBox)().First().Text
                     vOutside.AddRange(ButtonsOutside(f))
                     ' Pressing the second button ("No") must make _Question return
                     ' DialogResult.No. The dialog shows the captions in the order given and shows
                     ' the message in its text box.
                     Buttons(f)(1).PerformClick()
                 End Sub)
        Assert.Equal(DialogResult.No, MsgBox._Question("Go on?", 1, "Yes", "No", "Cancel", Title:="Ask"))
        Assert.Equal({"Yes", "No", "Cancel"}, vCaptions)
        Assert.Equal("Go on?", sMessage)

        ' Return in the message presses the default button, through the form's own dialog keys
        ' (Xvfb under load can lose a real key); Cancel ends the dialog if it does not.
        OnDialog(Sub(f)
                     f.Controls.OfType(Of TextBox)().First().Focus()
                     ' ProcessDialogKey is protected, so it is called through reflection at
                     ' instance, non-public binding, to send Return to the form.
                     f.GetType().GetMethod("ProcessDialogKey", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(f, {Keys.Return})
                     If f.DialogResult = DialogResult.None Then Buttons(f)(2).PerformClick()
                 End Sub)
        ' The second argument is 2 here, and Return giving No, the second caption, shows that
        ' argument picks the button Return presses, counted from 1. If Return did nothing, the
        ' fallback Cancel click would fail this assertion.
        Assert.Equal(DialogResult.No, MsgBox._Question("Go on?", 2, "Yes", "No", "Cancel"))
        Assert.True(vOutside.Count = 0, String.Join(" ", vOutside))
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
        ' The third argument becomes the dialog title, as the form Text read in the handler shows.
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
        ' No handler presses anything here: after the 600 ms Exit_Timeout the dialog closes by
        ' itself with the second button's result, No. The upper bound of the range leaves room for
        ' slow machines.
        Assert.Equal(DialogResult.No, MsgBox._Question("Wait", 2, Exit_Timeout:=600))
        Assert.InRange(oWatch.ElapsedMilliseconds, 500, 5000)
    End Sub

    <Fact>
    Public Sub Description_SaveReturnsEditedText_CancelKeepsOld()
        Dim vOutside As New List(Of String)
        Dim sValue = "old"
        OnDialog(Sub(f)
                     f.Controls.OfType(Of TextBox)().First().Text = "new"
                     vOutside.AddRange(ButtonsOutside(f))
                     Find(Of ElreFen._Button.CButton)(f, "Keep").PerformClick()
                 End Sub)
        ' _Show returns True for the "Keep" button and writes the edited text back through the
        ' ByRef sValue.
        Assert.True(New Description()._Show("Name", "Drop", "Keep", sValue))
        Assert.Equal("new", sValue)

        OnDialog(Sub(f)
                     f.Controls.OfType(Of TextBox)().First().Text = "other"
                     Find(Of ElreFen._Button.CButton)(f, "Drop").PerformClick()
                 End Sub)
        ' With "Drop", _Show returns False, and sValue keeps "new" even though the text box was
        ' changed to "other".
        Assert.False(New Description()._Show("Name", "Drop", "Keep", sValue))
        Assert.Equal("new", sValue)
        Assert.True(vOutside.Count = 0, String.Join(" ", vOutside))
    End Sub

    <Fact>
    Public Sub ElementShowHideOrder_MovesAndReordersElements()
        Dim vOutside As New List(Of String)
        Dim vElement(3) As ElementShowHideOrder.S_Element
        For i = 0 To 3
            ' C3 is not enabled and is left out of both lists; C2 starts hidden, so the Show list
            ' holds C0 and C1 and the Hide list holds C2.
            vElement(i) = New ElementShowHideOrder.S_Element With {.bEnabled = i < 3, .Title = "C" & i, .bVisible = i <> 2, .DisplayIndex = i, .ColumnNumber = i}
        Next
        OnDialog(Sub(f)
                     ' The dialog's lists and buttons are reached through Member by field name,
                     ' since the test needs their private instances.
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
                     ' The drag is made by raising the mouse events directly: press on item 1
                     ' (C2), move over item 0, release there, so C2 ends up above C1.
                     Fire(lstShow, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, r1.X + 2, r1.Y + 2, 0))
                     Fire(lstShow, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, r0.X + 2, r0.Y + 2, 0))
                     Fire(lstShow, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, r0.X + 2, r0.Y + 2, 0))
                     ' C1 back above C2 with the up arrow.
                     Fire(lstShow, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, r1.X + 2, r1.Y + 2, 0))
                     Fire(lstShow, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, r1.X + 2, r1.Y + 2, 0))
                     ' A press and release on item 1 selects C1 without dragging, and
                     ' btnMoveBefore then lifts it above C2, leaving the Show list as C1, C2.
                     DirectCast(Member(f, "btnMoveBefore"), Button).PerformClick()
                     vOutside.AddRange(ButtonsOutside(f))
                     Find(Of ElreFen._Button.CButton)(f, "OK").PerformClick()
                 End Sub)
        Assert.True(New ElementShowHideOrder()._Show("Columns", "OK", "Cancel", "Show", "Hide", vElement))
        Assert.Equal({False, True, True}, vElement.Take(3).Select(Function(e) e.bVisible))
        ' The shown items are numbered first in list order (C1=0, C2=1), then the hidden C0 (2),
        ' while the disabled C3 keeps its 3.
        Assert.Equal({2, 0, 1, 3}, vElement.Select(Function(e) e.DisplayIndex))
        Assert.True(vOutside.Count = 0, String.Join(" ", vOutside))
    End Sub

    <Fact>
    Public Sub ElementShowHideOrder_PressBelowTheItems_ThenMoveOverOne_KeepsTheOrder()
        Dim vElement(2) As ElementShowHideOrder.S_Element
        For i = 0 To 2
            vElement(i) = New ElementShowHideOrder.S_Element With {.bEnabled = True, .Title = "C" & i, .bVisible = True, .DisplayIndex = i, .ColumnNumber = i}
        Next
        OnDialog(Sub(f)
                     Dim lstShow = DirectCast(Member(f, "lstToShow"), ListBox)
                     lstShow.Focus()
                     Pump()
                     ' Item 0 is selected before the press, so a drag wrongly started from that
                     ' selection would show up as a change in order.
                     lstShow.SetSelected(0, True)
                     Dim r1 = lstShow.GetItemRectangle(1), r2 = lstShow.GetItemRectangle(2)
                     ' The press falls 40 pixels below the last item, on no item, so the following
                     ' move and release over item 1 must not reorder anything.
                     Fire(lstShow, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, r2.X + 2, r2.Bottom + 40, 0))
                     Fire(lstShow, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, r1.X + 2, r1.Y + 2, 0))
                     Fire(lstShow, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, r1.X + 2, r1.Y + 2, 0))
                     Find(Of ElreFen._Button.CButton)(f, "OK").PerformClick()
                 End Sub)
        Assert.True(New ElementShowHideOrder()._Show("Columns", "OK", "Cancel", "Show", "Hide", vElement))
        Assert.Equal({0, 1, 2}, vElement.Select(Function(e) e.DisplayIndex))
    End Sub
End Class
