' Implements a check box on a Panel that shows its state through a PictureBox image and a Label,
' with separate images for checked, unchecked, hover and disabled states and built-in defaults as
' fallback. While enabled, clicks on the panel or either child toggle Checked, which raises
' CheckedChanged, and the class handles that event itself. Most setters and handlers only set the
' CreateImage flag in vOperations. The Paint handler then clears the flag and runs _Image_Show,
' _Text_Show and _Controls_SetPosition in that order. Mouse and focus handlers keep hover and
' press flags in the same array and call _Image_Show directly, which reloads the picture only when
' the chosen state differs from lastImage, while _Image_Set precomputes the grayscale copies the
' disabled states fall back on.
Imports System.Drawing.Imaging
Imports System.ComponentModel

Imports WelsaLio_GP._Misc

Namespace _CheckBox
''' <summary>
''' Hosts a PictureBox for the check image on the left and a Label for the text to its right, both
''' created in New and parented to the panel; events from both children are routed into the same
''' handlers as the panel's own.
''' </summary>
Public Class CCheckBoxImage
    Inherits Panel
    Implements IDisposable
    ''' <summary>
    ''' Raised by the Checked setter only when the value actually changes; the class handles it
    ''' itself to schedule a redraw.
    ''' </summary>
    Public Event CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    Private disposed As Boolean
    ''' <summary>
    ''' Serves both as the width of the column reserved for the picture (the label starts at this X)
    ''' and as the largest image size shown without stretching.
    ''' </summary>
    Private Const PIC_MAX_WIIDTH As Int32 = 24

    ''' <summary>
    ''' Indexes into vOperations: CreateImage is a pending full rebuild, and the others track
    ''' pointer and focus state.
    ''' </summary>
    Private Enum EnumOperations
        CreateImage = 0
        MouseDown = 1
        MouseOver = 2
        GotFocus = 3
    End Enum
    ''' <summary>
    ''' Indexes into vImageUser: each visible state has a user slot, and the two Default slots hold
    ''' the built-in images used when the matching user slot is empty. None is the initial value of
    ''' lastImage and means no image has been shown yet.
    ''' </summary>
    Private Enum EnumImageUser
        None = 0
        Unchecked = 1
        UncheckedDisable = 2
        UncheckedOver = 3
        UncheckedDefault = 4        'Use if unchecked && no image selected

        Checked = 5
        CheckedDisable = 6
        CheckedOver = 7
        CheckedDefault = 8          'Use if checked && no image selected
    End Enum
    ''' <summary>
    ''' Flags indexed by EnumOperations. Local_Finalize sets the array to Nothing, which is why
    ''' several handlers test it before use.
    ''' </summary>
    Private vOperations() As Boolean

    ''' <summary>
    ''' A stored image and its grayscale copy; the copy is built in _Image_Set and used as a
    ''' fallback while the control is disabled.
    ''' </summary>
    Private Structure S_Image
        Dim oImage As Image
        Dim oImageGray As Image
    End Structure
    Private Structure S_Private
        '------------------CB
        Dim bMouseOverShow As Boolean
        '------------------Text
        Dim TextAlign As ContentAlignment
        Dim Text As String
        ''' <summary>
        ''' Shown instead of Text while checked, if not empty.
        ''' </summary>
        Dim TextChecked As String
        '------------------Image
        Dim Image As S_Image
        Dim Checked As Boolean

        ''' <summary>
        ''' The state last loaded into oPic; _Image_Show returns early while it is unchanged, and
        ''' Paint resets it to None to force a reload.
        ''' </summary>
        Dim lastImage As EnumImageUser
        '------------------Panel
        Dim AutoSize As Boolean
        '------------------ToolTip
        Dim ToolTipText As String
    End Structure
    Private stPrivate As S_Private
    ''' <summary>
    ''' One slot per EnumImageUser value. The stored oImage is the object the caller passed in, and
    ''' Local_Finalize disposes every one of them.
    ''' </summary>
    Private vImageUser() As S_Image

#Region "IDisposable Support"
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' The disposed flag turns repeated calls into no-ops; Local_Finalize runs only when called
    ''' through Dispose(), not from a finalizer.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposed Then Exit Sub
        If disposing Then
            Local_Finalize()
        End If

        ' Exceptions from the base cleanup are swallowed so that disposed is still set.
        Try
            MyBase.Dispose(disposing)
        Catch ex As Exception
        End Try
        disposed = True
    End Sub
#End Region

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to these child controls.
    ''' </summary>
    Private WithEvents oPic As PictureBox
    Private WithEvents oLabel As Label
    Private WithEvents oToolTip As ToolTip

    <DefaultValue(True), Description("Button lighten when mouse is over")> _
    Public Property _MouseOver As Boolean
        Get
            Return stPrivate.bMouseOverShow
        End Get
        Set(ByVal value As Boolean)
            If stPrivate.bMouseOverShow <> value Then
                ' Only stored here; the change takes effect the next time _Image_Show picks an
                ' image.
                stPrivate.bMouseOverShow = value
            End If
        End Set
    End Property
    Public Property _TextAlign As ContentAlignment
        Get
            Return stPrivate.TextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            If stPrivate.TextAlign <> value Then
                stPrivate.TextAlign = value
                ' No Refresh here; the label takes the new alignment at the next Paint, where
                ' _Text_Show copies it over.
                Try
                    vOperations(EnumOperations.CreateImage) = True
                Catch ex As Exception
                End Try
            End If
        End Set
    End Property

#Region "Checked image"
    ''' <summary>
    ''' Each image setter stores into its slot through _Image_Set, which also builds the gray copy;
    ''' each getter returns the stored object itself.
    ''' </summary>
    <Description("Image unchecked")> _
    Public Property _ImageUnchecked As Image
        Get
            Return vImageUser(EnumImageUser.Unchecked).oImage
        End Get
        Set(ByVal value As Image)
            _Image_Set(value, EnumImageUser.Unchecked)
        End Set
    End Property
    <Description("Image checked")> _
    Public Property _ImageChecked As Image
        Get
            Return vImageUser(EnumImageUser.Checked).oImage
        End Get
        Set(ByVal value As Image)
            _Image_Set(value, EnumImageUser.Checked)
        End Set
    End Property
    <Description("Image checked disable")> _
    Public Property _ImageCheckedDisable As Image
        Get
            Return vImageUser(EnumImageUser.CheckedDisable).oImage
        End Get
        Set(ByVal value As Image)
            _Image_Set(value, EnumImageUser.CheckedDisable)
        End Set
    End Property
    <Description("Image unchecked disable")> _
    Public Property _ImageUncheckedDisable As Image
        Get
            Return vImageUser(EnumImageUser.UncheckedDisable).oImage
        End Get
        Set(ByVal value As Image)
            _Image_Set(value, EnumImageUser.UncheckedDisable)
        End Set
    End Property
    <Description("Image over checked")> _
    Public Property _ImageCheckedOver As Image
        Get
            Return vImageUser(EnumImageUser.CheckedOver).oImage
        End Get
        Set(ByVal value As Image)
            _Image_Set(value, EnumImageUser.CheckedOver)
        End Set
    End Property
    <Description("Image over unchecked")> _
    Public Property _ImageUncheckedOver As Image
        Get
            Return vImageUser(EnumImageUser.UncheckedOver).oImage
        End Get
        Set(ByVal value As Image)
            _Image_Set(value, EnumImageUser.UncheckedOver)
        End Set
    End Property
#End Region

#Region "Text"
    Public Property _Text As String
        Get
            Return stPrivate.Text
        End Get
        Set(ByVal value As String)
            ' An unchanged value skips the rebuild; otherwise Refresh paints synchronously, and
            ' Paint sees the CreateImage flag and updates the label.
            If String.Compare(stPrivate.Text, value) = 0 Then Exit Property
            stPrivate.Text = value
            Try
                vOperations(EnumOperations.CreateImage) = True
            Catch ex As Exception
            End Try
            Refresh()
        End Set
    End Property
#End Region

#Region "ToolTip"
    Public Property _ToolTipText As String
        Get
            Return stPrivate.ToolTipText
        End Get
        Set(ByVal value As String)
            If String.Compare(stPrivate.ToolTipText, value) = 0 Then Exit Property
            stPrivate.ToolTipText = value
            Try
                ' Null or empty text detaches the tooltip from all three controls and disposes it,
                ' so no ToolTip object exists while there is no text.
                If String.IsNullOrEmpty(stPrivate.ToolTipText) Then
                    If oToolTip IsNot Nothing Then
                        oToolTip.SetToolTip(Me, Nothing)
                        oToolTip.SetToolTip(oPic, Nothing)
                        oToolTip.SetToolTip(oLabel, Nothing)
                        oToolTip.Dispose()
                        oToolTip = Nothing
                    End If
                Else
                    If oToolTip Is Nothing Then
                        ' Created once, on first use; the delays are in milliseconds, and
                        ' ShowAlways lets the tip appear even when the form is not active.
                        oToolTip = New System.Windows.Forms.ToolTip()
                        'Set up the ToolTip text for the object.
                        oToolTip.AutomaticDelay = 0
                        oToolTip.AutoPopDelay = 30000
                        oToolTip.InitialDelay = 50
                        oToolTip.ReshowDelay = 50
                        oToolTip.ShowAlways = True
                    Else
                        ' An existing tooltip has its old text cleared before the new text is
                        ' applied.
                        oToolTip.SetToolTip(Me, Nothing)
                        oToolTip.SetToolTip(oPic, Nothing)
                        oToolTip.SetToolTip(oLabel, Nothing)
                    End If
                    ' The same text goes on the panel and on both children, because each control
                    ' keeps its own tooltip entry and the children cover most of the panel.
                    oToolTip.SetToolTip(Me, stPrivate.ToolTipText)
                    oToolTip.SetToolTip(oPic, stPrivate.ToolTipText)
                    oToolTip.SetToolTip(oLabel, stPrivate.ToolTipText)
                End If
            Catch ex As Exception
            End Try
            Refresh()
        End Set
    End Property
#End Region

#Region "Text"
    <Description("Text checked")> _
    Public Property _TextChecked As String
        Get
            Return stPrivate.TextChecked
        End Get
        Set(ByVal value As String)
            If String.Compare(stPrivate.TextChecked, value) = 0 Then Exit Property
            stPrivate.TextChecked = value
            Try
                vOperations(EnumOperations.CreateImage) = True
            Catch ex As Exception
            End Try
            Refresh()
        End Set
    End Property
    ''' <summary>
    ''' Routes the standard Text property to _Text, so code or a designer using Text triggers the
    ''' same rebuild.
    ''' </summary>
    Public Overrides Property Text As String
        Get
            Return _Text
        End Get
        Set(value As String)
            _Text = value
        End Set
    End Property

#Region "Non-functioning properties"
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Property FlatStyle As FlatStyle

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Property TextImageRelation As TextImageRelation
#End Region

#End Region

    '------------------Checked
    Public Property Checked As Boolean
        Get
            Return stPrivate.Checked
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change raises CheckedChanged; setting the same value does nothing.
            If stPrivate.Checked <> value Then
                stPrivate.Checked = value
                RaiseEvent CheckedChanged(Me, Nothing)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Kept in stPrivate rather than passed to the base Panel; _Text_Show copies it to the label,
    ''' and _Controls_SetPosition uses it to size the panel around the label.
    ''' </summary>
    Public Overrides Property AutoSize As Boolean
        Get
            Return stPrivate.AutoSize
        End Get
        Set(ByVal value As Boolean)
            If stPrivate.AutoSize <> value Then
                stPrivate.AutoSize = value
                _Text_Show()
                _Controls_SetPosition()
            End If
        End Set
    End Property

    Public Sub New()
        ' Both arrays must exist before the _Image_Set calls below, which index them.
        ReDim vOperations(_Enum_GetMax(GetType(EnumOperations)))
        ReDim vImageUser(_Enum_GetMax(GetType(EnumImageUser)))
        BackColor = Color.Transparent
        ForeColor = Color.Black
        FlatStyle = FlatStyle.Flat
        stPrivate.bMouseOverShow = True
        stPrivate.TextAlign = ContentAlignment.MiddleLeft
        stPrivate.Text = ""
        stPrivate.TextChecked = ""

        ' The built-in images fill the Default slots, giving every state a fallback and, through
        ' _Image_Set, a gray copy for the disabled states.
        _Image_Set(My.Resources.SphereGreen_16x16, EnumImageUser.CheckedDefault)
        _Image_Set(My.Resources.SphereGrayS_16x16, EnumImageUser.UncheckedDefault)

        'Create image
        oPic = New PictureBox
        With oPic
            .Name = "picImage_" & _Guid_Get()
            .Parent = Me
            .Left = 0
            .Top = 0
            .Width = PIC_MAX_WIIDTH
            ' This uses the panel's height at this moment; _Controls_SetPosition resizes the
            ' picture box shortly afterwards anyway.
            .Height = Height
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .SizeMode = PictureBoxSizeMode.StretchImage
            .Visible = True
            .TabStop = False
        End With

        'Create text
        oLabel = New Label
        With oLabel
            .Name = "lblCheckBox_" & _Guid_Get()
            .Parent = Me
            .Left = PIC_MAX_WIIDTH
            .Top = 0
            .BackColor = Color.Transparent
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .TextAlign = stPrivate.TextAlign
            .Text = stPrivate.Text
            .Visible = True
            .TabStop = False
        End With

        ' lastImage is still None, so the early exit does not apply: the unchecked image is loaded
        ' and the children are laid out before the first Paint.
        _Image_Show()
        _Controls_SetPosition()
    End Sub
    ''' <summary>
    ''' Releases the tooltip, every stored image and gray copy, and the picture box with its current
    ''' image; each step is wrapped so that one failing Dispose does not stop the rest.
    ''' </summary>
    Private Sub Local_Finalize()
        Try
            If oToolTip IsNot Nothing Then
                oToolTip.SetToolTip(Me, Nothing)
                oToolTip.SetToolTip(oPic, Nothing)
                oToolTip.SetToolTip(oLabel, Nothing)
                oToolTip.Dispose()
            End If
        Catch ex As Exception
        End Try
        oToolTip = Nothing

        Try
            Dim iPos As Int32
            For iPos = 0 To vImageUser.Length - 1
                Try
                    With vImageUser(iPos)
                        If .oImage IsNot Nothing Then
                            .oImage.Dispose()
                            .oImage = Nothing
                        End If
                        If .oImageGray IsNot Nothing Then
                            .oImageGray.Dispose()
                            .oImageGray = Nothing
                        End If
                    End With
                Catch ex As Exception

                End Try
            Next
            ' From here on, the handlers that test vOperations for Nothing do nothing.
            vOperations = Nothing
            vImageUser = Nothing

            Try
                ' oPic.Image is a clone made in _Image_Show, so disposing it does not touch any
                ' stored image.
                If oPic IsNot Nothing Then
                    If oPic.Image IsNot Nothing Then
                        oPic.Image.Dispose()
                    End If
                    oPic.Dispose()
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
        oPic = Nothing
    End Sub

    ''' <summary>
    ''' Stores value in slot iImage and, when it is a new non-null image, rebuilds that slot's
    ''' grayscale copy and schedules a repaint. Passing Nothing clears the slot and its gray copy,
    ''' and passing the image already stored changes nothing.
    ''' </summary>
    Private Sub _Image_Set(ByVal value As Image, ByVal iImage As EnumImageUser)
        Dim bChange As Boolean
        ' Clearing a slot that held an image schedules a rebuild so that a fallback is shown;
        ' bChange stays False, so the gray conversion below is skipped.
        If value Is Nothing Then
            If vImageUser(iImage).oImage IsNot Nothing Then
                Try
                    vOperations(EnumOperations.CreateImage) = True
                Catch ex As Exception
                End Try
            End If
            If vImageUser(iImage).oImageGray IsNot Nothing Then
                vImageUser(iImage).oImageGray.Dispose()
            End If
            vImageUser(iImage).oImageGray = Nothing
            vImageUser(iImage).oImage = value
        Else
            ' If Equals reports the image already stored, bChange stays False and the existing
            ' gray copy is kept.
            If Not value.Equals(vImageUser(iImage).oImage) Then
                bChange = True
            End If
            vImageUser(iImage).oImage = value
        End If
        If bChange = False Then Exit Sub

        ' Each output color channel gets 0.3 R + 0.59 G + 0.11 B, and alpha passes through
        ' unchanged; for example, a pure green pixel (0,255,0) becomes a gray of about 150 in all
        ' three channels.
        Dim matrixItems As ColorMatrix = New ColorMatrix( _
            New Single()() _
                {New Single() {0.3F, 0.3F, 0.3F, 0, 0}, _
                New Single() {0.59F, 0.59F, 0.59F, 0, 0}, _
                New Single() {0.11F, 0.11F, 0.11F, 0, 0}, _
                New Single() {0, 0, 0, 1.0F, 0}, _
                New Single() {0, 0, 0, 0, 1.0F}})
        Dim imgAttributes As ImageAttributes = New ImageAttributes()
        Dim oBitmap As Bitmap = Nothing
        Dim oG As Graphics = Nothing
        Dim oRect As Rectangle
        Try
            ' The gray bitmap has the source's pixel size, and the whole source rectangle is drawn
            ' into it at 1:1.
            oBitmap = New Bitmap(vImageUser(iImage).oImage.Width, vImageUser(iImage).oImage.Height)
            oG = Graphics.FromImage(oBitmap)
            oRect = New Rectangle(0, 0, vImageUser(iImage).oImage.Width, vImageUser(iImage).oImage.Height)
            ' The previous gray copy is disposed before it is replaced.
            If vImageUser(iImage).oImageGray IsNot Nothing Then
                vImageUser(iImage).oImageGray.Dispose()
            End If
            imgAttributes.SetColorMatrix(matrixItems)
            oG.DrawImage(vImageUser(iImage).oImage, oRect, 0, 0, vImageUser(iImage).oImage.Width, vImageUser(iImage).oImage.Height, GraphicsUnit.Pixel, imgAttributes)
            ' A clone is kept because oBitmap itself is disposed at the end of this method.
            vImageUser(iImage).oImageGray = oBitmap.Clone
        Catch ex As Exception
        End Try
        Try
            ' Any new image schedules a rebuild on the next Paint.
            vOperations(EnumOperations.CreateImage) = True
        Catch ex As Exception
        End Try

        imgAttributes.Dispose()
        imgAttributes = Nothing
        matrixItems = Nothing
        If oG IsNot Nothing Then
            oG.Dispose()
        End If
        oG = Nothing
        If oBitmap IsNot Nothing Then
            oBitmap.Dispose()
        End If
        oBitmap = Nothing
    End Sub

    ''' <summary>
    ''' Public way to force the full rebuild: it sets the flag and invalidates, so the work happens
    ''' in the next Paint rather than immediately.
    ''' </summary>
    Public Sub _Refresh()
        Try
            vOperations(EnumOperations.CreateImage) = True
        Catch ex As Exception
        End Try

        Try
            Me.Invalidate()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CCheckBoxImage_BackColorChanged(sender As Object, e As System.EventArgs) Handles Me.BackColorChanged
        Try
            ' A BackColor change only sets the flag; the Nothing check also covers events that
            ' arrive after Local_Finalize.
            If vOperations Is Nothing = False Then vOperations(EnumOperations.CreateImage) = True
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reacts to the control's own event by marking a rebuild and repainting at once, so both the
    ''' image and the label text (TextChecked) follow the new state.
    ''' </summary>
    Private Sub CCheckBoxImage_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CheckedChanged
        Try
            If vOperations Is Nothing = False Then vOperations(EnumOperations.CreateImage) = True
        Catch ex As Exception
        End Try
        Refresh()
    End Sub
    ''' <summary>
    ''' Toggles only while enabled; clicks on the children reach here through oLabel_Click.
    ''' </summary>
    Private Sub CCheckBoxImage_Click(sender As Object, e As System.EventArgs) Handles Me.Click
        If Enabled Then
            Checked = Not Checked
        End If
    End Sub
    ''' <summary>
    ''' Clicks on the label or picture do not raise the panel's Click, so this handler focuses the
    ''' panel and calls OnClick, which raises Click and ends in CCheckBoxImage_Click.
    ''' </summary>
    Private Sub oLabel_Click(sender As Object, e As System.EventArgs) Handles oLabel.Click, oPic.Click
        Try
            Focus()
        Catch ex As Exception
        End Try
        MyBase.OnClick(e)
    End Sub
    ''' <summary>
    ''' Enabling or disabling switches between normal and disabled images, so the rebuild runs
    ''' immediately.
    ''' </summary>
    Private Sub CCheckBoxImage_EnabledChanged(sender As Object, e As System.EventArgs) Handles Me.EnabledChanged
        Try
            If vOperations Is Nothing = False Then
                vOperations(EnumOperations.CreateImage) = True
                Refresh()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub CCheckBoxImage_FontChanged(sender As Object, e As System.EventArgs) Handles Me.FontChanged
        Try
            If vOperations Is Nothing = False Then
                vOperations(EnumOperations.CreateImage) = True
                Refresh()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub CCheckBoxImage_ForeColorChanged(sender As Object, e As System.EventArgs) Handles Me.ForeColorChanged
        Try
            If vOperations Is Nothing = False Then
                vOperations(EnumOperations.CreateImage) = True
                Refresh()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The flag makes repeated notifications a no-op; _Image_Show's choice does not read this flag
    ''' and skips work when the chosen state equals lastImage.
    ''' </summary>
    Private Sub CCheckBoxImage_GotFocus(sender As Object, e As System.EventArgs) Handles Me.GotFocus, oLabel.GotFocus, oPic.GotFocus
        If vOperations(EnumOperations.GotFocus) = True Then Exit Sub
        vOperations(EnumOperations.GotFocus) = True
        _Image_Show()
    End Sub
    Private Sub CCheckBoxImage_LostFocus(sender As Object, e As System.EventArgs) Handles Me.LostFocus, oLabel.LostFocus, oPic.LostFocus
        If vOperations(EnumOperations.GotFocus) = False Then Exit Sub
        vOperations(EnumOperations.GotFocus) = False
        _Image_Show()
    End Sub
    ''' <summary>
    ''' Only the left button is tracked; MouseUp clears the flag.
    ''' </summary>
    Private Sub CCheckBoxImage_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown, oLabel.MouseDown, oPic.MouseDown
        Select Case e.Button
            Case MouseButtons.Left
                If vOperations(EnumOperations.MouseDown) = True Then Exit Sub
                vOperations(EnumOperations.MouseDown) = True
                _Image_Show()
            Case Else
        End Select
    End Sub
    ''' <summary>
    ''' MouseHover arrives only after the pointer rests, and MouseMove usually sets the flag first,
    ''' in which case this handler exits early.
    ''' </summary>
    Private Sub CCheckBoxImage_MouseHover(sender As Object, e As System.EventArgs) Handles Me.MouseHover, oLabel.MouseHover, oPic.MouseHover
        If vOperations(EnumOperations.MouseOver) = True Then Exit Sub
        vOperations(EnumOperations.MouseOver) = True

        If stPrivate.bMouseOverShow = True Then
            _Image_Show()
        End If
    End Sub
    ''' <summary>
    ''' Clearing hover switches back from the Over image, but the picture is reloaded only when
    ''' hover images are enabled.
    ''' </summary>
    Private Sub CCheckBoxImage_MouseLeave(sender As Object, e As System.EventArgs) Handles Me.MouseLeave, oLabel.MouseLeave, oPic.MouseLeave
        If vOperations(EnumOperations.MouseOver) = False Then Exit Sub
        vOperations(EnumOperations.MouseOver) = False

        If stPrivate.bMouseOverShow = True Then
            _Image_Show()
        End If
    End Sub
    ''' <summary>
    ''' Sets hover on the first move over any of the three controls, and sets the pressed flag if
    ''' the left button is held while moving, then reloads once if either changed. Because all three
    ''' controls feed these handlers, a MouseLeave from one followed by movement over another sets
    ''' hover again.
    ''' </summary>
    Private Sub CCheckBoxImage_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove, oLabel.MouseMove, oPic.MouseMove
        Dim bShow As Boolean

        If vOperations(EnumOperations.MouseOver) = False Then
            vOperations(EnumOperations.MouseOver) = True
            If stPrivate.bMouseOverShow = True Then
                bShow = True
            End If
        End If
        Select Case e.Button
            Case MouseButtons.Left
                If vOperations(EnumOperations.MouseDown) = False Then
                    vOperations(EnumOperations.MouseDown) = True
                    bShow = True
                End If
            Case Else
        End Select
        If bShow = True Then
            _Image_Show()
        End If
    End Sub
    ''' <summary>
    ''' Ends the press that MouseDown or MouseMove started.
    ''' </summary>
    Private Sub CCheckBoxImage_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp, oLabel.MouseUp, oPic.MouseUp
        If vOperations(EnumOperations.MouseDown) = False Then Exit Sub
        vOperations(EnumOperations.MouseDown) = False
        _Image_Show()
    End Sub

    ''' <summary>
    ''' Picks the state from Enabled, Checked and hover (hover counts only while _MouseOver is on),
    ''' then loads the image for that state through fallbacks. For example, enabled, checked,
    ''' pointer over and no CheckedOver image gives CheckedOver, which falls back to the Checked
    ''' image and then to CheckedDefault.
    ''' </summary>
    Private Sub _Image_Show()
        Dim iImage As EnumImageUser = EnumImageUser.Unchecked
        Dim oImage As Image = Nothing

        Try
            If Enabled = True Then
                If Checked = True Then
                    If vOperations(EnumOperations.MouseOver) AndAlso stPrivate.bMouseOverShow = True Then
                        iImage = EnumImageUser.CheckedOver
                    Else
                        iImage = EnumImageUser.Checked
                    End If
                Else
                    If vOperations(EnumOperations.MouseOver) AndAlso stPrivate.bMouseOverShow = True Then
                        iImage = EnumImageUser.UncheckedOver
                    Else
                        iImage = EnumImageUser.Unchecked
                    End If
                End If
            Else
                If Checked Then
                    iImage = EnumImageUser.CheckedDisable
                Else
                    iImage = EnumImageUser.UncheckedDisable
                End If
            End If
        Catch ex As Exception
        End Try
        ' Nothing to do when the state is the one already shown; Paint resets lastImage to force a
        ' reload.
        If stPrivate.lastImage = iImage Then Exit Sub
        stPrivate.lastImage = iImage

        Select Case iImage
            Case EnumImageUser.None

            ' Disabled states use the user's disabled image, otherwise the gray copy of the
            ' enabled image for that check state, otherwise the gray copy of the built-in image.
            Case EnumImageUser.CheckedDisable
                If vImageUser(iImage).oImage IsNot Nothing Then
                    oImage = vImageUser(iImage).oImage.Clone
                Else
                    If vImageUser(EnumImageUser.Checked).oImageGray IsNot Nothing Then
                        oImage = vImageUser(EnumImageUser.Checked).oImageGray.Clone
                    Else
                        If vImageUser(EnumImageUser.CheckedDefault).oImageGray IsNot Nothing Then
                            oImage = vImageUser(EnumImageUser.CheckedDefault).oImageGray.Clone
                        End If
                    End If
                End If
            Case EnumImageUser.UncheckedDisable
                If vImageUser(iImage).oImage IsNot Nothing Then
                    oImage = vImageUser(iImage).oImage.Clone
                Else
                    If vImageUser(EnumImageUser.Unchecked).oImageGray IsNot Nothing Then
                        oImage = vImageUser(EnumImageUser.Unchecked).oImageGray.Clone
                    Else
                        If vImageUser(EnumImageUser.UncheckedDefault).oImageGray IsNot Nothing Then
                            oImage = vImageUser(EnumImageUser.UncheckedDefault).oImageGray.Clone
                        End If
                    End If
                End If

            ' Hover states fall back to the normal image for the same check state, then to the
            ' built-in one.
            Case EnumImageUser.CheckedOver
                If vImageUser(iImage).oImage IsNot Nothing Then
                    oImage = vImageUser(iImage).oImage.Clone
                Else
                    If vImageUser(EnumImageUser.Checked).oImage IsNot Nothing Then
                        oImage = vImageUser(EnumImageUser.Checked).oImage.Clone
                    Else
                        oImage = vImageUser(EnumImageUser.CheckedDefault).oImage.Clone
                    End If
                End If
            Case EnumImageUser.UncheckedOver
                If vImageUser(iImage).oImage IsNot Nothing Then
                    oImage = vImageUser(iImage).oImage.Clone
                Else
                    If vImageUser(EnumImageUser.Unchecked).oImage IsNot Nothing Then
                        oImage = vImageUser(EnumImageUser.Unchecked).oImage.Clone
                    Else
                        oImage = vImageUser(EnumImageUser.UncheckedDefault).oImage.Clone
                    End If
                End If

            ' The Enabled branch uses the user image or else the built-in one; the other branch
            ' uses the gray copies in the same order.
            Case EnumImageUser.Checked
                If Enabled = True Then
                    If vImageUser(iImage).oImage IsNot Nothing Then
                        oImage = vImageUser(iImage).oImage.Clone
                    Else
                        oImage = vImageUser(EnumImageUser.CheckedDefault).oImage.Clone
                    End If
                Else
                    'Others disabled
                    If vImageUser(iImage).oImageGray IsNot Nothing Then
                        oImage = vImageUser(iImage).oImageGray.Clone
                    Else
                        oImage = vImageUser(EnumImageUser.CheckedDefault).oImageGray.Clone
                    End If
                End If
            Case EnumImageUser.Unchecked
                If Enabled = True Then
                    If vImageUser(iImage).oImage IsNot Nothing Then
                        oImage = vImageUser(iImage).oImage.Clone
                    Else
                        oImage = vImageUser(EnumImageUser.UncheckedDefault).oImage.Clone
                    End If
                Else
                    'Others disabled
                    If vImageUser(iImage).oImageGray IsNot Nothing Then
                        oImage = vImageUser(iImage).oImageGray.Clone
                    Else
                        oImage = vImageUser(EnumImageUser.UncheckedDefault).oImageGray.Clone
                    End If
                End If
        End Select

        ' oPic gets its own clone, so the picture box never holds a stored image; the previous
        ' clone is disposed first, and the temporary oImage afterwards.
        If oPic.Image IsNot Nothing Then
            oPic.Image.Dispose()
        End If
        If oImage IsNot Nothing Then
            oPic.Image = oImage.Clone
        End If
        If oImage IsNot Nothing Then
            oImage.Dispose()
        End If
        oImage = Nothing
    End Sub
    ''' <summary>
    ''' All deferred work runs here. The flag is cleared first, and lastImage is reset so that
    ''' _Image_Show cannot exit early. The steps run in this order because the layout reads the
    ''' picture's image size and the label size that the two calls before it set.
    ''' </summary>
    Private Sub CCheckBoxImage_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try
            If vOperations(EnumOperations.CreateImage) Then
                vOperations(EnumOperations.CreateImage) = False
                stPrivate.lastImage = EnumImageUser.None
                _Image_Show()
                _Text_Show()
                _Controls_SetPosition()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Copies AutoSize and alignment to the label and picks its text: TextChecked while checked and
    ''' non-empty, otherwise Text.
    ''' </summary>
    Private Sub _Text_Show()
        Try
            oLabel.AutoSize = AutoSize
            oLabel.TextAlign = stPrivate.TextAlign
            If Checked AndAlso String.IsNullOrEmpty(stPrivate.TextChecked) = False Then
                oLabel.Text = stPrivate.TextChecked
            Else
                oLabel.Text = stPrivate.Text
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The rebuild runs right away after the panel is moved to a new parent.
    ''' </summary>
    Private Sub CCheckBoxImage_ParentChanged(sender As Object, e As System.EventArgs) Handles Me.ParentChanged
        Try
            If vOperations Is Nothing = False Then
                vOperations(EnumOperations.CreateImage) = True
                Refresh()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Only sets the flag; the layout is recomputed the next time Paint runs.
    ''' </summary>
    Private Sub CCheckBoxImage_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        Try
            If vOperations Is Nothing = False Then
                vOperations(EnumOperations.CreateImage) = True
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Sizes and centers the picture within a column PIC_MAX_WIIDTH wide, never larger than the
    ''' panel height or the image. It then either sizes the panel around the label (AutoSize) or
    ''' stretches the label over the rest of the panel.
    ''' </summary>
    Private Sub _Controls_SetPosition()
        Dim iTop As Int32 = 0
        Dim iLeft As Int32 = 0
        Dim iHeight, iWidth, iMax As Int32
        Dim bStretch As Boolean

        Try
            iHeight = Me.Height
            ' The picture box is bounded by the smaller of the panel height and PIC_MAX_WIIDTH in
            ' both directions.
            iWidth = Math.Min(iHeight, PIC_MAX_WIIDTH)
            If iWidth < iHeight Then iHeight = iWidth

            'Center image
            iMax = iWidth
            ' An image wider than PIC_MAX_WIIDTH is stretched down rather than centered, and a
            ' smaller image shrinks the box to its own width. For example, a panel 16 high with a
            ' 16x16 image gives iWidth 16 and iLeft = CInt((24-16)/2) = 4.
            If oPic IsNot Nothing AndAlso oPic.Image IsNot Nothing Then
                iMax = Math.Min(iWidth, oPic.Image.Size.Width)
                If oPic.Image.Size.Width > PIC_MAX_WIIDTH Then bStretch = True
            End If
            iLeft = CInt((PIC_MAX_WIIDTH - iMax) / 2)
            If iLeft < 0 Then
                iLeft = 0
                bStretch = True
            End If
            If iMax < iWidth Then iWidth = iMax
            iMax = iHeight
            If oPic IsNot Nothing AndAlso oPic.Image IsNot Nothing Then
                iMax = Math.Min(iHeight, oPic.Image.Size.Height)
                If oPic.Image.Size.Height > PIC_MAX_WIIDTH Then bStretch = True
            End If
            ' Vertical centering uses the full panel height. For example, a height of 40 with a
            ' 16x16 image caps iHeight at 24 and then 16, so iTop = CInt((40-16)/2) = 12. CInt
            ' rounds halves to even, so a height of 17 gives CInt(0.5) = 0.
            iTop = CInt((Me.Height - iMax) / 2)
            If iTop < 0 Then
                iTop = 0
                bStretch = True
            End If
            If iMax < iHeight Then iHeight = iMax

            With oPic
                .Top = iTop
                .Left = iLeft
                .Height = iHeight
                .Width = iWidth
                ' The image is stretched only when it is larger than the column in some direction;
                ' otherwise CenterImage shows it at its own size.
                If bStretch Then
                    .SizeMode = PictureBoxSizeMode.StretchImage
                Else
                    .SizeMode = PictureBoxSizeMode.CenterImage
                End If
                .Refresh()
            End With
            ' With AutoSize the panel height fits the taller child, its width ends at the label's
            ' right edge, and the label is then centered vertically. Without AutoSize the label
            ' fills the panel's full height from its Left to the right edge.
            If AutoSize Then
                Me.Height = Math.Max(oPic.Height, oLabel.Height)
                Me.Width = oLabel.Width + oLabel.Left
                'Center text
                iMax = CInt((Me.Height - oLabel.Height) / 2)
                If iMax < 0 Then iMax = 0
                oLabel.Top = iMax
            Else
                With oLabel
                    .Height = Me.Height
                    .Width = Me.Width - .Left
                End With
            End If

        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
