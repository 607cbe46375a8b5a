Imports System.Reflection
Imports ElreFen.ListViewGroupCollapse

Public Class ListViewGroupCollapseTests
    Private Function NewList() As ListViewGroupCollapse.ListViewGroupCollapse
        ' The list's location (10, 20) and the first column's width of 100 are the offsets the
        ' tests expect in the rectangles _evShow reports.
        Dim oList As New ListViewGroupCollapse.ListViewGroupCollapse With {
            .View = View.Details, .FullRowSelect = True, .Location = New Point(10, 20), .Size = New Size(300, 200)}
        oList.Columns.Add("Name", 100)
        oList.Columns.Add("Value", 80)
        oList.Items.Add(New ListViewItem({"a", "1"}))
        oList.Items.Add(New ListViewItem({"b", "2"}))
        Return oList
    End Function

    ''' <summary>
    ''' A left click released at the point, as the list sees it.
    ''' </summary>
    Private Sub ClickAt(oList As ListView, oPoint As Point)
        ' Invoke on the base-class method still dispatches to the list's override of OnMouseUp, so
        ' the list handles the click without real input.
        GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(oList, {New MouseEventArgs(MouseButtons.Left, 1, oPoint.X, oPoint.Y, 0)})
    End Sub

    <Fact>
    Public Sub ClickOnCell_RaisesShowWithCellRectangleInParent_ThenHide()
        Dim oList = NewList()
        Dim rShown As Rectangle, iShownColumn As Integer = -1, iHidden As Integer = -1
        AddHandler oList._evShow, Sub(hit, r, iCol, ByRef bCancel)
                                      rShown = r
                                      iShownColumn = iCol
                                  End Sub
        AddHandler oList._evHide, Sub(hit, iCol) iHidden = iCol
        Using oForm = Host(oList)
            Dim rCell = oList.Items(1).SubItems(1).Bounds
            ClickAt(oList, New Point(rCell.X + 10, rCell.Y + 2))
            Assert.Equal(1, iShownColumn)
            ' The rectangle is in the parent's coordinates: x = 10 + 100 (column 0's width), y =
            ' 20 + the row top, and the width of 80 is column 1's width.
            Assert.Equal(New Rectangle(10 + 100, 20 + rCell.Y, 80, rCell.Height), rShown)

            oList.Items(0).Selected = True
            ' Changing the selection hides the shown cell and reports its column.
            Assert.Equal(1, iHidden)
        End Using
    End Sub

    <Fact>
    Public Sub CancelledShow_OrHide_RaisesNoHide()
        Dim oList = NewList()
        Dim bCancelIt As Boolean = True, iShows As Integer, iHides As Integer
        AddHandler oList._evShow, Sub(hit, r, iCol, ByRef bCancel)
                                      iShows += 1
                                      bCancel = bCancelIt
                                  End Sub
        AddHandler oList._evHide, Sub(hit, iCol) iHides += 1
        Using oForm = Host(oList)
            Dim rCell = oList.Items(0).Bounds
            ' The first show is cancelled, so the selection change that follows has nothing to
            ' hide.
            ClickAt(oList, New Point(rCell.X + 10, rCell.Y + 2))
            oList.Items(1).Selected = True
            bCancelIt = False
            ClickAt(oList, New Point(rCell.X + 10, rCell.Y + 2))
            ' _Hide closes the shown cell without raising _evHide, so the selection change after
            ' it raises no hide event either.
            oList._Hide()
            oList.Items(0).Selected = True
            ' This point lies below the two rows, where no cell is hit, so no third show is
            ' raised.
            ClickAt(oList, New Point(50, 190))
            Assert.Equal(2, iShows)
            Assert.Equal(0, iHides)
        End Using
    End Sub

    <Fact>
    Public Sub ClickAfterHorizontalScroll_ReportsTheCellUnderThePointer()
        Dim oList = NewList()
        ' The columns now total 470 pixels in a 300-pixel-wide list, so a horizontal scroll bar
        ' appears.
        oList.Columns(0).Width = 200
        oList.Columns(1).Width = 150
        oList.Columns.Add("More", 120)
        Dim rShown As Rectangle, iShownColumn As Integer = -1
        AddHandler oList._evShow, Sub(hit, r, iCol, ByRef bCancel)
                                      rShown = r
                                      iShownColumn = iCol
                                  End Sub
        Using oForm = Host(oList)
            ' A click on the right of the horizontal scroll bar's track scrolls the list a page.
            Dim oBar = DirectCast(GetType(ListView).GetField("h_scroll", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oList), ScrollBar)
            XInput.Click(oList, New Point(oBar.Right - 40, oBar.Top + oBar.Height \ 2))
            Dim rCell = oList.Items(1).SubItems(1).Bounds
            ' The row now starts left of the list's edge while column 1 is still in view, which
            ' shows the list has scrolled.
            Assert.True(oList.Items(1).Bounds.X < 0 AndAlso rCell.X > 0)
            ClickAt(oList, New Point(rCell.X + 10, rCell.Y + 2))
            Assert.Equal(1, iShownColumn)
            ' The x offset comes from the scrolled cell position rather than from column 0's
            ' width, and the width is column 1's 150.
            Assert.Equal(New Rectangle(10 + rCell.X, 20 + rCell.Y, 150, rCell.Height), rShown)
        End Using
    End Sub
End Class
