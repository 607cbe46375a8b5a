' Extends a text box with a square button kept just to its right. Clicking the button opens a
' folder browser dialog that starts from the box's current text, and when the user confirms with
' OK the chosen path is written back into the box. stPrivate records the combined width, height
' and position last applied, and _Redraw compares them with the live values so that size,
' location, parent and visibility events keep the button aligned. FreezeRedraw silences those
' events while the constructor or _Redraw move controls themselves. Events raised before and after
' the dialog pass the path ByRef, so handlers can replace the starting path or the final value.
Imports WelsaLio_GP._Misc

Namespace _TextBox
Public Class TextBox_Folder
    Inherits TextBox
    Implements IDisposable

    ''' <summary>
    ''' Set by the first Dispose call, so the button is released and the base disposed only once.
    ''' </summary>
    Private disposed As Boolean

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        'DO not change this code....  Put clean up in the Local_Finalize function

        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The disposing flag has no branch of its own: button cleanup runs in Local_Finalize either
    ''' way, and any failure of the base Dispose is swallowed.
    ''' </summary>
    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
            End If

            Local_Finalize()

            Try : MyBase.Dispose()
            Catch ex As Exception
            End Try

            disposed = True
        End If
    End Sub

    ''' <summary>
    ''' Redraw stays frozen during setup, so size and location events raised here do not run
    ''' _Redraw.
    ''' </summary>
    Public Sub New()
        Dim iTabIndex As Integer

        ' Set directly rather than through _Style, because the setter exits when the value is
        ' unchanged and Open is already the default; the matching Open image is assigned just
        ' below.
        stPrivate.Style = EnumStyleTextBox.Open
        stPrivate.FreezeRedraw = True

        Try
            btnPath.Name = "BTNPATH_" & _Guid_Get()
            btnPath.Image = My.Resources.Open_16x16
            btnPath.TabStop = False
            ' The button is square with a 24-pixel minimum: a box 20 high gets a 24 by 24 button,
            ' and one 30 high gets a 30 by 30 button.
            btnPath.Height = Math.Max(Me.Height, 24)
            btnPath.Width = Math.Max(btnPath.Height, 24)
            btnPath.Visible = Me.Visible
        Catch ex As Exception
        End Try

        ' Original starts with the bare box width, so the first _Redraw always sees a different
        ' combined width and performs a full layout.
        stPrivate.Original.Width = Me.Width
        stPrivate.Original.Top = Me.Top
        stPrivate.Original.Left = Me.Left
        stPrivate.Original.Height = Me.Height

        stPrivate.FreezeRedraw = False

        'Allinea il tab order del pulsante con il tab order della textBox
        Try

            iTabIndex = Me.TabIndex + 1
            If btnPath.TabIndex <> iTabIndex Then
                btnPath.TabIndex = iTabIndex

                ' The current parent is handed to _Control_ModifyTabIndexValue and then assigned
                ' back to this box.
                Dim oParent As Control = Me.Parent
                Call _Control_ModifyTabIndexValue(oParent, btnPath)
                Me.Parent = oParent
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Last layout applied by _Redraw; Width here is the whole span of box, gap and button, not the
    ''' box alone.
    ''' </summary>
    Private Structure S_Original
        Dim Width As Long
        Dim Height As Long
        Dim Left As Long
        Dim Top As Long
    End Structure

#Region "Structure"
    'Questa struttura contiene tutti i valori 
    'strettamente legati al controllo
    Private Structure S_Private
        Dim Original As S_Original
        ''' <summary>
        ''' True while code in this class resizes or moves controls itself; the Resize, SizeChanged
        ''' and LocationChanged handlers skip _Redraw while it is set, which prevents re-entry.
        ''' </summary>
        Dim FreezeRedraw As Boolean
        ''' <summary>
        ''' Chooses only the button image; both values open the same folder dialog.
        ''' </summary>
        Dim Style As EnumStyleTextBox
    End Structure
#End Region

#Region "evento"
    ''' <summary>
    ''' Raised with the box's current text before the dialog opens; a handler may change the
    ''' argument to set the folder the dialog starts from.
    ''' </summary>
    Public Event _evButtonClickBefore(ByRef sValue As String)
    ''' <summary>
    ''' Raised only when the dialog returns OK, with the selected path; whatever the handler leaves
    ''' in the argument becomes the box's Text.
    ''' </summary>
    Public Event _evButtonClickAfter(ByRef sValue As String)
#End Region

    ''' <summary>
    ''' Pixels between the right edge of the box and the left edge of the button.
    ''' </summary>
    Private Const SPACE_BETWEEN_BUTTON As Integer = 2
    ''' <summary>
    ''' Disposed and set to Nothing in Local_Finalize; after that, the handlers that touch it rely
    ''' on their Try blocks.
    ''' </summary>
    Private WithEvents btnPath As New Button

    Dim stPrivate As S_Private

#Region "Enumeratore"
    Public Enum EnumStyleTextBox
        [Open]
        Save
    End Enum
#End Region

#Region "Proprieta'"
    '******************************************************************************************
    '-NAME : _Style  
    ' 
    '-INPUTS  : 
    '-RETURNS : 
    '------------------------------------------------------------------------------------------
    '-DESCRIPTION :   
    '******************************************************************************************
    <System.ComponentModel.Description("Tipo di input"), ComponentModel.DefaultValue(0)> _
    Public Property _Style() As EnumStyleTextBox
        Get
            Return stPrivate.Style
        End Get
        Set(ByVal value As EnumStyleTextBox)
            If stPrivate.Style = value Then Exit Property

            stPrivate.Style = value

            Select Case stPrivate.Style
                Case EnumStyleTextBox.Open
                    btnPath.Image = My.Resources.Open_16x16
                Case EnumStyleTextBox.Save
                    btnPath.Image = My.Resources.Folder_16x16
            End Select
        End Set
    End Property
#End Region

    <System.ComponentModel.Description("Titolo"), ComponentModel.DefaultValue("")> _
    Public Property _Title() As String = ""

    <System.ComponentModel.Description("Mostra pulsante creazione nuova cartella"), ComponentModel.DefaultValue(False)> _
    Public Property _ShowNewFolderButton() As Boolean = False

    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property _Focused() As Boolean
        Get
            Dim bRet As Boolean = False

            Try
                ' Counts the button too, so moving focus from the box to its own button still
                ' reports the composite control as focused.
                If Me.Focused OrElse btnPath.Focused Then
                    bRet = True
                End If
            Catch

            End Try

            Return bRet

        End Get
    End Property

#Region "Metodi Private"

    '******************************************************************************************
    '-NAME : Local_Finalize  
    ' 
    '-INPUTS  : 
    '-RETURNS : 
    '------------------------------------------------------------------------------------------
    '-DESCRIPTION :   
    '******************************************************************************************
    Private Sub Local_Finalize()
        Try
            btnPath.Dispose()
            ' With the field at Nothing, _Redraw returns at once and the ParentChanged handler
            ' skips the button.
            btnPath = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Private Sub TextBox_Folder_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.EnabledChanged
        Try
            btnPath.Enabled = Me.Enabled
        Catch ex As Exception

        End Try
    End Sub

    Private Sub TextBox_Folder_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LocationChanged
        ' Moves made by _Redraw itself happen under FreezeRedraw, so only outside moves trigger a
        ' layout here.
        If stPrivate.FreezeRedraw = False Then
            _Redraw()
        End If
    End Sub

    Private Sub TextBox_Folder_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ParentChanged
        'Imposta il parent del pulsante uguale a quello della TextBox....
        Try
            ' The button follows the box to its parent, and leaves with it.
            If (btnPath IsNot Nothing) Then
                btnPath.Parent = Me.Parent
            End If
            ' Runs regardless of FreezeRedraw, because the button gets its parent here and _Redraw
            ' does nothing while it has none.
            _Redraw()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Resize and SizeChanged both call _Redraw; after the first call has applied a layout, the
    ''' second normally finds Original matching and changes nothing.
    ''' </summary>
    Private Sub TextBox_Folder_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If stPrivate.FreezeRedraw = False Then
            _Redraw()
        End If
    End Sub

    Private Sub TextBox_Folder_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        If stPrivate.FreezeRedraw = False Then
            _Redraw()
        End If
    End Sub

    Private Sub TextBox_Folder_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        Try
            ' Mirrors visibility onto the button, then re-runs the layout.
            btnPath.Visible = Me.Visible
            _Redraw()
        Catch ex As Exception
        End Try
    End Sub

    '******************************************************************************************
    '-NAME : _Redraw
    ' 
    '-INPUTS  : 
    '-RETURNS : 
    '------------------------------------------------------------------------------------------
    '-DESCRIPTION :   
    '******************************************************************************************
    Public Sub _Redraw()
        Dim bChange As Boolean = False
        Dim lWidth As Long

        Try
            ' With no button, or a button not yet on a parent, there is nothing to place, and the
            ' stored layout is left untouched.
            If btnPath Is Nothing Then Exit Sub
            If btnPath.Parent Is Nothing Then Exit Sub

            ' Combined span from the current sizes: a box 200 wide with a 24-wide button gives 200
            ' + 24 + 2 = 226.
            lWidth = Me.Width + btnPath.Width + SPACE_BETWEEN_BUTTON
            If stPrivate.Original.Width <> lWidth Then
                stPrivate.Original.Width = lWidth
                bChange = True
            End If
            If stPrivate.Original.Height <> Me.Height Then
                stPrivate.Original.Height = Me.Height
                bChange = True
            End If

            If stPrivate.Original.Top <> Me.Top Then
                stPrivate.Original.Top = Me.Top
                bChange = True
            End If

            If stPrivate.Original.Left <> Me.Left Then
                stPrivate.Original.Left = Me.Left
                bChange = True
            End If

            ' Any difference in span, height, top or left triggers a full relayout.
            If bChange = True Then
                btnPath.BringToFront()

                ' Changing Me.Width below raises Resize and SizeChanged; this flag makes those
                ' handlers skip _Redraw instead of re-entering it.
                stPrivate.FreezeRedraw = True

                btnPath.Height = Math.Max(stPrivate.Original.Height, 24)
                btnPath.Width = btnPath.Height

                btnPath.Top = Me.Top

                ' The box absorbs any change in button width so the overall span stays fixed: with
                ' a span of 232 and a button shrinking from 30 to 24, the box grows from 200 to
                ' 232 - 24 - 2 = 206, and the button starts 2 pixels after its right edge.
                Me.Width = stPrivate.Original.Width - btnPath.Width - SPACE_BETWEEN_BUTTON
                btnPath.Left = Me.Left + Me.Width + SPACE_BETWEEN_BUTTON

                stPrivate.FreezeRedraw = False
            End If

            ' Runs even when nothing moved, keeping the button's visibility in step with the box.
            btnPath.Visible = Me.Visible

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Metodi e funzioni Friend"
    ''' <summary>
    ''' Open and Save differ only in the button image; both methods show the same folder browser.
    ''' </summary>
    Private Sub btnPath_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPath.Click
        Select Case _Style
            Case EnumStyleTextBox.Open
                Exec_Open()
            Case EnumStyleTextBox.Save
                Exec_Save()
        End Select
    End Sub

    '******************************************************************************************
    '-NAME : Exec_Open  
    '    
    '-INPUTS  : 
    '-RETURNS : 
    '------------------------------------------------------------------------------------------
    '-DESCRIPTION :   
    '******************************************************************************************
    Private Sub Exec_Open()
        Dim obj_Dialog As New _BrowserFolder.FolderBrowserDialogEx
        Dim DlgRes As DialogResult
        ' Starts from the box's text; Before handlers may replace it.
        Dim sRet As String = Me.Text

        Try
            RaiseEvent _evButtonClickBefore(sRet)
        Catch ex As Exception
        End Try

        Try
            obj_Dialog.Description = _Title
            obj_Dialog.ShowNewFolderButton = _ShowNewFolderButton
            obj_Dialog.SelectedPath = sRet

            DlgRes = obj_Dialog.ShowDialog()

            ' On Cancel or any other result, sRet keeps the starting path, but it is not used
            ' afterwards.
            If DlgRes = Windows.Forms.DialogResult.OK Then
                sRet = obj_Dialog.SelectedPath
            End If

        Catch ex As Exception
        End Try

        ' If ShowDialog threw, DlgRes keeps its default, which is not OK, so a failed dialog
        ' leaves the text unchanged and raises no After event.
        If DlgRes = Windows.Forms.DialogResult.OK Then
            Try
                RaiseEvent _evButtonClickAfter(sRet)
            Catch ex As Exception
            End Try

            Me.Text = sRet
        End If

        Try
            ' Focus returns to the box after the modal dialog on every outcome.
            Me.Focus()
        Catch ex As Exception
        End Try

        sRet = Nothing
        ' The dialog is disposed on every path, including cancel and errors caught in the Try
        ' blocks above.
        If obj_Dialog IsNot Nothing Then
            obj_Dialog.Dispose()
            obj_Dialog = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Follows the same steps as Exec_Open: Before event, dialog seeded with the text, After event
    ''' and Text update only on OK, focus back to the box, and the dialog disposed.
    ''' </summary>
    Private Sub Exec_Save()
        Dim obj_Dialog As New _BrowserFolder.FolderBrowserDialogEx
        Dim DlgRes As DialogResult
        Dim sRet As String = Me.Text


        Try
            RaiseEvent _evButtonClickBefore(sRet)
        Catch ex As Exception
        End Try

        Try

            obj_Dialog.Description = _Title
            obj_Dialog.ShowNewFolderButton = _ShowNewFolderButton
            obj_Dialog.SelectedPath = sRet

            DlgRes = obj_Dialog.ShowDialog()

            If DlgRes = Windows.Forms.DialogResult.OK Then
                sRet = obj_Dialog.SelectedPath
            End If
        Catch ex As Exception
        End Try

        If DlgRes = Windows.Forms.DialogResult.OK Then
            Try
                RaiseEvent _evButtonClickAfter(sRet)
            Catch ex As Exception
            End Try

            Me.Text = sRet
        End If

        Try
            Me.Focus()
        Catch ex As Exception
        End Try

        sRet = Nothing
        If obj_Dialog IsNot Nothing Then
            obj_Dialog.Dispose()
            obj_Dialog = Nothing
        End If

    End Sub

#End Region


End Class
End Namespace
