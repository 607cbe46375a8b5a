' Pairs a text box holding a file path with a square button, btnPath, that sits on the same parent
' just to its right and opens an open or save dialog according to _Style. Moves, resizes, parent
' changes and visibility changes go through _Redraw, which treats the stored Original width as box
' plus gap plus button and refits both controls. The FreezeRedraw flag stops the layout handlers
' from re-entering while sizes are set by code. A click raises _evButtonClickBefore with the
' current text, shows the dialog, then on OK raises _evButtonClickAfter and writes the possibly
' edited result back to Text.
Imports main = WelsaLio_GP._Misc.modMiscellaneous
Imports file = WelsaLio_GP._File.modFile

Namespace _TextBox
Partial Public Class TextBox_File

#Region "enum"
    ''' <summary>
    ''' Chooses which dialog the button opens and which icon it shows.
    ''' </summary>
    Public Enum EnumStyleTextBox
        [Open]
        [Save]
    End Enum
#End Region

#Region "Structure"
    ''' <summary>
    ''' Last layout seen by _Redraw; Width holds the whole span of box, gap and button, not the box
    ''' alone.
    ''' </summary>
    Private Structure S_Original
        Dim Width As Long
        Dim Height As Long
        Dim Left As Long
        Dim Top As Long
    End Structure
    Private Structure S_Private
        Dim Original As S_Original
        ''' <summary>
        ''' True while sizes are being set by code, so the Location, Resize and SizeChanged handlers
        ''' skip _Redraw instead of recursing.
        ''' </summary>
        Dim FreezeRedraw As Boolean
        Dim Style As EnumStyleTextBox
    End Structure
#End Region

#Region "Constants"
    ''' <summary>
    ''' Pixels of gap left between the box's right edge and the button.
    ''' </summary>
    Const SPACE_BETWEEN_BUTTON As Integer = 2
#End Region

#Region "Event dichiarations"
    ''' <summary>
    ''' Both events pass the path ByRef: a Before handler may change the text used to seed the
    ''' dialog, an After handler may change the chosen path before it is written to Text. Exceptions
    ''' thrown by handlers are swallowed.
    ''' </summary>
    Public Event _evButtonClickBefore(ByRef sValue As String)
    Public Event _evButtonClickAfter(ByRef sValue As String)
#End Region

    Dim stPrivate As S_Private

    'Property dichiarations
    <ComponentModel.Description("Tipo di input"), _
     ComponentModel.DefaultValue(0)> _
    Public Property _Style() As EnumStyleTextBox
        Get
            Return Me.stPrivate.Style
        End Get
        Set(ByVal value As EnumStyleTextBox)
            ' The icon is only swapped on a real change; Open shows the open icon, Save the folder
            ' icon.
            If Me.stPrivate.Style <> value Then
                Me.stPrivate.Style = value
                Select Case Me.stPrivate.Style
                    Case EnumStyleTextBox.Open
                        Me.btnPath.Image = My.Resources.Open_16x16
                    Case EnumStyleTextBox.Save
                        Me.btnPath.Image = My.Resources.Folder_16x16
                End Select
            End If
        End Set
    End Property

    <ComponentModel.Description("Estensione di default"), _
     ComponentModel.DefaultValue("")> Public Property _DefaultExt() As String = ""

    <ComponentModel.Description("Filtro"), _
     ComponentModel.DefaultValue("")> Public Property _Filter() As String = ""

    ''' <summary>
    ''' Only read by Exec_Open; the save dialog does not use it.
    ''' </summary>
    <ComponentModel.Description("Multiselezione file da  aprire"), _
     ComponentModel.DefaultValue(False)> Public Property _Multiselect() As Boolean = False

    <ComponentModel.Description("Controlla se percorso esiste"), _
     ComponentModel.DefaultValue(False)> Public Property _CheckPathExist() As Boolean = False

    <ComponentModel.Description("Controlla se file esiste"), _
     ComponentModel.DefaultValue(False)> Public Property _CheckFileExist() As Boolean = False

    <ComponentModel.Description("Titolo finestra"), _
     ComponentModel.DefaultValue("")> Public Property _Title() As String = ""

    ''' <summary>
    ''' Hidden from the designer; true when either the box itself or its button has the focus, false
    ''' if the check throws.
    ''' </summary>
    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property _Focused() As Boolean
        Get
            Dim Focused As Boolean = False
            Try
                If Me.Focused OrElse Me.btnPath.Focused Then Focused = True
            Catch
            End Try
            Return Focused
        End Get
    End Property

    Sub New()

        ' The field is set directly rather than through _Style, so the matching icon is assigned
        ' below by hand.
        stPrivate.Style = EnumStyleTextBox.Open
        ' Frozen while the button is set up, so layout events raised meanwhile don't run _Redraw.
        stPrivate.FreezeRedraw = True
        Try
            btnPath.Name = "BTNPATH_" & main._Guid_Get()
            btnPath.Image = My.Resources.Open_16x16
            btnPath.TabStop = False
            ' The button is square and at least 24 pixels; a 20-pixel box gives a 24x24 button.
            btnPath.Height = Math.Max(Me.Height, 24)
            btnPath.Width = Math.Max(btnPath.Height, 24)
            btnPath.Visible = Me.Visible
        Catch
        End Try
        ' Snapshot of the starting layout; _Redraw compares against it to decide whether anything
        ' moved.
        stPrivate.Original.Width = Me.Width
        stPrivate.Original.Top = Me.Top
        stPrivate.Original.Left = Me.Left
        stPrivate.Original.Height = Me.Height
        stPrivate.FreezeRedraw = False

        Dim iTabIndex As Integer
        Try
            ' The button takes the tab slot right after the box, though TabStop is off so tabbing
            ' skips it.
            iTabIndex = Me.TabIndex + 1
            If btnPath.TabIndex <> iTabIndex Then
                btnPath.TabIndex = iTabIndex
                main._Control_ModifyTabIndexValue(Me.Parent, btnPath)
            End If
        Catch
        End Try

    End Sub

#Region "Finalize"
    ''' <summary>
    ''' Disposes the companion button and clears the field, ignoring errors.
    ''' </summary>
    Private Sub Local_Finalize()
        Try
            Me.btnPath.Dispose()
            Me.btnPath = Nothing
        Catch
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The button follows the box's enabled state.
    ''' </summary>
    Private Sub TextBox_File_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.EnabledChanged
        Try
            btnPath.Enabled = Me.Enabled
        Catch
        End Try
    End Sub
    Private Sub TextBox_File_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LocationChanged
        If Me.stPrivate.FreezeRedraw = False Then Me._Redraw()
    End Sub
    Private Sub TextBox_File_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ParentChanged
        Try
            ' The button follows the box to its parent, and leaves with it. _Redraw does nothing
            ' while there is none.
            If btnPath IsNot Nothing Then
                btnPath.Parent = Me.Parent
            End If
            Me._Redraw()

        Catch
        End Try
    End Sub
    Private Sub TextBox_File_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Me.stPrivate.FreezeRedraw = False Then Me._Redraw()
    End Sub
    Private Sub TextBox_File_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        If Me.stPrivate.FreezeRedraw = False Then Me._Redraw()
    End Sub
    ''' <summary>
    ''' Unlike the size handlers, this runs _Redraw without checking FreezeRedraw.
    ''' </summary>
    Private Sub TextBox_File_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        Try
            btnPath.Visible = Me.Visible
            Me._Redraw()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Refits only when the total span, height, top or left differ from the snapshot. Example: a
    ''' box 200 wide with a 24 button gives span 226; at height 20 the button stays 24x24, the box
    ''' is set to 226-24-2=200 and the button's left to box left plus 202. At height 30 the button
    ''' grows to 30 and the box narrows to 194, so the span stays 226.
    ''' </summary>
    Sub _Redraw()
        Dim fChanged As Boolean = False
        Try
            ' Nothing is done until the button exists and has a parent.
            If btnPath IsNot Nothing AndAlso btnPath.Parent IsNot Nothing Then
                Dim Width As Long = Me.Width + btnPath.Width + SPACE_BETWEEN_BUTTON
                If Me.stPrivate.Original.Width <> Width Then
                    Me.stPrivate.Original.Width = Width
                    fChanged = True
                End If
                If Me.stPrivate.Original.Height <> Me.Height Then
                    Me.stPrivate.Original.Height = Me.Height
                    fChanged = True
                End If
                If Me.stPrivate.Original.Top <> Me.Top Then
                    Me.stPrivate.Original.Top = Me.Top
                    fChanged = True
                End If
                If Me.stPrivate.Original.Left <> Me.Left Then
                    Me.stPrivate.Original.Left = Me.Left
                    fChanged = True
                End If

                If fChanged Then
                    btnPath.BringToFront()
                    ' Needed because setting Me.Width below raises Resize and SizeChanged, which
                    ' would otherwise call _Redraw again mid-update.
                    Me.stPrivate.FreezeRedraw = True
                    btnPath.Height = Math.Max(Me.stPrivate.Original.Height, 24)
                    btnPath.Width = btnPath.Height
                    btnPath.Top = Me.Top
                    Me.Width = Me.stPrivate.Original.Width - btnPath.Width - SPACE_BETWEEN_BUTTON
                    ' Set after the box's new width, so the button starts exactly
                    ' SPACE_BETWEEN_BUTTON pixels past the box's right edge.
                    btnPath.Left = Me.Left + Me.Width + SPACE_BETWEEN_BUTTON
                    Me.stPrivate.FreezeRedraw = False
                End If
                btnPath.Visible = Me.Visible
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The style decides the dialog; any other value does nothing.
    ''' </summary>
    Private Sub btnPath_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPath.Click
        Select Case _Style
            Case EnumStyleTextBox.Open
                Exec_Open()
            Case EnumStyleTextBox.Save
                Exec_Save()
        End Select
    End Sub

    ''' <summary>
    ''' Shows an open dialog seeded from the current text and the public properties. If building or
    ''' showing the dialog throws, Res stays at its default rather than OK, so Text is left as it
    ''' was.
    ''' </summary>
    Private Sub Exec_Open()
        Dim Res As DialogResult
        Dim dlg As New OpenFileDialog
        Dim sValue As String = Me.Text

        'Messaggio Before
        Try : RaiseEvent _evButtonClickBefore(sValue) : Catch : End Try

        Try
            dlg.Multiselect = Me._Multiselect
            dlg.DefaultExt = Me._DefaultExt
            dlg.Filter = Me._Filter
            dlg.CheckPathExists = Me._CheckPathExist
            dlg.CheckFileExists = Me._CheckFileExist
            ' RestoreDirectory puts the process's current directory back after the dialog closes.
            dlg.RestoreDirectory = True
            ' The starting folder is derived with file._GetFolder from the path as left by the
            ' Before handler.
            dlg.InitialDirectory = file._GetFolder(sValue)
            dlg.Title = Me._Title
            dlg.FileName = sValue
            Res = dlg.ShowDialog()
            If Res = Windows.Forms.DialogResult.OK Then
                ' Several chosen files are all kept, separated by ';'.
                sValue = String.Join(";", dlg.FileNames)
            End If
        Catch
        End Try

        ' The After event and the write to Text run only on OK, so Cancel keeps the old text;
        ' focus returns to the box either way.
        If Res = Windows.Forms.DialogResult.OK Then
            'Message After
            Try : RaiseEvent _evButtonClickAfter(sValue) : Catch : End Try
            Me.Text = sValue
        End If

        'Set focus
        Try : Me.Focus() : Catch : End Try

        'Rilascia risorse
        sValue = Nothing
        ' The dialog is disposed whatever the result, since errors while using it were caught
        ' above.
        If dlg IsNot Nothing Then
            dlg.Dispose()
            dlg = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Same flow as Exec_Open but with a save dialog and a single file name, without multiselect.
    ''' </summary>
    Private Sub Exec_Save()
        Dim Res As DialogResult
        Dim dlg As New SaveFileDialog
        Dim sValue As String = Me.Text

        'Messaggio Before
        Try : RaiseEvent _evButtonClickBefore(sValue) : Catch : End Try

        Try
            dlg.DefaultExt = Me._DefaultExt
            dlg.Filter = Me._Filter
            dlg.CheckPathExists = Me._CheckPathExist
            dlg.CheckFileExists = Me._CheckFileExist
            dlg.RestoreDirectory = True
            dlg.InitialDirectory = file._GetFolder(sValue)
            dlg.Title = Me._Title
            dlg.FileName = sValue
            Res = dlg.ShowDialog()
            If Res = Windows.Forms.DialogResult.OK Then
                ' A single name only, unlike the joined list taken from the open dialog.
                sValue = dlg.FileName
            End If
        Catch
        End Try

        ' Text is replaced only on OK, after the After handler has had its chance to edit sValue.
        If Res = Windows.Forms.DialogResult.OK Then
            'Message After
            Try : RaiseEvent _evButtonClickAfter(sValue) : Catch : End Try
            Me.Text = sValue
        End If

        'Set focus
        Try : Me.Focus() : Catch : End Try

        'Rilascia risorse
        sValue = Nothing
        If dlg IsNot Nothing Then
            dlg.Dispose()
            dlg = Nothing
        End If

    End Sub

End Class
End Namespace
