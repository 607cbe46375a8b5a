' Owner-drawn button that renders one bitmap and one clip region for each visual state (normal,
' hover, pressed, focused and their combinations, disabled) into cache arrays, then only copies
' the matching one on each paint. Appearance setters, Resize and FontChanged raise the CreateImage
' flag in vOperations, and the next Paint rebuilds the whole set through _Image_Create. That
' method draws fill, outline, picture or arrow glyph, context-menu triangle and text into the
' shared stPrivate.oBmp and clones the result per state. Mouse, key and focus handlers flip the
' MouseDown, MouseOver and GotFocus flags and call Refresh, and _Image_Show turns those flags into
' a cache index. Click raises _evOnClick and, unless a handler marks it handled, opens the
' ContextMenuStrip under the button.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.ComponentModel
Imports WelsaLio_GP._Misc

Namespace _Button
Public Class CButton
    Inherits System.Windows.Forms.Button
    ''' <summary>
    ''' Win32 import used only by the Click handler, to tell a click made with Enter from a mouse
    ''' click.
    ''' </summary>
    Private Declare Function GetAsyncKeyState Lib "user32" (ByVal vKey As Int32) As Int16
    ''' <summary>
    ''' One cached bitmap per EnumImages value, indexed by the enum's numeric value. Slots for
    ''' states that _Image_Create does not render (None, and the four focus states when
    ''' _BorderSizeGotFocus is 0) are left Nothing after a rebuild.
    ''' </summary>
    Private vImage() As Image
    ''' <summary>
    ''' Clip shape for each vImage slot. Paint assigns a clone of it to Control.Region, so the area
    ''' outside rounded corners is not part of the control and shows what lies behind.
    ''' </summary>
    Private vRegion() As System.Drawing.Region
    ''' <summary>
    ''' Flags indexed by EnumOperations. CreateImage marks the cache stale and is cleared by Paint;
    ''' the other three hold the live interaction state that _Image_Show reads.
    ''' </summary>
    Private vOperations() As Boolean
    ''' <summary>
    ''' Numeric values are indices into vOperations, so they must stay within the array sized in
    ''' New.
    ''' </summary>
    Private Enum EnumOperations
        CreateImage = 0
        MouseDown = 1
        MouseOver = 2
        GotFocus = 3
    End Enum
    ''' <summary>
    ''' The numeric values are the indices into vImage and vRegion and also the loop counter in
    ''' _Image_Create. Inserting or reordering members therefore changes which slot each state uses
    ''' and which case in the loop draws it.
    ''' </summary>
    Private Enum EnumImages
        None = 0
        Normal = 1
        NormalOver = 2
        DownNormal = 3
        DownNormalOver = 4
        GotFocusNormal = 5
        GotFocusNormalOver = 6
        GotFocusDownNormal = 7
        GotFocusDownNormalOver = 8
        DisableNormal = 9
        DisableDown = 10
    End Enum
    ''' <summary>
    ''' Built-in chevron glyph. Any value other than None is drawn in place of the Image property.
    ''' </summary>
    Public Enum EnumImageDefault
        None = 0
        Arrow_Left = 1
        Arrow_Right = 2
        Arrow_Up = 3
        Arrow_Down = 4
    End Enum
    ''' <summary>
    ''' Backing store for the public properties, plus the working bitmap and the state whose region
    ''' is currently assigned to the control.
    ''' </summary>
    Private Structure S_Private
        Public ImageDefault As EnumImageDefault
        Public bMouseOverShow As Boolean
        Public FillMode As LinearGradientMode
        Public RoundedCorner As Integer
        Public Color1 As Color
        Public Color2 As Color
        Public ColorMouseOver1 As Color
        Public ColorMouseOver2 As Color
        Public BorderSize As Integer
        Public BorderSizeGotFocus As Integer
        Public BorderColor As Color
        Public ForeColor As Color
        Public BackColor As Color
        Public TextAlign As System.Drawing.ContentAlignment
        Public ForeColorShadow As System.Drawing.Color
        ''' <summary>
        ''' Picture set through the Image property; oImageGray below is its grayscale copy, drawn in
        ''' the disabled states.
        ''' </summary>
        Public oImage As Image
        Public oImageGray As Image
        Public Text As String
        ''' <summary>
        ''' Scratch bitmap sized to the control. Every state is drawn into it in turn and then
        ''' cloned into vImage, so it is overwritten on each pass.
        ''' </summary>
        Public oBmp As Bitmap
        ''' <summary>
        ''' State whose region Paint last assigned to Me.Region. Setting it to None forces the next
        ''' Paint to assign a fresh region clone.
        ''' </summary>
        Public lastImg As EnumImages
        ''' <summary>
        ''' Width and height in pixels of the down-pointing triangle drawn when a ContextMenuStrip
        ''' is attached.
        ''' </summary>
        Public MenuContextIconSize As Size
    End Structure
    Private stPrivate As S_Private
    ''' <summary>
    ''' Pixels the text and image move right and down in the pressed states.
    ''' </summary>
    Protected iOffsetDown As Integer = 2

    ''' <summary>
    ''' The setter only raises CreateImage when the value really changes, and it does not request a
    ''' repaint itself. The new gradient direction shows up at the next Paint, from any source,
    ''' which then rebuilds all state images.
    ''' </summary>
    <Description("Mode to fill button")> _
    <DefaultValue(GetType(LinearGradientMode), "LinearGradientMode.Vertical")> _
    Public Property _FillMode() As LinearGradientMode
        Get
            Return stPrivate.FillMode
        End Get
        Set(ByVal value As LinearGradientMode)
            If stPrivate.FillMode <> value Then
                stPrivate.FillMode = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Corner radius in pixels, passed to RegionRoundRect. When twice the radius reaches the width
    ''' or height, the shape becomes a single circle with a diameter equal to the smaller side,
    ''' placed at the top-left. For example, a radius of 20 on a 100x30 button gives a 30 px circle.
    ''' </summary>
    <Description("Dimension of rounded corner (0 no rounded corner)")> _
    <DefaultValue(0)> _
    Public Property _RoundedCorner() As Integer
        Get
            Return stPrivate.RoundedCorner
        End Get
        Set(ByVal value As Integer)
            If stPrivate.RoundedCorner <> value Then
                stPrivate.RoundedCorner = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Start colour of the gradient fill. An Empty value makes _Image_Create use BackColor instead.
    ''' The pressed states swap Color1 and Color2, so the gradient runs the other way.
    ''' </summary>
    <DefaultValue(GetType(Color), "DarkGray")> _
    Public Property _Color1() As Color
        Get
            Return stPrivate.Color1
        End Get
        Set(ByVal value As Color)
            If stPrivate.Color1.Equals(value) = False Then
                stPrivate.Color1 = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' End colour of the gradient fill. It is swapped with _Color1 in the pressed states, and Empty
    ''' falls back to BackColor.
    ''' </summary>
    <DefaultValue(GetType(Color), "Gray")> _
    Public Property _Color2() As Color
        Get
            Return stPrivate.Color2
        End Get
        Set(ByVal value As Color)

            If stPrivate.Color2.Equals(value) = False Then
                stPrivate.Color2 = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Start colour of the hover gradient. Empty means _Image_Create derives it with
    ''' ControlPaint.Light from the resolved fill colour.
    ''' </summary>
    <DefaultValue(GetType(Color), "Color.Empty")> _
    Public Property _ColorMouseOver1() As Color
        Get
            Return stPrivate.ColorMouseOver1
        End Get
        Set(ByVal value As Color)
            If stPrivate.ColorMouseOver1.Equals(value) = False Then
                stPrivate.ColorMouseOver1 = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' End colour of the hover gradient. Empty is derived with ControlPaint.Light from the resolved
    ''' second fill colour.
    ''' </summary>
    <DefaultValue(GetType(Color), "Color.Empty")> _
    Public Property _ColorMouseOver2() As Color
        Get
            Return stPrivate.ColorMouseOver2
        End Get
        Set(ByVal value As Color)
            If stPrivate.ColorMouseOver2.Equals(value) = False Then
                stPrivate.ColorMouseOver2 = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Overrides the base property but stores the colour only in stPrivate, without calling MyBase.
    ''' The value is used for the text, the menu triangle and the arrow glyph in every enabled
    ''' state.
    ''' </summary>
    <DefaultValue(GetType(Color), "Color.White")> _
    Public Overrides Property ForeColor() As Color
        Get
            Return stPrivate.ForeColor
        End Get
        Set(ByVal value As Color)
            If stPrivate.ForeColor.Equals(value) = False Then
                stPrivate.ForeColor = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept only in stPrivate. It serves as the fill colour when _Color1 or _Color2 is Empty. The
    ''' transparent corners come from g.Clear(Color.Transparent) and the clip region, not from this
    ''' value.
    ''' </summary>
    Public Overrides Property BackColor() As Color
        Get
            Return stPrivate.BackColor
        End Get
        Set(ByVal value As Color)
            If stPrivate.BackColor.Equals(value) = False Then
                stPrivate.BackColor = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Negative input is clamped to 0. A value of 0 skips the outline in _Image_Create. Any value
    ''' also insets the text rectangle, the picture and the menu triangle by that many pixels.
    ''' </summary>
    <Description("Border width")> _
    <DefaultValue(1)> _
    Public Property _BorderSize() As Integer
        Get
            Return stPrivate.BorderSize
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0
            If stPrivate.BorderSize <> value Then
                stPrivate.BorderSize = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Width of the darker ring drawn in the focus states. At 0 those states are not rendered and
    ''' _Image_Show does not select them, so focus then has no visual effect.
    ''' </summary>
    <Description("Pixel width border highlight when button got focus")> _
    <DefaultValue(2)> _
    Public Property _BorderSizeGotFocus() As Integer
        Get
            Return stPrivate.BorderSizeGotFocus
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0
            If stPrivate.BorderSizeGotFocus <> value Then
                stPrivate.BorderSizeGotFocus = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Outline colour for the enabled non-focus states. The disabled states use a fixed gray pen
    ''' instead.
    ''' </summary>
    <DefaultValue(GetType(Color), "80, 80, 80")> _
    Public Property _BorderColor() As Color
        Get
            Return stPrivate.BorderColor
        End Get
        Set(ByVal value As Color)
            If stPrivate.BorderColor.Equals(value) = False Then
                stPrivate.BorderColor = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter does not raise CreateImage, because hover images are built regardless of this
    ''' flag. The flag only decides whether _Image_Show picks them and whether the hover handlers
    ''' repaint.
    ''' </summary>
    <Description("Button lighten when mouse is over")> _
    <DefaultValue(True)> _
    Public Property _MouseOver() As Boolean
        Get
            Return stPrivate.bMouseOverShow
        End Get
        Set(ByVal value As Boolean)
            If stPrivate.bMouseOverShow <> value Then
                stPrivate.bMouseOverShow = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any colour other than Transparent makes _Image_Create draw the text a second time, 1 px
    ''' right and down, underneath the main text.
    ''' </summary>
    <Description("Shadow forecolor")> _
    <DefaultValue(GetType(Color), "Color.Transparent")> _
    Public Property _ForeColorShadow() As System.Drawing.Color
        Get
            Return stPrivate.ForeColorShadow
        End Get
        Set(ByVal value As System.Drawing.Color)
            If stPrivate.ForeColorShadow <> value Then
                stPrivate.ForeColorShadow = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored privately and mapped to a StringFormat in _Image_Create. The vertical part goes to
    ''' LineAlignment and the horizontal part to Alignment.
    ''' </summary>
    Public Overrides Property TextAlign() As System.Drawing.ContentAlignment
        Get
            Return stPrivate.TextAlign
        End Get
        Set(ByVal value As System.Drawing.ContentAlignment)
            If stPrivate.TextAlign <> value Then
                stPrivate.TextAlign = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hides the base Image property. The setter also keeps a grayscale copy for the disabled
    ''' states, rebuilt only when a different image object is assigned.
    ''' </summary>
    Public Overloads Property Image() As System.Drawing.Image
        Get
            Return stPrivate.oImage
        End Get
        Set(ByVal value As System.Drawing.Image)
            Dim bImageChanged As Boolean
            ' Clearing the image disposes the gray copy. The cache is marked stale only if an
            ' image was set before, so assigning Nothing twice costs nothing.
            If value Is Nothing Then
                'OK
                If stPrivate.oImage IsNot Nothing Then
                    vOperations(CInt(EnumOperations.CreateImage)) = True
                End If
                If stPrivate.oImageGray IsNot Nothing Then stPrivate.oImageGray.Dispose()
                stPrivate.oImageGray = Nothing
                stPrivate.oImage = value
            Else
                'EQUALS SOSTITUISCE DI IMAGE
                If value.Equals(stPrivate.oImage) = False Then
                    ' Only a value that is not Equals to the current image leads to the gray copy
                    ' being rebuilt below. Assigning the same instance again skips both the
                    ' rebuild and the stale flag.
                    bImageChanged = True
                    vOperations(CInt(EnumOperations.CreateImage)) = True
                End If
                stPrivate.oImage = value
            End If

            If bImageChanged = True Then
                ' Luminance weights. Through the matrix below each output channel becomes 0.3·R +
                ' 0.59·G + 0.11·B of the source pixel, and alpha passes through unchanged. For
                ' example, pure red (255,0,0) turns into a gray of about 76.
                Const lR As Single = 0.3
                Const lG As Single = 0.59
                Const lB As Single = 0.11

                Dim bmMatrix As New ColorMatrix(New Single()() {New Single() {lR, lR, lR, 0, 0}, _
                                New Single() {lG, lG, lG, 0, 0}, _
                                New Single() {lB, lB, lB, 0, 0}, _
                                New Single() {0, 0, 0, 1, 0}, _
                                New Single() {0, 0, 0, 0, 1}})

                Dim ia As New ImageAttributes()
                ' Temporary target of the source size. The image is drawn into it through the
                ' colour matrix and then cloned, so this bitmap and g2 can be disposed right
                ' after.
                Dim bmpDest As New Bitmap(stPrivate.oImage.Width, stPrivate.oImage.Height)
                Dim g2 As Graphics = Graphics.FromImage(bmpDest)
                Dim rect As New System.Drawing.Rectangle(0, 0, stPrivate.oImage.Width, stPrivate.oImage.Height)
                Try
                    If stPrivate.oImageGray IsNot Nothing Then stPrivate.oImageGray.Dispose()
                    ia.SetColorMatrix(bmMatrix)
                    g2.DrawImage(stPrivate.oImage, rect, 0, 0, stPrivate.oImage.Width, stPrivate.oImage.Height, GraphicsUnit.Pixel, ia)
                    ' Cloning detaches oImageGray from bmpDest, which is disposed a few lines
                    ' below.
                    stPrivate.oImageGray = CType(bmpDest.Clone, Image)
                Catch ex As Exception
                End Try
                ia.Dispose()
                ia = Nothing
                bmMatrix = Nothing
                g2.Dispose()
                g2 = Nothing
                bmpDest.Dispose()
                bmpDest = Nothing
            End If

        End Set
    End Property

    Public Property _ImageDefault() As EnumImageDefault
        Get
            Return stPrivate.ImageDefault
        End Get
        Set(ByVal value As EnumImageDefault)
            ' Unlike most setters here, this one also invalidates, so the glyph appears without
            ' waiting for another repaint.
            If stPrivate.ImageDefault <> value Then
                stPrivate.ImageDefault = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
                Me.Invalidate()
            End If
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            ' Never Nothing: Mono's window creation takes the caption from Text.
            Return If(stPrivate.Text, "")
        End Get
        Set(ByVal value As String)
            ' String.Compare accepts Nothing on either side, so going from Nothing to an empty
            ' string also counts as a change. Refresh paints synchronously, and that paint
            ' rebuilds the cache with the new text.
            If String.Compare(stPrivate.Text, value) <> 0 Then
                stPrivate.Text = value
                Try
                    vOperations(CInt(EnumOperations.CreateImage)) = True
                Catch ex As Exception
                End Try
                Me.Refresh()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Hides the base property from the designer and from code completion. Me.FlatStyle inside this
    ''' class refers to this auto-property.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> Overloads Property FlatStyle As FlatStyle

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> Overloads Property TextImageRelation As TextImageRelation

    ''' <summary>
    ''' The triangle uses Width x Height pixels. Height + 1, plus 2 more, is taken from the bottom
    ''' of the text rectangle. With the default 8x4 the text area loses 7 px.
    ''' </summary>
    <Description("Menu context icon size")> _
    <DefaultValue(GetType(Size), "8, 4")> _
    Public Property _MenuContextIconSize() As Size
        Get
            Return stPrivate.MenuContextIconSize
        End Get
        Set(ByVal value As Size)
            If stPrivate.MenuContextIconSize.Equals(value) = False Then
                stPrivate.MenuContextIconSize = value
                vOperations(CInt(EnumOperations.CreateImage)) = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Raised from Click. bHandled is passed ByRef, and a handler that sets it to True stops the
    ''' ContextMenuStrip from opening.
    ''' </summary>
    Public Event _evOnClick(ByVal sender As Object, ByVal e As System.EventArgs, ByRef bHandled As Boolean)
    ''' <summary>
    ''' Sizes the cache and flag arrays and sets the defaults. The setter calls leave CreateImage
    ''' True, so the first Paint rebuilds again at the control's real size.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Upper bound taken from the same call that _Image_Create uses as its loop limit, so the
        ' loop and the arrays agree on the number of slots.
        ReDim vImage(CInt(_Enum_GetMax(GetType(EnumImages))))
        ReDim vRegion(CInt(_Enum_GetMax(GetType(EnumImages))))
        ReDim vOperations(CInt(_Enum_GetMax(GetType(EnumOperations))))

        ' Painting is done entirely in the Paint handler from cached bitmaps. Double buffering
        ' avoids flicker when Refresh is called on each state change.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        ' A bitmap must exist before _Image_Create at the end of New, because that method draws
        ' into stPrivate.oBmp.
        _BitmapResize()

        Me.BackColor = Color.Transparent
        Me.ForeColor = Color.White

        Me.FlatStyle = Windows.Forms.FlatStyle.Flat
        Me._BorderSize = 1
        Me._BorderSizeGotFocus = 2
        Me._BorderColor = Color.FromArgb(80, 80, 80)

        ' These values are written straight to stPrivate and skip the setters' change checks.
        ' _Image_Create below picks them up for the first image set.
        stPrivate.bMouseOverShow = True
        stPrivate.ForeColorShadow = Color.Transparent
        stPrivate.FillMode = LinearGradientMode.Vertical
        stPrivate.Color1 = Color.DarkGray
        stPrivate.Color2 = Color.Gray
        stPrivate.ColorMouseOver1 = Color.Empty
        stPrivate.ColorMouseOver2 = Color.Empty
        stPrivate.TextAlign = ContentAlignment.MiddleCenter
        stPrivate.MenuContextIconSize = New Size(8, 4)

        _Image_Create()
    End Sub

    ''' <summary>
    ''' Public way to force a full rebuild, for example after something the setters do not watch has
    ''' changed. Resetting lastImg also makes the next Paint reassign the region.
    ''' </summary>
    Public Sub _Refresh()
        Try
            stPrivate.lastImg = EnumImages.None
            vOperations(CInt(EnumOperations.CreateImage)) = True
        Catch ex As Exception
        End Try
        Try
            Me.Invalidate()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Replaces oBmp with a bitmap of the current size. A zero width or height makes the Bitmap
    ''' constructor throw, which is swallowed, so oBmp is then Nothing. This is why Paint skips the
    ''' rebuild for a zero size.
    ''' </summary>
    Private Sub _BitmapResize()
        Try
            If stPrivate.oBmp IsNot Nothing Then stPrivate.oBmp.Dispose()
        Catch ex As Exception
        End Try
        stPrivate.oBmp = Nothing
        Try
            stPrivate.oBmp = New Bitmap(Me.Width, Me.Height)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Flow: show a short pressed flash for an Enter click, raise _evOnClick, and, if nobody
    ''' handled it, open the attached ContextMenuStrip.
    ''' </summary>
    Private Sub CButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        Dim bHandled As Boolean
        Try
            ' GetAsyncKeyState is nonzero when Enter is down or was pressed since the last query,
            ' which marks a click made from the keyboard. Refresh paints the pressed look at once,
            ' and it is held for 100 ms by blocking the UI thread.
            ' user32 is missing outside Windows: the click is then taken as a mouse click.
            Dim bEnter As Boolean
            Try : bEnter = GetAsyncKeyState(Keys.Return) <> 0 : Catch : End Try
            If bEnter Then
                vOperations(CInt(EnumOperations.MouseDown)) = True
                Me.Refresh()
                Threading.Thread.Sleep(100)
                vOperations(CInt(EnumOperations.MouseDown)) = False
                Me.Refresh()
            End If

            ' bHandled starts False, so with no subscriber the menu opens whenever one is
            ' attached.
            RaiseEvent _evOnClick(sender, e, bHandled)
            If bHandled = False Then
                Try
                    ' Coordinates are relative to the button, so the menu opens at the left edge,
                    ' just below the bottom.
                    If Me.ContextMenuStrip IsNot Nothing Then Me.ContextMenuStrip.Show(Me, 0, Me.Height)
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The guard avoids a repaint when focus is reported again without being lost first.
    ''' </summary>
    Private Sub CButton_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        If vOperations(CInt(EnumOperations.GotFocus)) = False Then
            vOperations(CInt(EnumOperations.GotFocus)) = True
            Me.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' While Space is held the button shows its pressed look. The flag is cleared on KeyUp, and the
    ''' Click that Space produces does the rest.
    ''' </summary>
    Private Sub CButton_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Space
                If vOperations(CInt(EnumOperations.MouseDown)) = False Then
                    vOperations(CInt(EnumOperations.MouseDown)) = True
                    Me.Refresh()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Space release only clears the flag when it was set, so a release after the flag was cleared
    ''' elsewhere does not repaint.
    ''' </summary>
    Private Sub CButton_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Select Case e.KeyCode
            Case Keys.Space
                If vOperations(CInt(EnumOperations.MouseDown)) = True Then
                    vOperations(CInt(EnumOperations.MouseDown)) = False
                    Me.Refresh()
                End If
        End Select
    End Sub

    Private Sub CButton_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        If vOperations(CInt(EnumOperations.GotFocus)) = True Then
            vOperations(CInt(EnumOperations.GotFocus)) = False
            Me.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Only the left button gives the pressed look; right and middle clicks leave the flags as they
    ''' are.
    ''' </summary>
    Private Sub CButton_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Select Case e.Button
            Case System.Windows.Forms.MouseButtons.Left
                If vOperations(CInt(EnumOperations.MouseDown)) = False Then
                    vOperations(CInt(EnumOperations.MouseDown)) = True
                    Me.Refresh()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' MouseMove usually sets the hover flag first, so this handler mostly finds it set already.
    ''' The repaint is skipped when _MouseOver is off, because the image would not change.
    ''' </summary>
    Private Sub CButton_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseHover
        If vOperations(CInt(EnumOperations.MouseOver)) = False Then
            vOperations(CInt(EnumOperations.MouseOver)) = True
            If stPrivate.bMouseOverShow = True Then
                Me.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears hover only. MouseDown is left as it is, so leaving with the button held keeps the
    ''' pressed look until MouseUp.
    ''' </summary>
    Private Sub CButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        If vOperations(CInt(EnumOperations.MouseOver)) = True Then
            vOperations(CInt(EnumOperations.MouseOver)) = False
            If stPrivate.bMouseOverShow = True Then
                Me.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets hover on the first movement without waiting for MouseHover. It also sets MouseDown when
    ''' a move arrives with the left button held and the flag is clear. Both changes share a single
    ''' Refresh.
    ''' </summary>
    Private Sub CButton_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Dim bRefresh As Boolean
        If vOperations(CInt(EnumOperations.MouseOver)) = False Then
            vOperations(CInt(EnumOperations.MouseOver)) = True
            If stPrivate.bMouseOverShow = True Then bRefresh = True
        End If
        Select Case e.Button
            Case System.Windows.Forms.MouseButtons.Left
                If vOperations(CInt(EnumOperations.MouseDown)) = False Then
                    vOperations(CInt(EnumOperations.MouseDown)) = True
                    bRefresh = True
                End If
        End Select
        If bRefresh = True Then Me.Refresh()
    End Sub

    ''' <summary>
    ''' Clears the pressed flag whichever button was released.
    ''' </summary>
    Private Sub CButton_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If vOperations(CInt(EnumOperations.MouseDown)) = True Then
            vOperations(CInt(EnumOperations.MouseDown)) = False
            Me.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Only marks the cache stale. The repaint that follows the resize rebuilds the bitmap at the
    ''' new size and all state images.
    ''' </summary>
    Private Sub CButton_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            vOperations(CInt(EnumOperations.CreateImage)) = True
        Catch ex As Exception
        End Try
    End Sub

    'Crea l'immagine da visualizzare
    Private Sub CButton_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' First picks the state from the flags, then rebuilds the cache if it is stale, then makes
        ' sure the control's Region matches that state, and finally copies the cached bitmap.
        Dim iImg As EnumImages
        iImg = _Image_Show()
        ' The flag is cleared before the rebuild, so a rebuild that throws is not retried until
        ' something raises the flag again.
        If vOperations(CInt(EnumOperations.CreateImage)) = True Then
            vOperations(CInt(EnumOperations.CreateImage)) = False
            Try
                If Me.Width <> 0 AndAlso Me.Height <> 0 Then
                    ' The scratch bitmap is only reallocated when the size differs. After a
                    ' property change at the same size, the old bitmap is reused.
                    If stPrivate.oBmp IsNot Nothing AndAlso stPrivate.oBmp.Width = Me.Width AndAlso stPrivate.oBmp.Height = Me.Height Then
                        'niente
                    Else
                        _BitmapResize()
                    End If
                    ' Forces the region check below to assign the freshly built region, since the
                    ' old vRegion objects were just disposed and replaced.
                    stPrivate.lastImg = EnumImages.None
                    _Image_Create()
                End If
            Catch ex As Exception
            End Try
        End If
        'LA REGIONE SI PERDE FACILMENTE (ESCE E RIENTRA IN TAB PAGES)
        Try
            ' Assigning a clone keeps the vRegion entries owned by the cache, which _Image_Create
            ' disposes on the next rebuild. The old Region is disposed before it is replaced.
            If Me.Region Is Nothing OrElse stPrivate.lastImg <> iImg Then
                stPrivate.lastImg = iImg
                If Me.Region IsNot Nothing Then Me.Region.Dispose()
                Me.Region = vRegion(CInt(iImg)).Clone()
            End If
            ' Any exception here, such as a slot left Nothing, is swallowed, and that paint draws
            ' nothing.
            e.Graphics.DrawImage(vImage(CInt(iImg)), 0, 0)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Maps the flags to a cache index. Pressed, then focus, then hover decide the branch. Focus
    ''' counts only when _BorderSizeGotFocus &gt; 0, and hover only when _MouseOver is on. For
    ''' example, pressed and focused with a 2 px ring while hover is off gives GotFocusDownNormal. A
    ''' disabled control always maps to DisableNormal, so DisableDown is never returned here.
    ''' </summary>
    Private Function _Image_Show() As EnumImages
        Dim iImg As EnumImages
        ' AGGIORNAMENTO LO STATUS
        If Me.Enabled Then
            If vOperations(CInt(EnumOperations.MouseDown)) = True Then
                If vOperations(CInt(EnumOperations.GotFocus)) = True AndAlso _BorderSizeGotFocus > 0 Then
                    'MouseDown, Focus
                    If vOperations(CInt(EnumOperations.MouseOver)) = True AndAlso stPrivate.bMouseOverShow = True Then
                        'MouseDown, Focus, Mouseover
                        iImg = EnumImages.GotFocusDownNormalOver
                    Else
                        'MouseDown, Focus, Nomouseover
                        iImg = EnumImages.GotFocusDownNormal
                    End If
                Else
                    'MouseDown, No Focus
                    If vOperations(CInt(EnumOperations.MouseOver)) = True AndAlso stPrivate.bMouseOverShow = True Then
                        'MouseDown, No Focus, Mouseover
                        iImg = EnumImages.DownNormalOver
                    Else
                        'MouseDown, No Focus, Nomouseover
                        iImg = EnumImages.DownNormal
                    End If
                End If
            Else
                If vOperations(CInt(EnumOperations.GotFocus)) = True AndAlso _BorderSizeGotFocus > 0 Then
                    'No MouseDown, Focus
                    If vOperations(CInt(EnumOperations.MouseOver)) = True AndAlso stPrivate.bMouseOverShow = True Then
                        'No MouseDown, Focus, Mouseover
                        iImg = EnumImages.GotFocusNormalOver
                    Else
                        'No MouseDown, Focus, Nomouseover
                        iImg = EnumImages.GotFocusNormal
                    End If
                Else
                    'No MouseDown, No Focus
                    If vOperations(CInt(EnumOperations.MouseOver)) = True AndAlso stPrivate.bMouseOverShow = True Then
                        'No MouseDown, No Focus, Mouseover
                        iImg = EnumImages.NormalOver
                    Else
                        'No MouseDown, No Focus, Nomouseover
                        iImg = EnumImages.Normal
                    End If
                End If
            End If
        Else
            'Disabled
            iImg = EnumImages.DisableNormal
        End If
        Return iImg
    End Function

    ''' <summary>
    ''' Redraws every state into oBmp and stores a clone of the bitmap and of its outer shape per
    ''' slot. For each state: fill, then outline (except focus states), then picture or arrow, then
    ''' menu triangle, then text. The brushes, paths and regions are reused across passes and
    ''' disposed at the end.
    ''' </summary>
    Private Sub _Image_Create()
        Dim a As Integer
        Dim iTo As Integer
        Dim bValid As Boolean
            Dim c1Fill As Color
            Dim c2Fill As Color
            Dim c1FillOver As Color
            Dim c2FillOver As Color

        Dim g As Graphics = Nothing
        Dim gp As New GraphicsPath
        Dim gpInside As New GraphicsPath
        Dim r As System.Drawing.Region = Nothing
        Dim rInside As System.Drawing.Region = Nothing
        Dim cr As System.Drawing.Rectangle
        Dim lgb As LinearGradientBrush = Nothing
        Dim p As Pen = Nothing
        ' Text and shadow brushes are created once here and shared by all states. Colour changes
        ' therefore need a full rebuild, which the setters request.
        Dim sbFSShadow As New SolidBrush(_ForeColorShadow)
        Dim sbFS As New SolidBrush(Me.ForeColor)
        Dim sf As New StringFormat
        Dim iBottomSize As Integer
        Dim ptIcon(2) As Point
        Try
            ' All drawing in the loop goes through this Graphics. It is created from the current
            ' oBmp, so _BitmapResize must run before this method when the size changes.
            g = Graphics.FromImage(stPrivate.oBmp)
        Catch ex As Exception
        End Try
        Try
            ' Seed regions from empty paths, so that every case in the loop can Dispose r or
            ' rInside before replacing them.
            r = New Region(gp)
            rInside = New Region(gpInside)
        Catch ex As Exception
        End Try

        Select Case Me.TextAlign
            Case ContentAlignment.BottomCenter
                sf.LineAlignment = StringAlignment.Far
                sf.Alignment = StringAlignment.Center
            Case ContentAlignment.BottomLeft
                sf.LineAlignment = StringAlignment.Far
                sf.Alignment = StringAlignment.Near
            Case ContentAlignment.BottomRight
                sf.LineAlignment = StringAlignment.Far
                sf.Alignment = StringAlignment.Far
            Case ContentAlignment.MiddleCenter
                sf.LineAlignment = StringAlignment.Center
                sf.Alignment = StringAlignment.Center
            Case ContentAlignment.MiddleLeft
                sf.LineAlignment = StringAlignment.Center
                sf.Alignment = StringAlignment.Near
            Case ContentAlignment.MiddleRight
                sf.LineAlignment = StringAlignment.Center
                sf.Alignment = StringAlignment.Far
            Case ContentAlignment.TopCenter
                sf.LineAlignment = StringAlignment.Near
                sf.Alignment = StringAlignment.Center
            Case ContentAlignment.TopLeft
                sf.LineAlignment = StringAlignment.Near
                sf.Alignment = StringAlignment.Near
            Case ContentAlignment.TopRight
                sf.LineAlignment = StringAlignment.Near
                sf.Alignment = StringAlignment.Far
        End Select


        'LACOLORE' FILL'
        If _Color1.Equals(Nothing) = True OrElse _Color1.Equals(Color.Empty) = True Then
            ' Empty fill colours fall back to BackColor, and empty hover colours fall back to a
            ' lightened copy of the resolved fill colour.
            c1Fill = Me.BackColor
        Else
            c1Fill = _Color1
        End If
        If _Color2.Equals(Nothing) = True OrElse _Color2.Equals(Color.Empty) = True Then
            c2Fill = Me.BackColor
        Else
            c2Fill = _Color2
        End If
        If _ColorMouseOver1.Equals(Nothing) = True OrElse _ColorMouseOver1.Equals(Color.Empty) = True Then
            c1FillOver = ControlPaint.Light(c1Fill)
        Else
            c1FillOver = _ColorMouseOver1
        End If
        If _ColorMouseOver2.Equals(Nothing) = True OrElse _ColorMouseOver2.Equals(Color.Empty) = True Then
            c2FillOver = ControlPaint.Light(c2Fill)
        Else
            c2FillOver = _ColorMouseOver2
        End If

        ' Antialiasing smooths both the rounded edges and the text. Because of it, edge pixels are
        ' partly transparent over the cleared background.
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias

        ' Runs over every enum value, including None, which matches no case. None thus stays
        ' unrendered and its slot is left Nothing.
        iTo = CInt(_Enum_GetMax(GetType(EnumImages)))
        For a = 0 To iTo
            bValid = False
            ' cr is reset on each pass because the focus cases shrink it in place, and the text
            ' and menu steps replace it.
            cr = New Rectangle(0, 0, Me.Width, Me.Height)
            'PULISCE LO SFONDO
            g.Clear(Color.Transparent)

            Select Case CType(a, EnumImages)
                Case EnumImages.Normal
                    bValid = True
                    gp.Dispose()
                    gp = New GraphicsPath
                    ' Normal state: rounded shape over the whole control, filled with Color1 to
                    ' Color2 in the FillMode direction.
                    RegionRoundRect(gp, cr.Left, cr.Top, cr.Width, cr.Height, _RoundedCorner)
                    r.Dispose()
                    r = New Region(gp)
                    If lgb IsNot Nothing Then lgb.Dispose()
                    lgb = New LinearGradientBrush(cr, c1Fill, c2Fill, _FillMode)
                    g.FillRegion(lgb, r)
                Case EnumImages.NormalOver
                    bValid = True
                    gp.Dispose()
                    gp = New GraphicsPath
                    RegionRoundRect(gp, cr.Left, cr.Top, cr.Width, cr.Height, _RoundedCorner)
                    r.Dispose()
                    r = New Region(gp)
                    ' NormalOver comes right after Normal in the loop, so lgb already holds a
                    ' brush here. The other Dispose calls without a Nothing check rely on the same
                    ' order.
                    lgb.Dispose()
                    lgb = New LinearGradientBrush(cr, c1FillOver, c2FillOver, _FillMode)
                    g.FillRegion(lgb, r)
                Case EnumImages.DownNormal
                    bValid = True
                    gp.Dispose()
                    gp = New GraphicsPath
                    RegionRoundRect(gp, cr.Left, cr.Top, cr.Width, cr.Height, _RoundedCorner)
                    r.Dispose()
                    r = New Region(gp)
                    If lgb IsNot Nothing Then lgb.Dispose()
                    ' Pressed states use the same colours with start and end swapped, which
                    ' reverses the gradient.
                    lgb = New LinearGradientBrush(cr, c2Fill, c1Fill, _FillMode)
                    g.FillRegion(lgb, r)
                Case EnumImages.DownNormalOver
                    bValid = True
                    gp.Dispose()
                    gp = New GraphicsPath
                    RegionRoundRect(gp, cr.Left, cr.Top, cr.Width, cr.Height, _RoundedCorner)
                    r.Dispose()
                    r = New Region(gp)
                    lgb.Dispose()
                    lgb = New LinearGradientBrush(cr, c2FillOver, c1FillOver, _FillMode)
                    g.FillRegion(lgb, r)
                Case EnumImages.GotFocusNormal
                    ' With a zero focus width, bValid stays False, and this slot is left empty
                    ' after the loop.
                    If _BorderSizeGotFocus > 0 Then
                        'INSIDE
                        bValid = True
                        gpInside.Dispose()
                        gpInside = New GraphicsPath
                        ' Inner shape inset by the focus width on every side. For example, on a
                        ' 100x30 button with a 2 px ring it covers (2,2) to (98,28), that is
                        ' 96x26.
                        RegionRoundRect(gpInside, cr.Left + _BorderSizeGotFocus, cr.Top + _BorderSizeGotFocus, cr.Width - (_BorderSizeGotFocus * 2), cr.Height - (_BorderSizeGotFocus * 2), _RoundedCorner)
                        rInside.Dispose()
                        rInside = New Region(gpInside)
                        'BORDER
                        gp.Dispose()
                        gp = New GraphicsPath
                        RegionRoundRect(gp, cr.Left, cr.Top, cr.Width, cr.Height, _RoundedCorner)
                        r.Dispose()
                        r = New Region(gp)
                        If lgb IsNot Nothing Then lgb.Dispose()
                        ' The whole shape is first filled with darkened colours. The inner fill
                        ' below then covers all of it except a ring BorderSizeGotFocus px wide,
                        ' which serves as the focus border.
                        lgb = New LinearGradientBrush(cr, ControlPaint.Dark(c1Fill), ControlPaint.Dark(c2Fill), _FillMode)
                        g.FillRegion(lgb, r)
                        'INSIDE
                        cr.X += _BorderSizeGotFocus
                        cr.Y += _BorderSizeGotFocus
                        cr.Width -= (_BorderSizeGotFocus * 2)
                        cr.Height -= (_BorderSizeGotFocus * 2)
                        lgb.Dispose()
                        lgb = New LinearGradientBrush(cr, c1Fill, c2Fill, _FillMode)
                        g.FillRegion(lgb, rInside)
                    End If
                Case EnumImages.GotFocusNormalOver
                    If _BorderSizeGotFocus > 0 Then
                        'INSIDE
                        bValid = True
                        gpInside.Dispose()
                        gpInside = New GraphicsPath
                        RegionRoundRect(gpInside, cr.Left + _BorderSizeGotFocus, cr.Top + _BorderSizeGotFocus, cr.Width - (_BorderSizeGotFocus * 2), cr.Height - (_BorderSizeGotFocus * 2), _RoundedCorner)
                        rInside.Dispose()
                        rInside = New Region(gpInside) ' FA DA CONTORNO
                        'BORDER
                        gp.Dispose()
                        gp = New GraphicsPath
                        RegionRoundRect(gp, cr.Left, cr.Top, cr.Width, cr.Height, _RoundedCorner)
                        r.Dispose()
                        r = New Region(gp)
                        lgb.Dispose()
                        ' Same ring construction as GotFocusNormal, using the hover colours for
                        ' both the ring and the inner fill.
                        lgb = New LinearGradientBrush(cr, ControlPaint.Dark(c1FillOver), ControlPaint.Dark(c2FillOver), _FillMode)
                        g.FillRegion(lgb, r) ' DISEGNA TUTTO IL PULSANTE BORDOISINCLUSO
                        'INSIDE
                        cr.X += _BorderSizeGotFocus
                        cr.Y += _BorderSizeGotFocus
                        cr.Width -= (_BorderSizeGotFocus * 2)
                        cr.Height -= (_BorderSizeGotFocus * 2)
                        lgb.Dispose()
                        lgb = New LinearGradientBrush(cr, c1FillOver, c2FillOver, _FillMode)
                        g.FillRegion(lgb, rInside)
                    End If
                Case EnumImages.GotFocusDownNormal
                    If _BorderSizeGotFocus > 0 Then
                        'INSIDE
                        bValid = True
                        gpInside.Dispose()
                        gpInside = New GraphicsPath
                        RegionRoundRect(gpInside, cr.Left + _BorderSizeGotFocus, cr.Top + _BorderSizeGotFocus, cr.Width - (_BorderSizeGotFocus * 2), cr.Height - (_BorderSizeGotFocus * 2), _RoundedCorner)
                        rInside.Dispose()
                        rInside = New Region(gpInside)
                        'BORDER
                        gp.Dispose()
                        gp = New GraphicsPath
                        RegionRoundRect(gp, cr.Left, cr.Top, cr.Width, cr.Height, _RoundedCorner)
                        r.Dispose()
                        r = New Region(gp)
                        If lgb IsNot Nothing Then lgb.Dispose()
                        ' Pressed focus state: the ring and the inner fill both use the swapped
                        ' colour order.
                        lgb = New LinearGradientBrush(cr, ControlPaint.Dark(c2Fill), ControlPaint.Dark(c1Fill), _FillMode)
                        g.FillRegion(lgb, r)
                        'INSIDE
                        cr.X += _BorderSizeGotFocus
                        cr.Y += _BorderSizeGotFocus
                        cr.Width -= (_BorderSizeGotFocus * 2)
                        cr.Height -= (_BorderSizeGotFocus * 2)
                        lgb.Dispose()
                        lgb = New LinearGradientBrush(cr, c2Fill, c1Fill, _FillMode)
                        g.FillRegion(lgb, rInside)
                    End If
                Case EnumImages.GotFocusDownNormalOver
                    If _BorderSizeGotFocus > 0 Then
                        'INSIDE
                        bValid = True
                        gpInside.Dispose()
                        gpInside = New GraphicsPath
                        RegionRoundRect(gpInside, cr.Left + _BorderSizeGotFocus, cr.Top + _BorderSizeGotFocus, cr.Width - (_BorderSizeGotFocus * 2), cr.Height - (_BorderSizeGotFocus * 2), _RoundedCorner)
                        rInside.Dispose()
                        rInside = New Region(gpInside)
                        'BORDER
                        gp.Dispose()
                        gp = New GraphicsPath
                        RegionRoundRect(gp, cr.Left, cr.Top, cr.Width, cr.Height, _RoundedCorner)
                        r.Dispose()
                        r = New Region(gp)
                        lgb.Dispose()
                        ' Pressed, focused and hovered: swapped hover colours, darkened for the
                        ' ring.
                        lgb = New LinearGradientBrush(cr, ControlPaint.Dark(c2FillOver), ControlPaint.Dark(c1FillOver), _FillMode)
                        g.FillRegion(lgb, r)
                        'INSIDE
                        cr.X += _BorderSizeGotFocus
                        cr.Y += _BorderSizeGotFocus
                        cr.Width -= (_BorderSizeGotFocus * 2)
                        cr.Height -= (_BorderSizeGotFocus * 2)
                        lgb.Dispose()
                        lgb = New LinearGradientBrush(cr, c2FillOver, c1FillOver, _FillMode)
                        g.FillRegion(lgb, rInside)
                    End If
                ' Disabled fill uses fixed LightGray to Gray and ignores the colour properties.
                Case EnumImages.DisableNormal
                    bValid = True
                    gp.Dispose()
                    gp = New GraphicsPath
                    RegionRoundRect(gp, cr.Left, cr.Top, cr.Width, cr.Height, _RoundedCorner)
                    r.Dispose()
                    r = New Region(gp)
                    If lgb IsNot Nothing Then lgb.Dispose()
                    lgb = New LinearGradientBrush(cr, Color.LightGray, Color.Gray, _FillMode)
                    g.FillRegion(lgb, r)
                ' Rendered and cached, although _Image_Show only ever selects DisableNormal for a
                ' disabled control.
                Case EnumImages.DisableDown
                    bValid = True
                    gp.Dispose()
                    gp = New GraphicsPath
                    RegionRoundRect(gp, cr.Left, cr.Top, cr.Width, cr.Height, _RoundedCorner)
                    r.Dispose()
                    r = New Region(gp)
                    If lgb IsNot Nothing Then lgb.Dispose()
                    lgb = New LinearGradientBrush(cr, Color.Gray, Color.LightGray, _FillMode)
                    g.FillRegion(lgb, r)
            End Select
            ' Only rendered states get outline, picture, triangle and text. The other slots are
            ' cleared further down.
            If bValid = True Then

                ' Focus states skip the pen outline, because their darker ring already forms the
                ' border.
                If _BorderSize > 0 Then
                    Select Case CType(a, EnumImages)
                        Case EnumImages.GotFocusDownNormal, EnumImages.GotFocusDownNormalOver, _
                        EnumImages.GotFocusNormal, EnumImages.GotFocusNormalOver
                        Case Else
                            '---------------------------------------------------------------------
                            'BORDER
                            gp.Dispose()
                            gp = New GraphicsPath
                            ' Width - 1 and Height - 1 keep the right and bottom strokes of the
                            ' outline inside the bitmap, which is exactly Width x Height pixels.
                            RegionRoundRect(gp, cr.Left, cr.Top, cr.Width - 1, cr.Height - 1, _RoundedCorner)
                            If p IsNot Nothing Then p.Dispose()
                            Select Case CType(a, EnumImages)
                                Case EnumImages.DisableDown
                                    ' Disabled states use a fixed dark gray outline of the same
                                    ' width in place of _BorderColor.
                                    p = New Pen(Color.FromArgb(80, 80, 80), _BorderSize)
                                Case EnumImages.DisableNormal
                                    p = New Pen(Color.FromArgb(80, 80, 80), _BorderSize)
                                Case EnumImages.DownNormal, EnumImages.DownNormalOver, _
                                EnumImages.GotFocusDownNormal, EnumImages.GotFocusDownNormalOver
                                    p = New Pen(_BorderColor, _BorderSize)
                                Case Else
                                    p = New Pen(_BorderColor, _BorderSize)
                            End Select
                            g.DrawPath(p, gp)
                            '---------------------------------------------------------------------
                    End Select
                End If

                ' The arrow glyph takes precedence over the picture. The picture is drawn only
                ' when no glyph is selected and an image is set.
                Select Case _ImageDefault
                    Case EnumImageDefault.None
                        If stPrivate.oImage IsNot Nothing Then
                            _DrawImage(g, CType(a, EnumImages))
                        End If
                    Case Else
                        ' The glyph is drawn at the same place in every state, without the pressed
                        ' offset that text and picture get.
                        _DrawImageDefault(g, CType(_ImageDefault, EnumImages))
                End Select

                'Disegnare il contextmenu
                iBottomSize = 0
                ' The down-pointing triangle is drawn centred near the bottom edge only when a
                ' ContextMenuStrip is attached. Its height also reserves space under the text.
                If Me.ContextMenuStrip IsNot Nothing Then
                    iBottomSize = stPrivate.MenuContextIconSize.Height + 1
                    Try

                        With ptIcon(0)
                            ' With a 100x30 button, 1 px border, margin 3 and the default 8x4
                            ' icon: X = (100 - 1 - 3 - 10) / 2 = 43, Y = 30 - 1 - 3 - 5 = 21.
                            ' Pressed states move it 2 px right and 1 px down, to (45,22).
                            .X = CInt(Math.Round((Me.Width - _BorderSize - Me.Margin.Right - (stPrivate.MenuContextIconSize.Width + 2)) / 2))
                            .Y = Me.Height - _BorderSize - Me.Margin.Bottom - (iBottomSize)
                            Select Case CType(a, EnumImages)
                                Case EnumImages.DownNormal, EnumImages.DownNormalOver, _
                                EnumImages.GotFocusDownNormal, EnumImages.GotFocusDownNormalOver, _
                                EnumImages.DisableDown
                                    .X += 2
                                    .Y += 1
                            End Select
                        End With
                        With ptIcon(1)
                            .X = ptIcon(0).X + stPrivate.MenuContextIconSize.Width
                            .Y = ptIcon(0).Y
                        End With
                        With ptIcon(2)
                            ' Tip point. Continuing the example, the points are (43,21), (51,21)
                            ' and (47,25), a triangle 8 wide and 4 high.
                            .X = CInt(Math.Round(ptIcon(0).X + stPrivate.MenuContextIconSize.Width / 2))
                            .Y = ptIcon(0).Y + stPrivate.MenuContextIconSize.Height
                        End With
                        ' Disabled states draw the triangle in DimGray; the others use the text
                        ' colour brush.
                        Select Case CType(a, EnumImages)
                            Case EnumImages.DisableNormal, EnumImages.DisableDown
                                g.FillPolygon(Brushes.DimGray, ptIcon)
                            Case Else
                                g.FillPolygon(sbFS, ptIcon)
                        End Select

                    Catch ex As Exception
                    End Try
                    ' For the default 8x4 icon the reserved band is 4 + 1 + 2 = 7 px, removed from
                    ' the bottom of the text rectangle.
                    iBottomSize += 2 ' margine + 2
                End If

                If String.IsNullOrEmpty(Me.Text) = False Then
                    Try
                        ' Text area inside border and margin, minus the triangle band. For a
                        ' 100x30 button with a 1 px border, margin 3 and a menu attached, this
                        ' gives (4,4) with size 92x15.
                        cr = New Rectangle(_BorderSize + Me.Margin.Left, _BorderSize + Me.Margin.Top, _
                                            Me.Width - (_BorderSize * 2) - Me.Margin.Left - Me.Margin.Right, _
                                            Me.Height - (_BorderSize * 2) - Me.Margin.Top - Me.Margin.Bottom - (iBottomSize))
                        Select Case CType(a, EnumImages)
                            Case EnumImages.DownNormal, EnumImages.DownNormalOver, _
                            EnumImages.GotFocusDownNormal, EnumImages.GotFocusDownNormalOver, _
                            EnumImages.DisableDown
                                ' Pressed states shift the text iOffsetDown px right and down.
                                cr.Offset(iOffsetDown, iOffsetDown)
                        End Select
                        ' The shadow is drawn first, 1 px down-right, so the main text covers it.
                        ' In disabled states the shadow is Silver whatever the shadow colour is.
                        If stPrivate.ForeColorShadow <> Color.Transparent Then
                            cr.Offset(1, 1)
                            Select Case CType(a, EnumImages)
                                Case EnumImages.DisableDown, EnumImages.DisableNormal
                                    g.DrawString(Me.Text, Me.Font, Brushes.Silver, cr, sf)
                                Case Else
                                    g.DrawString(Me.Text, Me.Font, sbFSShadow, cr, sf)
                            End Select
                            ' Restores the rectangle, so the main text is drawn at the unshadowed
                            ' position.
                            cr.Offset(-1, -1)
                        End If
                        Select Case CType(a, EnumImages)
                            Case EnumImages.DisableDown, EnumImages.DisableNormal
                                g.DrawString(Me.Text, Me.Font, Brushes.DimGray, cr, sf)
                            Case Else
                                g.DrawString(Me.Text, Me.Font, sbFS, cr, sf)
                        End Select
                    Catch ex As Exception
                    End Try
                End If

            End If

            'CANCELLA L'IMMAGINE
            If vImage(a) IsNot Nothing Then vImage(a).Dispose()
            ' Old content is released for every index, including states not rendered on this pass,
            ' so a zero focus width leaves those slots Nothing.
            vImage(a) = Nothing
            If vRegion(a) IsNot Nothing Then vRegion(a).Dispose()
            vRegion(a) = Nothing
            'NUOVA IMMAGINE
            If bValid = True Then
                ' oBmp is cleared and reused on the next pass, so each state keeps its own clone.
                ' For focus states r is the outer shape, so the region covers the ring as well.
                vImage(a) = CType(stPrivate.oBmp.Clone(), Image)
                vRegion(a) = r.Clone()
            End If

        Next
        ' Releases the shared drawing objects once all states are cached. Only vImage, vRegion and
        ' oBmp survive the call.
        ptIcon = Nothing
        sbFS.Dispose()
        sbFSShadow.Dispose()
        sf.Dispose()
        rInside.Dispose()
        gpInside.Dispose()
        If p IsNot Nothing Then p.Dispose()
        lgb.Dispose()
        r.Dispose()
        gp.Dispose()
        g.Dispose()

        sf = Nothing
        sbFS = Nothing
        sbFSShadow = Nothing
        lgb = Nothing
        r = Nothing
        gp = Nothing
        g = Nothing
    End Sub

    ''' <summary>
    ''' Draws a 2 px round-capped chevron in ForeColor, sized from the shorter side of the button.
    ''' Left and right use one path that opens to the right; up and down use one path that opens
    ''' upward. A matrix rotates and centres the path.
    ''' </summary>
    Private Sub _DrawImageDefault(ByRef g As Graphics, ByVal iImg As EnumImages)
        Using oPen As New Pen(ForeColor, 2)
            oPen.EndCap = LineCap.Round
            oPen.StartCap = LineCap.Round
            oPen.LineJoin = LineJoin.Round
            Dim iImagePathDef As New Drawing2D.GraphicsPath
            Dim iImagePathDef_() As Point
            Dim newMatrix As New System.Drawing.Drawing2D.Matrix
            Dim iImageSizeDef As Size
            Dim iImagePosDef As Integer
            Select Case _ImageDefault
                Case EnumImageDefault.Arrow_Left, EnumImageDefault.Arrow_Right
                    ' For a 100x40 button the shorter side is 40, giving a glyph 14 wide and 12
                    ' high. The path (14,0), (0,12), (14,24) points left and is 24 px tall.
                    iImageSizeDef.Width = CInt(Math.Round((Math.Min(Me.Width, Me.Height)) * 0.35))
                    iImageSizeDef.Height = CInt(Math.Round((Math.Min(Me.Width, Me.Height)) * 0.3))
                    iImagePathDef_ = New Point() {New Point(iImageSizeDef.Width, 0), _
                        New Point(0, iImageSizeDef.Height), _
                        New Point(iImageSizeDef.Width, iImageSizeDef.Height * 2)}
                    iImagePathDef.AddLines(iImagePathDef_)
                Case EnumImageDefault.Arrow_Up, EnumImageDefault.Arrow_Down
                    iImageSizeDef.Height = CInt(Math.Round((Math.Min(Me.Width, Me.Height)) * 0.35))
                    ' Here the sizes are swapped. For the shorter side 40, the path (0,0),
                    ' (12,14), (24,0) is a V pointing down, 24 wide and 14 tall.
                    iImageSizeDef.Width = CInt(Math.Round((Math.Min(Me.Width, Me.Height)) * 0.3))
                    iImagePathDef_ = New Point() {New Point(0, 0), _
                        New Point(iImageSizeDef.Width, iImageSizeDef.Height), _
                        New Point(iImageSizeDef.Width * 2, 0)}
                    iImagePathDef.AddLines(iImagePathDef_)
            End Select

            Select Case _ImageDefault
                Case EnumImageDefault.Arrow_Left
                    ' Centres the 14 px wide left chevron. On a 100x40 button it is shifted by
                    ' (43, 8), spanning x 43 to 57 and y 8 to 32.
                    iImagePosDef = CInt(Math.Round((Me.Width - iImageSizeDef.Width) / 2))
                    newMatrix.Translate(iImagePosDef, CSng((Me.Height - (iImageSizeDef.Height * 2)) / 2))
                Case EnumImageDefault.Arrow_Right
                    iImagePosDef = CInt(Math.Round((Me.Width - iImageSizeDef.Width) / 2))
                    ' Rotating 180° about the centre of the path's bounds flips the chevron to
                    ' point right within the same box. The appended translate then moves it like
                    ' the left arrow.
                    newMatrix.RotateAt(180, New PointF(iImagePathDef.GetBounds().Width / 2, iImagePathDef.GetBounds().Height / 2))
                    newMatrix.Translate(iImagePosDef, CSng((Me.Height - (iImageSizeDef.Height * 2)) / 2), Drawing2D.MatrixOrder.Append)
                Case EnumImageDefault.Arrow_Up
                    iImagePosDef = CInt(Math.Round((Me.Height - iImageSizeDef.Height) / 2))
                    ' The same 180° rotation turns the downward V into an upward one before it is
                    ' centred.
                    newMatrix.RotateAt(180, New PointF(iImagePathDef.GetBounds().Width / 2, iImagePathDef.GetBounds().Height / 2))
                    newMatrix.Translate(CSng((Me.Width - (iImageSizeDef.Width * 2)) / 2), iImagePosDef, Drawing2D.MatrixOrder.Append)
                Case EnumImageDefault.Arrow_Down
                    iImagePosDef = CInt(Math.Round((Me.Height - iImageSizeDef.Height) / 2))
                    ' The down arrow needs only the translate. On a 100x40 button that is (38,
                    ' 13), centring the 24x14 V.
                    newMatrix.Translate(CSng((Me.Width - (iImageSizeDef.Width * 2)) / 2), iImagePosDef, Drawing2D.MatrixOrder.Append)
            End Select


            ' The matrix is applied to the path coordinates, so the Graphics transform used for
            ' the rest of the image is left as it is.
            iImagePathDef.Transform(newMatrix)
            g.DrawPath(oPen, iImagePathDef)

            Erase iImagePathDef_
            newMatrix.Dispose()
            iImagePathDef.Dispose()

        End Using
    End Sub

    ''' <summary>
    ''' Draws the picture scaled down, never up, to fit inside border, margin and, in focus states,
    ''' the focus ring. It is placed by ImageAlign, shifted in pressed states, and swapped for the
    ''' gray copy in disabled states.
    ''' </summary>
    Private Sub _DrawImage(ByRef g As Graphics, ByVal iImg As EnumImages)
        Try
            If Image.Equals(Nothing) = False Then
                Dim x As Integer
                Dim y As Integer
                ' The focus ring only shrinks the box used for scaling. The alignment below
                ' offsets by _BorderSize and the margins alone.
                Dim iBorderSizeFocus As Integer = _BorderSize
                Dim iWidth As Integer
                Dim iHeight As Integer
                Select Case iImg
                    Case EnumImages.GotFocusDownNormal, EnumImages.GotFocusDownNormalOver, EnumImages.GotFocusNormal, EnumImages.GotFocusNormalOver
                        iBorderSizeFocus += _BorderSizeGotFocus
                End Select
                x = iBorderSizeFocus
                y = iBorderSizeFocus
                iWidth = Me.Width - (iBorderSizeFocus * 2) - Me.Margin.Left - Me.Margin.Right
                iHeight = Me.Height - (iBorderSizeFocus * 2) - Me.Margin.Top - Me.Margin.Bottom

                ' Scale factors for width and height; the smaller one wins and is capped at 1. For
                ' example, a 64x64 picture in a 92x32 box gives 1.4375 and 0.5, so it is drawn at
                ' 32x32.
                Dim iff As Single = CSng(iWidth) / CSng(Image.Width)
                Dim iff2 As Single = CSng(iHeight) / CSng(Image.Height)

                Dim iff3 As Single = CSng(Math.Min(1.0, (Math.Min(iff2, iff))))
                iWidth = CInt(Image.Width * iff3)
                iHeight = CInt(Image.Height * iff3)

                Select Case Me.ImageAlign
                    Case ContentAlignment.BottomCenter, ContentAlignment.MiddleCenter, ContentAlignment.TopCenter
                        ' Horizontal centring inside border and margins. For a 100x40 button with
                        ' a 1 px border, margin 3 and a 32 px wide picture, x = 4 + (100 - 2 - 32
                        ' - 6) / 2 = 34.
                        x = CInt(Math.Round(Me._BorderSize + Me.Margin.Left + ((Me.Width - (Me._BorderSize * 2) - iWidth - Me.Margin.Left - Me.Margin.Right) / 2)))
                    Case ContentAlignment.BottomLeft, ContentAlignment.MiddleLeft, ContentAlignment.TopLeft
                        x = Me._BorderSize + Me.Margin.Left
                    Case ContentAlignment.BottomRight, ContentAlignment.MiddleRight, ContentAlignment.TopRight
                        x = Me.Width - Me._BorderSize - iWidth - Me.Margin.Right
                End Select
                Select Case Me.ImageAlign
                    Case ContentAlignment.BottomCenter, ContentAlignment.BottomLeft, ContentAlignment.BottomRight
                        y = Me.Height - Me._BorderSize - iHeight - Me.Margin.Bottom
                    Case ContentAlignment.MiddleCenter, ContentAlignment.MiddleLeft, ContentAlignment.MiddleRight
                        ' Vertical centring, same formula. With height 40 and a 32 px tall
                        ' picture, y = 4 + (40 - 2 - 32 - 6) / 2 = 4.
                        y = CInt(Math.Round(Me._BorderSize + Me.Margin.Top + ((Me.Height - (Me._BorderSize * 2) - iHeight - Me.Margin.Top - Me.Margin.Bottom) / 2)))
                    Case ContentAlignment.TopCenter, ContentAlignment.TopLeft, ContentAlignment.TopRight
                        y = Me._BorderSize + Me.Margin.Top
                End Select

                Select Case iImg
                    Case EnumImages.DownNormal, EnumImages.DownNormalOver, _
                         EnumImages.GotFocusDownNormal, EnumImages.GotFocusDownNormalOver, EnumImages.DisableDown
                        ' Pressed states shift the image iOffsetDown px, like the text.
                        x += iOffsetDown
                        y += iOffsetDown
                End Select
                ' Disabled states draw the grayscale copy made in the Image setter, at the same
                ' size and position.
                Select Case iImg
                    Case EnumImages.DisableDown, EnumImages.DisableNormal
                        g.DrawImage(stPrivate.oImageGray, x, y, iWidth, iHeight)
                    Case Else
                        g.DrawImage(Image, x, y, iWidth, iHeight)
                End Select

            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds a closed rounded-rectangle figure to gp. Within one figure GDI+ joins the end of each
    ''' line or arc to the start of the next. For example, with width 100 and radius 5, the top line
    ''' ends at x 90 and the arc starts at x 95, and the gap between them is joined by a straight
    ''' segment.
    ''' </summary>
    Private Sub RegionRoundRect(ByVal gp As GraphicsPath, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal radius As Single)
        gp.StartFigure()
        ' A radius that is too large for the box is reduced to half the shorter side, and a full
        ' 360° ellipse of that diameter is drawn from (x, y). The shape is then a circle at the
        ' top-left rather than a pill across the whole width.
        If radius * 2 >= width OrElse radius * 2 >= height Then
            radius = Math.Min((width / 2), (height / 2))
            gp.AddArc(x, y, radius * 2, radius * 2, 0, 360)
        Else
            ' A radius of 0 gives four straight sides with square corners.
            If radius = 0 Then
                gp.AddLine(x, y, x + width, y)
                gp.AddLine(x + width, y, x + width, y + height)
                gp.AddLine(x + width, y + height, x, y + height)
                gp.AddLine(x, y + height, x, y)
            Else
                gp.AddLine(x + radius, y, x + width - (radius * 2), y)
                ' Arc boxes are 2·radius square. 270 to 360 traces the top-right corner, clockwise
                ' like the rest of the figure.
                gp.AddArc(x + width - (radius * 2), y, radius * 2, radius * 2, 270, 90) 'Top-right
                gp.AddLine(x + width, y + radius, x + width, y + height - (radius * 2))
                gp.AddArc(x + width - (radius * 2), y + height - (radius * 2), radius * 2, radius * 2, 0, 90) 'Bottom-right
                gp.AddLine(x + width - (radius * 2), y + height, x + radius, y + height)
                gp.AddArc(x, y + height - (radius * 2), radius * 2, radius * 2, 90, 90) 'Bottom-left
                gp.AddLine(x, y + height - (radius * 2), x, y + radius)
                gp.AddArc(x, y, radius * 2, radius * 2, 180, 90) 'Top-left
            End If
        End If
        ' Closing the figure joins the end of the last segment back to the start of the top edge.
        gp.CloseFigure()
    End Sub

    ''' <summary>
    ''' A font change alters the text layout in every state, so the cache is marked stale and
    ''' repainted right away.
    ''' </summary>
    Private Sub CButton_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FontChanged
        Try
            vOperations(CInt(EnumOperations.CreateImage)) = True
        Catch ex As Exception
        End Try
        Me.Refresh()
    End Sub

End Class
End Namespace
