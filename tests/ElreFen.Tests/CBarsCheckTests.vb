Imports ElreFen._CheckBox

Public Class CBarsCheckTests
    ''' <summary>
    ''' Each item is added under key "k" plus its index, so the tests can look items up by key and
    ''' index; six items overflow the 478-pixel-wide bar, while three do not.
    ''' </summary>
    Private Function NewBar(iItems As Integer) As CBars_Check
        Dim oBar As New CBars_Check With {.Size = New Size(478, 58)}
        For i As Integer = 0 To iItems - 1
            oBar._Add("k" & i, "Item " & i)
        Next
        Return oBar
    End Function

    <Fact>
    Public Sub SingleSelection_ClickChecksOne_ScrollsIntoView_RaisesChecked()
        Dim oBar = NewBar(6)
        Dim oChecked As New List(Of String)
        ' The handler records the Tag of each item passed to _evChecked, so the list below shows
        ' the order and count of every Checked event.
        AddHandler oBar._evChecked, Sub(s) oChecked.Add(CStr(s.Tag))
        Using oForm = Host(oBar)
            Dim oItem4 = oBar._Item(4)
            Dim oPanel = oItem4.Parent
            ' Before any click, item 4 ends past the panel's right edge, so the click has to
            ' scroll it into view.
            Assert.True(oItem4.Right > oPanel.Width)

            oItem4.PerformClick()
            Pump()
            Assert.True(oItem4.Checked)
            Assert.True(oItem4.Left >= 0 AndAlso oItem4.Right <= oPanel.Width)

            ' Item 5 is the last item, so bringing it into view stops with its right edge on the
            ' panel's edge and does not scroll past the end.
            oBar._Item(5).PerformClick()
            Assert.Equal(oPanel.Width, oBar._Item(5).Right)

            ' Clicking the item that is already checked leaves it checked and raises _evChecked
            ' again, which is why "k5" is recorded twice.
            oBar._Item(5).PerformClick()
            Assert.True(oBar._Item(5).Checked)
            Assert.Equal(1, oBar._Item.Where(Function(o) o.Checked).Count())
            Assert.Equal({"k4", "k5", "k5"}, oChecked)
        End Using
    End Sub

    <Fact>
    Public Sub AddRemove_KeepsLayout_AndArrowsFollowOverflow()
        Dim oBar = NewBar(3)
        Using oForm = Host(oBar)
            Assert.IsType(Of CCheckBoxButton)(oBar._Item(0))
            Assert.False(oBar._Arrow_ButtonUp.Visible)
            Dim sKey As String = ""
            ' sKey is passed empty and is expected to hold a generated key afterwards; the item it
            ' names goes after the three existing ones, at index 3.
            oBar._Add(sKey, "Generated")
            oBar._Add("k4", "Item 4")
            Assert.NotEmpty(sKey)
            Assert.Equal(3, oBar._IndexFromKey(sKey))
            ' Five items overflow the bar, so both arrows appear.
            Assert.True(oBar._Arrow_ButtonUp.Visible AndAlso oBar._Arrow_ButtonDown.Visible)

            ' Removing k1 shifts the later items down by one index and one slot to the left: k2
            ' moves to index 1 and Left 100, which also shows each item takes a 100-pixel slot.
            ' Four items fit, so the up arrow hides again.
            oBar._Remove("k1")
            Assert.Equal(-1, oBar._IndexFromKey("k1"))
            Assert.Equal(1, oBar._IndexFromKey("k2"))
            Assert.Equal(100, oBar._Item(1).Left)
            Assert.False(oBar._Arrow_ButtonUp.Visible)

            oBar._RemoveAt(0)
            Assert.Equal(0, oBar._IndexFromKey("k2"))
            Assert.Equal(0, oBar._Item(0).Left)

            Dim oGone = oBar._Item(0)
            oBar._Clear()
            Assert.Empty(oBar._Item)
            ' _Clear must dispose the item controls it removes, not just detach them.
            Assert.True(oGone.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub ArrowButtons_ScrollStripByItems()
        Dim oBar = NewBar(6)
        Using oForm = Host(oBar)
            Dim oPanel = oBar._Item(0).Parent
            ' One click on the down arrow shifts the strip by one item width, so item 0 moves from
            ' 0 to -100.
            oBar._Arrow_ButtonDown.PerformClick()
            Assert.Equal(-100, oBar._Item(0).Left)
            ' The second step is clamped so the strip stops with the last item flush against the
            ' right edge.
            oBar._Arrow_ButtonDown.PerformClick()
            Assert.Equal(oPanel.Width, oBar._Item(5).Right)
            oBar._Clear()
            For i As Integer = 0 To 5
                oBar._Add("n" & i, "New " & i)
            Next
            ' Clearing and filling the bar again starts the new strip from the left edge, not from
            ' the old scroll position.
            Assert.Equal(0, oBar._Item(0).Left)
            oBar._Arrow_ButtonDown.PerformClick()
            oBar._Arrow_ButtonDown.PerformClick()
            oBar._Arrow_ButtonUp.PerformClick()
            oBar._Arrow_ButtonUp.PerformClick()
            Assert.Equal(0, oBar._Item(0).Left)

            ' Removing the items the strip was scrolled to leaves it at the start, and up is safe.
            For i As Integer = 6 To 9
                oBar._Add("n" & i, "New " & i)
            Next
            For i As Integer = 1 To 9
                oBar._Arrow_ButtonDown.PerformClick()
            Next
            ' The bar is scrolled fully down, then the items from index 9 down to 3 are removed,
            ' leaving three items that fit, so the strip has to return to 0.
            For i As Integer = 9 To 3 Step -1
                oBar._RemoveAt(i)
            Next
            Assert.Equal(0, oBar._Item(0).Left)
            oBar._Arrow_ButtonUp.PerformClick()
            Assert.Equal(0, oBar._Item(0).Left)
        End Using
    End Sub

    <Fact>
    Public Sub HiddenItems_TakeNoRoom()
        Dim oBar = NewBar(6)
        Using oForm = Host(oBar)
            Dim oPanel = oBar._Item(0).Parent
            oBar._Item(1).Visible = False
            oBar._Item(5).Visible = False
            ' Changing Visible alone does not re-lay the items, so _Control_Move is called after
            ' each change.
            oBar._Control_Move()
            ' A hidden item keeps no slot: item 2 starts where item 0 ends, and four visible items
            ' fit without a down arrow.
            Assert.Equal(oBar._Item(0).Right, oBar._Item(2).Left)
            Assert.False(oBar._Arrow_ButtonDown.Visible)
            oBar._Item(5).Visible = True
            oBar._Control_Move()
            oBar._Arrow_ButtonDown.PerformClick()
            Assert.Equal(oPanel.Width, oBar._Item(5).Right)
        End Using
    End Sub

    <Fact>
    Public Sub ArrowButtons_AutosizeItems_StepByTheirOwnLength()
        ' With _Autosize each item is sized to its caption, so the items have different widths.
        Dim oBar As New CBars_Check With {.Size = New Size(478, 58), ._Autosize = True}
        For Each s In {"One", "A much longer caption", "Two", "Another long caption here", "Three", "Four", "Five"}
            oBar._Add(s, s)
        Next
        Using oForm = Host(oBar)
            ' Each arrow click steps by the width of the item being scrolled past: two down clicks
            ' bring item 2 to the left edge, and one up click brings back exactly item 1.
            oBar._Arrow_ButtonDown.PerformClick()
            oBar._Arrow_ButtonDown.PerformClick()
            Assert.Equal(0, oBar._Item(2).Left)
            oBar._Arrow_ButtonUp.PerformClick()
            Assert.Equal(0, oBar._Item(1).Left)
        End Using
    End Sub
End Class
