Imports ElreFen._Button

Public Class CButtonTests
    <Fact>
    Public Sub Click_RaisesOnClick_AndOpensContextMenu()
        Dim oMenu As New ContextMenuStrip()
        oMenu.Items.Add("One")
        Dim oButton As New CButton With {.Text = "Go", .ContextMenuStrip = oMenu}
        Dim iClicks As Integer
        AddHandler oButton._evOnClick, Sub(s, e, ByRef bHandled) iClicks += 1
        Using oForm = Host(oButton)
            oButton.PerformClick()
            Pump()
            Assert.Equal(1, iClicks)
            Assert.True(oMenu.Visible)
            oMenu.Close()
        End Using
    End Sub

    <Fact>
    Public Sub TextNothing_CreatesWindow()
        Dim oButton As New CButton With {.Text = Nothing, ._ImageDefault = CButton.EnumImageDefault.Arrow_Left}
        Using oForm = Host(oButton)
            Assert.True(oButton.IsHandleCreated)
        End Using
    End Sub
End Class
