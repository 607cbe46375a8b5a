Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
Imports System.Reflection
Imports ElreFen._DynamicPropertyGrid

Public Class PropertyEditorTests
    Public Class Values
        ''' <summary>
        ''' The List arguments shape the drop-down: the test reads back 10 as its Maximum and 2 as
        ''' its DecimalPlaces.
        ''' </summary>
        <Editor(GetType(EditorNumericUpDown), GetType(UITypeEditor)), EditorNumericUpDown.List(0, 10, 2)>
        Public Property Amount As Decimal = 3
        <Editor(GetType(EditorTextBoxMultiline), GetType(UITypeEditor))>
        Public Property Notes As String = "one"
        <Editor(GetType(EditorCheckBox), GetType(UITypeEditor))>
        Public Property Active As Boolean
        ''' <summary>
        ''' With these arguments the file dialog is titled "Export to" and is confirmed with a Save
        ''' button. Source below has no such arguments and gets a dialog titled "Select file".
        ''' </summary>
        <Editor(GetType(EditorFile), GetType(UITypeEditor)), EditorFile.List("Export to", "Text|*.txt", True, "")>
        Public Property Target As String = ""
        <Editor(GetType(EditorFile), GetType(UITypeEditor))>
        Public Property Source As String = ""
        ''' <summary>
        ''' These arguments give the folder dialog a control named Where and hide its Make New
        ''' Folder button.
        ''' </summary>
        <Editor(GetType(EditorFolder), GetType(UITypeEditor)), EditorFolder.List("Where", "False")>
        Public Property Folder As String = ""
        ''' <summary>
        ''' Choice carries no attributes here; DynamicValues supplies its converter and its list.
        ''' </summary>
        Public Property Choice As String = ""
    End Class

    ''' <summary>
    ''' Gives Choice the attributes a dynamic grid adds at run time: EditorList's list cannot be an
    ''' attribute argument.
    ''' </summary>
    Private Class DynamicValues
        Inherits CustomTypeDescriptor
        Public ReadOnly oValues As New Values
        Public Overrides Function GetProperties() As PropertyDescriptorCollection
            ' Every property of Values is kept except Choice. Choice is replaced by a descriptor
            ' built on the same Values property, but carrying EditorList as its converter and the
            ' two-entry list.
            Dim vProps = TypeDescriptor.GetProperties(oValues).Cast(Of PropertyDescriptor).Where(Function(p) p.Name <> "Choice").ToList()
            vProps.Add(TypeDescriptor.CreateProperty(GetType(Values), "Choice", GetType(String),
                New TypeConverterAttribute(GetType(EditorList)), New EditorList.ListAttribute(New List(Of String) From {"Red", "Green"})))
            Return New PropertyDescriptorCollection(vProps.ToArray())
        End Function
        Public Overrides Function GetProperties(attributes() As Attribute) As PropertyDescriptorCollection
            ' Ignores the attribute filter, so the grid gets the same set as the parameterless
            ' overload, including the added Choice.
            Return GetProperties()
        End Function
        Public Overrides Function GetPropertyOwner(pd As PropertyDescriptor) As Object
            ' Makes the grid read and write the wrapped Values instance, which is why the tests
            ' check oBag.oValues after an edit.
            Return oValues
        End Function
    End Class

    Private Function GridItem(oGrid As PropertyGrid, sLabel As String) As GridItem
        ' Climbs from the selected item to the root, then searches the root's grandchildren (the
        ' properties under each category) and takes the first with the label. This depends on the
        ' grid's categorized layout.
        Dim oRoot = oGrid.SelectedGridItem
        While oRoot.Parent IsNot Nothing
            oRoot = oRoot.Parent
        End While
        Return oRoot.GridItems.Cast(Of GridItem).SelectMany(Function(c) c.GridItems.Cast(Of GridItem)).First(Function(i) i.Label = sLabel)
    End Function

    ''' <summary>
    ''' Runs oAction on the next form that shows, from messages posted to oOwner: Mono's drop-down
    ''' loop runs no timers, so UiHelper.OnDialog cannot answer it.
    ''' </summary>
    Private Sub OnDropDown(oOwner As Control, oAction As Action(Of Form))
        ' Forms that are already visible are left out, so only the drop-down or dialog that opens
        ' next can match.
        Dim oBefore = Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible).ToList()
        Dim iTries As Integer
        ' Declared before it is assigned so that the lambda can post itself again.
        Dim oCheck As Action = Nothing
        oCheck = Sub()
                     Dim oNew = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) Not oBefore.Contains(f) AndAlso f.Visible)
                     iTries += 1
                     If oNew IsNot Nothing Then
                         oAction(oNew)
                     ElseIf iTries < 100 Then
                         ' Each miss reposts the check, up to 100 times, and whichever message
                         ' loop runs next picks it up, including the drop-down's own. After the
                         ' last try the check stops and oAction never runs.
                         oOwner.BeginInvoke(oCheck)
                     End If
                 End Sub
        oOwner.BeginInvoke(oCheck)
    End Sub

    ''' <summary>
    ''' Selects the row and clicks the button the grid shows beside its value: the drop-down arrow
    ''' or the "..." button.
    ''' </summary>
    Private Sub ClickEditButton(oGrid As PropertyGrid, sLabel As String, Optional oDropDown As Action(Of Form) = Nothing)
        ' Selecting the row and pumping messages lets the grid show that row's edit button.
        GridItem(oGrid, sLabel).Select()
        Pump()
        ' property_grid_view is PropertyGrid's private view control. The buttons sit in its first
        ' child, and exactly one of them is expected to be visible.
        Dim oView = DirectCast(GetType(PropertyGrid).GetField("property_grid_view", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oGrid), Control)
        ' The watcher must be posted before the click, because the click does not return until the
        ' drop-down closes.
        If oDropDown IsNot Nothing Then OnDropDown(oGrid, oDropDown)
        oView.Controls(0).Controls.OfType(Of Button)().Single(Function(b) b.Visible).PerformClick()
        Pump()
    End Sub

    <Fact>
    Public Sub DropDownEditors_NumericUpDownAndMultiline()
        Dim oBag As New DynamicValues
        Dim oGrid As New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = oBag}
        Using oForm = Host(oGrid)
            Dim oNumeric As NumericUpDown = Nothing
            ClickEditButton(oGrid, "Amount", Sub(oDrop)
                                                 oNumeric = Find(Of NumericUpDown)(oDrop)
                                                 oNumeric.Value = 7.25D
                                                 ' Hiding the drop-down form closes it, after which
                                                 ' the edited value reaches the grid, as the assert
                                                 ' on Amount shows.
                                                 oDrop.Hide()
                                             End Sub)
            Assert.Equal(10D, oNumeric.Maximum)
            Assert.Equal(2, oNumeric.DecimalPlaces)
            Assert.Equal(7.25D, oBag.oValues.Amount)

            ClickEditButton(oGrid, "Notes", Sub(oDrop)
                                                ' Mono keeps the earlier drop-down's control in the form.
                                                oDrop.Controls.Cast(Of Control).Select(Function(c) Find(Of TextBox)(c)).
                                                    First(Function(t) t IsNot Nothing AndAlso t.Multiline).Text = "one" & vbCrLf & "two"
                                                oDrop.Hide()
                                            End Sub)
            Assert.Equal("one" & vbCrLf & "two", oBag.oValues.Notes)
        End Using
    End Sub

    <Fact>
    Public Sub ModalEditors_FileDialogFromAttribute_AndFolderDialog()
        Dim oBag As New DynamicValues
        ' A unique file name in the temp folder, so the test does not collide with a file that
        ' already exists.
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "pe_" & Guid.NewGuid().ToString("N") & ".txt")
        ' The trailing separator is removed, because Folder is compared with this exact string
        ' after the dialog's OK.
        Dim sTemp As String = Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar)
        Dim sTitle As String = Nothing
        Dim oGrid As New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = oBag}
        Using oForm = Host(oGrid)
            ' The handler is registered before the click that opens the modal dialog. It types the
            ' path into the editable file-name combo and presses Save.
            OnDialog(Sub(oDialog)
                         sTitle = oDialog.Text
                         AllControls(oDialog).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = sFile
                         Find(Of Button)(oDialog, "Save").PerformClick()
                     End Sub)
            ClickEditButton(oGrid, "Target")
            Assert.Equal("Export to", sTitle)
            Assert.Equal(sFile, oBag.oValues.Target)

            OnDialog(Sub(oDialog)
                         sTitle = oDialog.Text
                         Find(Of Button)(oDialog, "Cancel").PerformClick()
                     End Sub)
            ClickEditButton(oGrid, "Source")
            Assert.Equal("Select file", sTitle)
            ' Cancel leaves the property at its empty value.
            Assert.Equal("", oBag.oValues.Source)

            oBag.oValues.Folder = sTemp
            ' The grid is refreshed so that it holds the preset folder before the editor opens.
            oGrid.Refresh()
            Dim bWhere, bNewFolder As Boolean
            OnDialog(Sub(oDialog)
                         bWhere = Find(Of Control)(oDialog, "Where") IsNot Nothing
                         bNewFolder = Find(Of Button)(oDialog, "Make New Folder").Visible
                         Find(Of Button)(oDialog, "OK").PerformClick()
                     End Sub)
            ClickEditButton(oGrid, "Folder")
            Assert.True(bWhere)
            Assert.False(bNewFolder)
            ' Pressing OK without choosing another folder keeps the preset value.
            Assert.Equal(sTemp, oBag.oValues.Folder)
        End Using
    End Sub

    <Fact>
    Public Sub ListAndCheckBox_OfferTheListAndPaintTheCheck()
        Dim oBag As New DynamicValues
        Dim oGrid As New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = oBag}
        Using oForm = Host(oGrid)
            Dim oChoice = DirectCast(GridItem(oGrid, "Choice"), ITypeDescriptorContext)
            Dim oConverter = oChoice.PropertyDescriptor.Converter
            ' Exclusive standard values limit Choice to the list given by ListAttribute.
            Assert.True(oConverter.GetStandardValuesExclusive(oChoice))
            Assert.Equal({"Red", "Green"}, oConverter.GetStandardValues(oChoice).Cast(Of String)())

            Dim oActive = GridItem(oGrid, "Active")
            Dim oEditor = DirectCast(oActive.PropertyDescriptor.GetEditor(GetType(UITypeEditor)), UITypeEditor)
            Assert.True(oEditor.GetPaintValueSupported(DirectCast(oActive, ITypeDescriptorContext)))
            ' The checked and unchecked paintings must differ in at least one pixel.
            Assert.NotEqual(Painted(oEditor, False), Painted(oEditor, True))
        End Using
    End Sub

    Private Iterator Function AllControls(oParent As Control) As IEnumerable(Of Control)
        ' Walks the tree depth-first, yielding each control before its own children.
        For Each oChild As Control In oParent.Controls
            Yield oChild
            For Each oGrandChild In AllControls(oChild)
                Yield oGrandChild
            Next
        Next
    End Function

    ''' <summary>
    ''' The pixels the editor paints for the value into a 20x20 box.
    ''' </summary>
    Private Function Painted(oEditor As UITypeEditor, bValue As Boolean) As String
        ' Paints into a 20x20 bitmap and appends its pixels column by column as ARGB numbers. The
        ' string is used only to compare two paintings.
        Using oBmp As New Bitmap(20, 20), g = Graphics.FromImage(oBmp)
            oEditor.PaintValue(bValue, g, New Rectangle(0, 0, 20, 20))
            Dim oSb As New Text.StringBuilder()
            For x As Integer = 0 To 19
                For y As Integer = 0 To 19
                    oSb.Append(oBmp.GetPixel(x, y).ToArgb())
                Next
            Next
            Return oSb.ToString()
        End Using
    End Function
End Class
