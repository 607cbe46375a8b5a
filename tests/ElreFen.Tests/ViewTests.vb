' The grid's views and column layout, through DataGridView_ListButton and the grid's own calls.
Imports ElreFen._Grid
Imports ElreFen._Button

Public Class ViewTests
    Private Shared Function NewFolder() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "elrefen_views_" & Guid.NewGuid().ToString("N"))
    End Function

    ''' <summary>
    ''' The grid over the people table, in a button bar.
    ''' </summary>
    Private Shared Function NewBar(oGrid As DataGridView_List) As DataGridView_ListButton
        Dim oBar As New DataGridView_ListButton With {.Width = 620, .Height = 300}
        oBar._Add(oGrid)
        Return oBar
    End Function

    ''' <summary>
    ''' Clicks, with the real pointer, item iItem of the popup menu the next CMenu opens under
    ''' oOwner: items 22 pixels high from y 2, the separator after the first item 7 pixels.
    ''' </summary>
    Private Shared Sub OnMenu(oOwner As Control, iItem As Integer, Optional bSeparator As Boolean = True)
        Dim oTmr As New Timer With {.Interval = 400}
        AddHandler oTmr.Tick, Sub()
                                  oTmr.Stop()
                                  oTmr.Dispose()
                                  Dim y = 2 + 22 * iItem + 11 + If(bSeparator AndAlso iItem > 0, 7, 0)
                                  XInput.Click(oOwner, New Point(20, oOwner.Height + y))
                              End Sub
        oTmr.Start()
    End Sub

    ''' <summary>
    ''' Answers the Description dialog with sName and Save.
    ''' </summary>
    Private Shared Sub OnName(sName As String, Optional sSave As String = "Save")
        OnDialog(Sub(f)
                     f.Controls.OfType(Of TextBox)().First().Text = sName
                     Find(Of CButton)(f, sSave).PerformClick()
                 End Sub)
    End Sub

    Private Shared Sub WaitVisible(oControl As Control)
        Dim oWatch = Stopwatch.StartNew()
        While Not oControl.Visible AndAlso oWatch.ElapsedMilliseconds < 5000
            Pump()
        End While
    End Sub

    <Fact>
    Public Sub Views_SaveLoadDeleteFromTheBar()
        Dim sFolder = NewFolder()
        Dim oGrid = NewGrid(NewTable().DefaultView)
        oGrid._ViewFolder = sFolder
        Using oForm = Host(NewBar(oGrid))
            Dim oBar = DirectCast(oGrid.Parent, DataGridView_ListButton)
            WaitVisible(oBar.btnViewSave)
            oGrid.Columns("Name").Width = 150
            oGrid.Columns("Kind").Visible = False
            oGrid.Columns("Born").DisplayIndex = 3
            Dim iBorn = oGrid.Columns("Born").DisplayIndex
            oGrid._Sort = "Name DESC"
            OnName("wide")
            oBar.btnViewSave.PerformClick()
            Dim oXml As New Xml.XmlDocument()
            oXml.Load(IO.Path.Combine(sFolder, "wide.xml"))
            Dim Key = Function(sHeader As String, sKey As String) oXml.SelectSingleNode("//Header[@Name='" & sHeader & "']/Key[@Name='" & sKey & "']").InnerText
            Dim sName = "Column" & oGrid.Columns("Name").Index, sKind = "Column" & oGrid.Columns("Kind").Index
            Assert.Equal("Name DESC", Key("Sort", "Value"))
            Assert.Equal(oGrid.RowTemplate.Height.ToString, Key("Row", "Height"))
            Assert.Equal(oGrid.ColumnHeadersHeight.ToString, Key("ColumnHeader", "Height"))
            Assert.Equal({"Name", "150", "1"}, {Key(sName, "Name"), Key(sName, "Width"), Key(sName, "Visible")})
            Assert.Equal("0", Key(sKind, "Visible"))
            Assert.Equal(iBorn.ToString, Key("Column" & oGrid.Columns("Born").Index, "DisplayIndex"))
            Assert.Equal("wide", oGrid._ViewUsed)

            ' <Default> brings the design layout back, the saved view brings its own.
            OnMenu(oBar.btnViewLoad, 0)
            oBar.btnViewLoad.PerformClick()
            Assert.Equal("", oGrid._ViewUsed)
            Assert.Equal(100, oGrid.Columns("Name").Width)
            Assert.True(oGrid.Columns("Kind").Visible)
            oGrid._Sort = ""
            OnMenu(oBar.btnViewLoad, 1)
            oBar.btnViewLoad.PerformClick()
            Assert.Equal("wide", oGrid._ViewUsed)
            Assert.Equal(150, oGrid.Columns("Name").Width)
            Assert.False(oGrid.Columns("Kind").Visible)
            Assert.Equal(iBorn, oGrid.Columns("Born").DisplayIndex)
            Assert.Equal("Name DESC", oGrid._Sort)

            ' The view in use is deleted after a Yes.
            Dim sQuestion As String = Nothing
            OnMenu(oBar.btnViewDelete, 0, False)
            OnDialog(Sub(f)
                         sQuestion = f.Controls.OfType(Of TextBox)().First().Text
                         Find(Of CButton)(f, "Yes").PerformClick()
                     End Sub)
            oBar.btnViewDelete.PerformClick()
            Assert.Equal("Delete wide", sQuestion)
            Assert.False(IO.File.Exists(IO.Path.Combine(sFolder, "wide.xml")))
            Assert.Equal("", oGrid._ViewUsed)
        End Using
    End Sub
End Class
