Imports ElreFen._Button

Public Class CButtonTests
    <Fact>
    Public Sub Click_RaisesOnClick_AndOpensContextMenu()
        Dim oMenu As New ContextMenuStrip()
        oMenu.Items.Add("One")
        Dim oButton As New CButton With {.Text = "Go", .ContextMenuStrip = oMenu}
        Dim iClicks As Integer
        ' The handler counts raised _evOnClick events and leaves bHandled as it is, so the click
        ' goes on to open the ContextMenuStrip.
        AddHandler oButton._evOnClick, Sub(s, e, ByRef bHandled) iClicks += 1
        Using oForm = Host(oButton)
            oButton.PerformClick()
            Pump()
            Assert.Equal(1, iClicks)
            Assert.True(oMenu.Visible)
            ' The menu is closed here so that no open popup is left behind when the form is
            ' disposed.
            oMenu.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Draws_ColoursAndHover()
        ' Both gradient ends get the same colour, so every sampled pixel has an exact colour. The
        ' sample point (10,15) lies well inside the 6-pixel rounded corner.
        Dim oButton As New CButton With {.Width = 80, .Height = 30, ._Color1 = Color.Red, ._Color2 = Color.Red, ._ColorMouseOver1 = Color.Blue, ._ColorMouseOver2 = Color.Blue, ._RoundedCorner = 6}
        Using oForm = Host(oButton)
            ' The pointer is first moved off the button, so the first render shows the normal
            ' colours, not the hover colours.
            XInput.MoveTo(oForm, New Point(300, 300))
            Pump()
            Assert.Equal(Color.Red.ToArgb(), Render(oButton).GetPixel(10, 15).ToArgb())
            XInput.MoveTo(oButton, New Point(10, 10))
            Pump()
            Assert.Equal(Color.Blue.ToArgb(), Render(oButton).GetPixel(10, 15).ToArgb())
            XInput.MoveTo(oForm, New Point(300, 300))
            Pump()
            Assert.Equal(Color.Red.ToArgb(), Render(oButton).GetPixel(10, 15).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub NewImageOnShownButton_Draws()
        Dim oButton As New CButton With {.Width = 80, .Height = 30, ._Color1 = Color.Red, ._Color2 = Color.Red}
        Using oForm = Host(oButton)
            Assert.Equal(Color.Red.ToArgb(), Render(oButton).GetPixel(40, 15).ToArgb())
            ' The 10-pixel image is centred on the 80x30 button, covering 35-45 by 10-20, so pixel
            ' (40,15) turns blue only if setting Image on a shown button repaints it.
            oButton.Image = Solid(Color.Blue, 10)
            Assert.Equal(Color.Blue.ToArgb(), Render(oButton).GetPixel(40, 15).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub TextNothing_CreatesWindow()
        ' Text = Nothing, together with a default arrow image, must not stop the button from
        ' creating its window handle.
        Dim oButton As New CButton With {.Text = Nothing, ._ImageDefault = CButton.EnumImageDefault.Arrow_Left}
        Using oForm = Host(oButton)
            Assert.True(oButton.IsHandleCreated)
        End Using
    End Sub
End Class
