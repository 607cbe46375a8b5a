Imports ElreFen._CheckBox
Imports ElreFen._MaskedTextBox
Imports ElreFen._TabControl
Imports ElreFen._TextBox

Public Class ControlsTests
    ''' <summary>
    ''' Disabled drawing is checked loosely: a pixel counts as grey when its red, green and blue
    ''' channels are equal, whatever its brightness.
    ''' </summary>
    Private Shared Function IsGrey(c As Color) As Boolean
        Return c.R = c.G AndAlso c.G = c.B
    End Function

    <Fact>
    Public Sub CPanel_DrawsCentredPicture_GreyWhenDisabled()
        Dim oPanel As New CPanel With {.Width = 100, .Height = 60, ._Color1 = Color.Yellow, ._Color2 = Color.Yellow, ._BorderSize = 1, ._RoundedCorner = 8}
        ' The 10-pixel picture is centred in the 100x60 panel at 45-55 by 25-35, so (50,30) lies
        ' on the picture and (20,30) on the yellow fill inside the border and corners.
        oPanel.BackgroundImage = Solid(Color.Blue, 10)
        Using oForm = Host(oPanel)
            Dim oBmp = Render(oPanel)
            Assert.Equal(Color.Blue.ToArgb(), oBmp.GetPixel(50, 30).ToArgb())
            Assert.Equal(Color.Yellow.ToArgb(), oBmp.GetPixel(20, 30).ToArgb())
            oPanel.Enabled = False
            Pump()
            oBmp = Render(oPanel)
            ' Once the panel is disabled, both the picture and the background are drawn in grey.
            Assert.True(IsGrey(oBmp.GetPixel(50, 30)))
            Assert.True(IsGrey(oBmp.GetPixel(20, 30)))
        End Using
    End Sub

    <Fact>
    Public Sub CPanel_NewPictureOnShownPanel_Draws()
        Dim oPanel As New CPanel With {.Width = 100, .Height = 60, ._Color1 = Color.Yellow, ._Color2 = Color.Yellow}
        Using oForm = Host(oPanel)
            Assert.Equal(Color.Yellow.ToArgb(), Render(oPanel).GetPixel(50, 30).ToArgb())
            oPanel.BackgroundImage = Solid(Color.Blue, 10)
            Assert.Equal(Color.Blue.ToArgb(), Render(oPanel).GetPixel(50, 30).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub CTabControl_DrawsSelectedAndUnselectedTabs()
        Dim oTab As New CTabControl With {.Width = 300, .Height = 200, ._SelectedTabBackcolor = Color.Red, ._Backcolor = Color.Blue, ._HoverColor = Color.Lime, ._PageBackcolor = Color.Red, ._PageBackcolorTo = Color.Blue}
        oTab.TabPages.Add("One")
        oTab.TabPages.Add("Two")
        oTab.SelectedIndex = 1
        Using oForm = Host(oTab)
            Dim oBmp = Render(oTab)
            Dim r0 = oTab.GetTabRect(0), r1 = oTab.GetTabRect(1)
            ' GetTabRect gives each tab's bounds, so the samples sit a few pixels inside tab 1
            ' (the selected one, red) and tab 0 (blue).
            Assert.Equal(Color.Red.ToArgb(), oBmp.GetPixel(r1.Left + 3, r1.Top + 3).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), oBmp.GetPixel(r0.Left + 3, r0.Top + 6).ToArgb())
            ' OnMouseMove is raised directly with a point inside tab 0, so the hover colour does
            ' not depend on a real pointer.
            Fire(oTab, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, r0.Left + 5, r0.Top + 5, 0))
            oBmp = Render(oTab)
            Assert.Equal(Color.Lime.ToArgb(), oBmp.GetPixel(r0.Left + 3, r0.Top + 6).ToArgb())
            ' The page shades from red at the top to blue at the bottom.
            oBmp = Render(oTab.TabPages(1))
            Dim cTop = oBmp.GetPixel(5, 0), cBottom = oBmp.GetPixel(5, oBmp.Height - 1)
            ' The top row must be strongly red (red at least 200 above blue), and the bottom row
            ' the reverse.
            Assert.InRange(CInt(cTop.R) - cTop.B, 200, 255)
            Assert.InRange(CInt(cBottom.B) - cBottom.R, 200, 255)
            ' With no second colour a new page stays plain.
            oTab._PageBackcolorTo = Nothing
            oTab.TabPages.Add("Three")
            oTab.SelectedIndex = 2
            Pump()
            oBmp = Render(oTab.TabPages(2))
            Assert.Equal(oBmp.GetPixel(5, 0), oBmp.GetPixel(5, oBmp.Height \ 2))
            ' With no header colour, the strip beside the tabs takes the shaded page's colour.
            oTab._HeaderBackcolor = Color.Empty
            oTab._PageBackcolorTo = Color.Blue
            ' The pixel 3 pixels in from the top-right corner lies in the header strip beside the
            ' tabs; with an empty header colour it takes the page gradient's top colour, red.
            Assert.Equal(Color.Red.ToArgb(), Render(oTab).GetPixel(oTab.Width - 3, 3).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub CCheckBoxImage_ClickTogglesImageAndText()
        Dim oRed = Solid(Color.Red)
        ' Each state has its own caption and image; the label and picture box inside the control
        ' show whichever matches Checked.
        Dim oCheck As New CCheckBoxImage With {._Text = "Off", ._TextChecked = "On", ._ImageChecked = oRed, ._ImageUnchecked = Solid(Color.Blue), .Width = 120, .Height = 20}
        Dim iChanged As Integer
        AddHandler oCheck.CheckedChanged, Sub() iChanged += 1
        Using oForm = Host(oCheck)
            Dim oLabel = Find(Of Label)(oCheck)
            Dim oPic = Find(Of PictureBox)(oCheck)
            Assert.Equal("Off", oLabel.Text)
            ' Clicking the inner label, the control itself, or the picture box all toggle the box,
            ' and each toggle raises CheckedChanged once.
            ClickOn(oLabel)
            Assert.True(oCheck.Checked)
            Assert.Equal(1, iChanged)
            Assert.Equal("On", oLabel.Text)
            Assert.Equal(Color.Red.ToArgb(), DirectCast(oPic.Image, Bitmap).GetPixel(8, 8).ToArgb())
            ClickOn(oCheck)
            Assert.False(oCheck.Checked)
            Assert.Equal("Off", oLabel.Text)
            oCheck.Enabled = False
            ' While the box is disabled, a click on the picture must not change Checked.
            ClickOn(oPic)
            Assert.False(oCheck.Checked)
        End Using
        ' Closing the form disposes the box, and with it the images it was handed.
        Assert.Throws(Of ArgumentException)(Function() oRed.Width)
    End Sub

    ''' <summary>
    ''' Types the keys as a user would: the box's KeyDown filter decides, an unfiltered key inserts its character.
    ''' </summary>
    Private Shared Function TypeKeys(oBox As TextBox, ParamArray vKeys As Keys()) As String
        For Each eKey In vKeys
            Dim e As New KeyEventArgs(eKey)
            ' The KeyDown filter cancels a key by setting SuppressKeyPress, so only keys it lets
            ' through are applied below.
            Fire(oBox, "OnKeyDown", e)
            If Not e.SuppressKeyPress Then
                Select Case eKey
                    ' The digit follows from the key code's offset from D0; for example, Keys.D7
                    ' minus Keys.D0 is 7, which gives "7".
                    Case Keys.D0 To Keys.D9 : oBox.SelectedText = ChrW(AscW("0"c) + eKey - Keys.D0)
                    Case Keys.OemPeriod : oBox.SelectedText = "."
                    Case Keys.OemMinus : oBox.SelectedText = "-"
                    Case Keys.A : oBox.SelectedText = "a"
                    ' Home inserts nothing; it only moves the caret to the start, so a following
                    ' minus is tested at position 0.
                    Case Keys.Home : oBox.SelectionStart = 0
                End Select
            End If
        Next
        Return oBox.Text
    End Function

    <Fact>
    Public Sub TextBox_Input_NumberFilter()
        Dim oBox As New TextBox_Input With {._Style = TextBox_Input.EnumStyleTextBox.Number, ._DecimalsNumber = 2, ._AllowMinus = True}
        Using oForm = Host(oBox)
            ' Letters blocked, one decimal point, two decimals, minus only at the start.
            Assert.Equal("-12.34", TypeKeys(oBox, Keys.OemMinus, Keys.D1, Keys.A, Keys.D2, Keys.OemPeriod, Keys.D3, Keys.OemPeriod, Keys.D4, Keys.D5, Keys.OemMinus))
            ' A second minus at the start is refused.
            Assert.Equal("-12.34", TypeKeys(oBox, Keys.Home, Keys.OemMinus))
            ' With both decimals in, a digit right after the point is refused too.
            oBox.SelectionStart = 4
            Assert.Equal("-12.34", TypeKeys(oBox, Keys.D5))
            oBox._AllowMinus = False
            oBox._DecimalsNumber = 0
            oBox.Text = ""
            ' With no minus and no decimals allowed, both the minus and the point are refused, and
            ' only the 7 is kept.
            Assert.Equal("7", TypeKeys(oBox, Keys.OemMinus, Keys.D7, Keys.OemPeriod))
            oBox._Style = TextBox_Input.EnumStyleTextBox.Generic
            ' The Generic style applies none of the number rules, so letters go in.
            Assert.Equal("7a", TypeKeys(oBox, Keys.A))
        End Using
    End Sub

    <Fact>
    Public Sub TextBox_File_BrowseOpensDialogAndSetsPath()
        ' A folder of its own: Mono's file dialog can hang on closing while it makes thumbnails of images.
        Dim sFile = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "elrefen_" & Guid.NewGuid().ToString("N"))).FullName, "browse.txt")
        IO.File.WriteAllText(sFile, "x")
        Dim oBox As New TextBox_File With {.Width = 200, .Text = sFile}
        Dim sBefore As String = Nothing, sAfter As String = Nothing
        AddHandler oBox._evButtonClickBefore, Sub(ByRef s As String) sBefore = s
        AddHandler oBox._evButtonClickAfter, Sub(ByRef s As String) sAfter = s
        Using oForm = Host(oBox)
            ' The browse button is looked up among the form's own controls, and exactly one Button
            ' is expected there.
            Dim oButton = oForm.Controls.OfType(Of Button)().Single()
            Dim sTitle As String = Nothing
            ' The handler is set up before the click, so it runs on the dialog the click opens. It
            ' records the dialog title and accepts the path it offers.
            OnDialog(Sub(f)
                         sTitle = f.Text
                         f.AcceptButton.PerformClick()
                     End Sub)
            oButton.PerformClick()
            Pump()
            ' The Before and After events both receive the path, and accepting the dialog without
            ' a change leaves the text as it was.
            Assert.Equal(sFile, sBefore)
            Assert.Equal(sFile, sAfter)
            Assert.Equal(sFile, oBox.Text)
            ' The Save style opens the save dialog; the After handler may change the path.
            oBox._Style = TextBox_File.EnumStyleTextBox.Save
            oBox._Title = "Save as"
            oBox.Text = sFile & ".new"
            ' This second After handler edits the path through ByRef, and the edited value is what
            ' ends up in the text box.
            AddHandler oBox._evButtonClickAfter, Sub(ByRef s As String) s &= ".bak"
            OnDialog(Sub(f)
                         sTitle = f.Text
                         f.AcceptButton.PerformClick()
                     End Sub)
            oButton.PerformClick()
            Pump()
            Assert.Equal("Save as", sTitle)
            Assert.Equal(sFile & ".new.bak", oBox.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TextBox_File_MultiselectKeepsEveryFile()
        Dim sDir = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "elrefen_" & Guid.NewGuid().ToString("N"))).FullName
        Dim sFile1 = IO.Path.Combine(sDir, "one.txt"), sFile2 = IO.Path.Combine(sDir, "two.txt")
        IO.File.WriteAllText(sFile1, "1")
        IO.File.WriteAllText(sFile2, "2")
        Dim oBox As New TextBox_File With {.Width = 200, .Text = sFile1, ._Multiselect = True}
        Using oForm = Host(oBox)
            OnDialog(Sub(f)
                         ' The dialog's editable file-name combo box gets both names, each in
                         ' quotes, as a multi-file selection.
                         f.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = """one.txt"" ""two.txt"""
                         f.AcceptButton.PerformClick()
                     End Sub)
            oForm.Controls.OfType(Of Button)().Single().PerformClick()
            Pump()
            ' With _Multiselect, every chosen file is kept in the text, as full paths joined by
            ' ";" in the order they were chosen.
            Assert.Equal(sFile1 & ";" & sFile2, oBox.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TextBox_File_DesignerSavesChecksSetTrue()
        ' The designer writes a property only where ShouldSerializeValue finds it off its default.
        Dim oBox As New TextBox_File With {._CheckPathExist = True, ._CheckFileExist = True}
        For Each sName In {"_CheckPathExist", "_CheckFileExist"}
            Assert.True(ComponentModel.TypeDescriptor.GetProperties(oBox)(sName).ShouldSerializeValue(oBox), sName)
        Next
    End Sub

    <Fact>
    Public Sub MaskedTextBox_InputTime_TextAndMinus()
        Dim oBox As New MaskedTextBox_InputTime()
        Using oForm = Host(oBox)
            Assert.Equal("00:00", oBox.Mask)
            oBox._Text = "01:30"
            ' _Text returns the digits without the ":" separator, and assigning that
            ' separator-free form again must give the same time.
            Assert.Equal("0130", oBox._Text)
            ' The text read back, without the separator, sets the same time.
            oBox._Text = oBox._Text
            Assert.Equal("0130", oBox._Text)
            oBox._AllowMinus = True
            oBox._Text = "-01:30"
            ' Allowing a minus changes the mask to "-00:00"; turning it off goes back to "00:00"
            ' and keeps the digits 0130.
            Assert.Equal("-00:00", oBox.Mask)
            Assert.Equal("-0130", oBox._Text)
            oBox._Text = oBox._Text
            Assert.Equal("-0130", oBox._Text)
            oBox._AllowMinus = False
            Assert.Equal("00:00", oBox.Mask)
            Assert.Equal("0130", oBox._Text)
            ' A minus typed at the start switches to the signed mask and keeps the digits.
            oBox._AllowMinus = True
            oBox.SelectionStart = 0
            Fire(oBox, "OnKeyDown", New KeyEventArgs(Keys.OemMinus))
            ' The sign switch is not read right after the key: the test waits briefly and pumps
            ' messages before reading the text.
            Threading.Thread.Sleep(60)
            Pump()
            Assert.Equal("-0130", oBox._Text)
        End Using
    End Sub

    <Fact>
    Public Sub DockManager_LParamHighWord()
        ' 0x1FFFF has low word 0xFFFF and high word 1; read as signed 16-bit values they give X =
        ' -1 and Y = 1, and HiWord alone gives 1.
        Assert.Equal(New Point(-1, 1), _DockManager.Win32.Message.GetPointFromLParam(New IntPtr(&H1FFFF)))
        Assert.Equal(1, New _DockManager.Win32Collection().HiWord(&H1FFFF))
    End Sub

    <Fact>
    Public Sub DockManager_NativeLayoutAndObjectPointer()
        ' The structures must match the native layouts: POINTAPI holds two 32-bit integers (8
        ' bytes) and RECT holds four (16 bytes).
        Assert.Equal(8, Runtime.InteropServices.Marshal.SizeOf(GetType(_DockManager.Win32Collection.POINTAPI)))
        Assert.Equal(16, Runtime.InteropServices.Marshal.SizeOf(GetType(_DockManager.Win32Collection.RECT)))
        Dim oWin32 As New _DockManager.Win32Collection(), oA As Object = New Object(), oB As Object = New Object()
        Dim lPtr As Long = oWin32.PtrFromObject(oA)
        ' Two different objects must get different pointers, and ObjectFromPtr must give back the
        ' very instance the pointer was made from.
        Assert.NotEqual(lPtr, oWin32.PtrFromObject(oB))
        Assert.Same(oA, oWin32.ObjectFromPtr(lPtr))
    End Sub
End Class
