' Draws a panel whose surface is a pre-rendered gradient fill with an optional rounded outline,
' border and scaled background image, and clips the control's window shape to that outline.
' Property setters only record changes in a dirty flag. The Paint handler checks that flag,
' rebuilds the shared work bitmap if the size changed, and calls _Image_Create. That method
' renders one bitmap and one Region per EnumImages state into vImage and vRegion. Each paint then
' picks the Normal or DisableNormal entry from Enabled, applies its Region when the state changed,
' and copies the cached bitmap to the screen.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Design

Imports WelsaLio_GP._Misc.modMiscellaneous

Public Class CPanel
    Inherits Panel

#Region "Panel"
#Region "Private"
    ''' <summary>
    ''' Indexes vImage and vRegion. None is never rendered, and in lastImg it marks that no region
    ''' has been applied yet.
    ''' </summary>
    Private Enum EnumImages
        None = 0
        Normal
        DisableNormal
    End Enum
    ''' <summary>
    ''' Indexes vOperations. CreateImage is the dirty flag that makes the next Paint rebuild every
    ''' cached image and region.
    ''' </summary>
    Private Enum EnumOperations
        CreateImage = 0
    End Enum
    ''' <summary>
    ''' Backing store for every appearance property, plus the work bitmap that each state is drawn
    ''' into before being cloned.
    ''' </summary>
    Private Structure S_Private
        Dim FillMode As LinearGradientMode
        Dim RoundedCorner As Integer
        Dim Color1 As Color
        Dim Color2 As Color

        Dim BorderSize As Integer
        Dim BorderColor As Color
        Dim BackColor As Color

        Dim oImage As Image
        ''' <summary>
        ''' Grayscale copy of oImage, owned and disposed by this class and drawn for the disabled
        ''' state.
        ''' </summary>
        Dim oImageGray As Image
        Dim ImageAlign As ContentAlignment

        ''' <summary>
        ''' Sized to the control and reused for every state, so each finished state must be cloned
        ''' out before the next pass clears it.
        ''' </summary>
        Dim oBmp As Bitmap

        ''' <summary>
        ''' The state whose region is currently assigned to the control's Region; Paint compares
        ''' against it to avoid reassigning on every paint.
        ''' </summary>
        Dim lastImg As EnumImages
    End Structure
    ''' <summary>
    ''' One rendered bitmap and one clip region per EnumImages value; the None entries stay Nothing
    ''' after _Image_Create.
    ''' </summary>
    Private vImage() As Image
    Private vRegion() As Region

    Private vOperations() As Boolean

    Private stPrivate As S_Private
#End Region
    <Description("Mode to fill panel"), DefaultValue(GetType(LinearGradientMode), "LinearGradientMode.Vertical")> _
    Public Property _FillMode() As LinearGradientMode
        Get
            Return stPrivate.FillMode
        End Get
        Set(ByVal Value As LinearGradientMode)
            ' Like the other setters, this only sets the dirty flag and does not invalidate, so
            ' the change shows on the next paint caused by a resize, _Refresh or other
            ' invalidation.
            If stPrivate.FillMode <> Value Then
                stPrivate.FillMode = Value
                vOperations(EnumOperations.CreateImage) = True
            End If
        End Set
    End Property

    <Description("Dimension of rounded corner (0 no rounded corner)"), DefaultValue(0)> _
    Public Property _RoundedCorner() As Integer
        Get
            Return stPrivate.RoundedCorner
        End Get
        Set(ByVal Value As Integer)
            If stPrivate.RoundedCorner <> Value Then
                stPrivate.RoundedCorner = Value
                vOperations(EnumOperations.CreateImage) = True
            End If
        End Set
    End Property

    <DefaultValue(GetType(Color), "DarkGray")> _
    Public Shadows Property _Color1() As Color
        Get
            Return stPrivate.Color1
        End Get
        Set(ByVal value As Color)
            ' An empty color is allowed here; _Image_Create then uses BackColor in its place.
            If Not stPrivate.Color1.Equals(value) Then
                stPrivate.Color1 = value
                vOperations(EnumOperations.CreateImage) = True
            End If
        End Set
    End Property

    <DefaultValue(GetType(Color), "Gray")> _
    Public Shadows Property _Color2() As Color
        Get
            Return stPrivate.Color2
        End Get
        Set(ByVal value As Color)
            If Not stPrivate.Color2.Equals(value) Then
                stPrivate.Color2 = value
                vOperations(EnumOperations.CreateImage) = True
            End If
        End Set
    End Property

    Public Overrides Property BackColor() As Color
        Get
            Return stPrivate.BackColor
        End Get
        Set(ByVal Value As Color)
            If Not stPrivate.BackColor.Equals(Value) Then
                stPrivate.BackColor = Value
                vOperations(EnumOperations.CreateImage) = True
            End If
        End Set
    End Property

    <Description("Border width"), DefaultValue(1)> _
    Public Property _BorderSize() As Integer
        Get
            Return stPrivate.BorderSize
        End Get
        Set(ByVal Value As Integer)
            ' Negative widths are clamped to 0, which suppresses the border and leaves no inset
            ' around the image.
            If Value < 0 Then
                Value = 0
            End If
            If stPrivate.BorderSize <> Value Then
                stPrivate.BorderSize = Value
                vOperations(EnumOperations.CreateImage) = True
            End If
        End Set
    End Property
    <DefaultValue(GetType(Color), "80, 80, 80")> _
    Public Property _BorderColor() As Color
        Get
            Return stPrivate.BorderColor
        End Get
        Set(ByVal Value As Color)
            If Not stPrivate.BorderColor.Equals(Value) Then
                stPrivate.BorderColor = Value
                vOperations(EnumOperations.CreateImage) = True
            End If
        End Set
    End Property

    Public Overloads Property BackgroundImage() As System.Drawing.Image
        Get
            Return stPrivate.oImage
        End Get
        Set(ByVal value As System.Drawing.Image)
            ' True only when a new non-Nothing image differs from the current one; only then is
            ' the gray copy rebuilt.
            Dim vChange As Boolean
            ' Clearing the image disposes the owned gray copy, and marks the cache dirty only if
            ' an image was actually shown before.
            If value Is Nothing Then
                If stPrivate.oImage IsNot Nothing Then
                    vOperations(EnumOperations.CreateImage) = True
                End If
                If stPrivate.oImageGray IsNot Nothing Then
                    stPrivate.oImageGray.Dispose()
                End If
                stPrivate.oImageGray = Nothing
                stPrivate.oImage = value
            Else
                If Not value.Equals(stPrivate.oImage) Then
                    vChange = True
                    vOperations(EnumOperations.CreateImage) = True
                End If
                stPrivate.oImage = value
            End If

            If vChange Then
                ' Luminance weights: each output R, G and B becomes 0.3R + 0.59G + 0.11B of the
                ' source, with alpha passed through. For example, pure red (255,0,0) becomes about
                ' (77,77,77).
                Dim vColorMatrix As New ColorMatrix(New Single()() _
                            {New Single() {0.3F, 0.3F, 0.3F, 0, 0}, _
                             New Single() {0.59F, 0.59F, 0.59F, 0, 0}, _
                             New Single() {0.11F, 0.11F, 0.11F, 0, 0}, _
                             New Single() {0, 0, 0, 1, 0}, _
                             New Single() {0, 0, 0, 0, 1}})

                Dim vImgAtt As New ImageAttributes()

                Dim vBmp As New Bitmap(stPrivate.oImage.Width, stPrivate.oImage.Height)
                Dim vG As Graphics = Graphics.FromImage(vBmp)
                Dim vRect As New Rectangle(0, 0, stPrivate.oImage.Width, stPrivate.oImage.Height)

                Try
                    If stPrivate.oImageGray IsNot Nothing Then
                        stPrivate.oImageGray.Dispose()
                    End If
                    vImgAtt.SetColorMatrix(vColorMatrix)
                    vG.DrawImage(stPrivate.oImage, vRect, 0, 0, stPrivate.oImage.Width, stPrivate.oImage.Height, GraphicsUnit.Pixel, vImgAtt)

                    ' Cloned so the temporary vBmp can be disposed below while the gray copy
                    ' survives.
                    stPrivate.oImageGray = DirectCast(vBmp.Clone, Image)
                Catch ex As Exception
                End Try
                vImgAtt.Dispose()
                vImgAtt = Nothing
                vColorMatrix = Nothing
                vG.Dispose()
                vG = Nothing
                vBmp.Dispose()
                vBmp = Nothing
            End If
        End Set
    End Property

    Public Property BackgroundImageAlignment() As System.Drawing.ContentAlignment
        Get
            Return stPrivate.ImageAlign
        End Get
        Set(ByVal value As System.Drawing.ContentAlignment)
            If Not stPrivate.ImageAlign.Equals(value) Then
                stPrivate.ImageAlign = value
                vOperations(EnumOperations.CreateImage) = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' These hide the base properties from the designer; as auto-properties, assigning them through
    ''' a CPanel reference only stores a value and does not change how the base Panel draws.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overloads Property BackgroundImageLayout As ImageLayout

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overloads Property BorderStyle As BorderStyle

#Region "Procedure"
    Public Sub New()
        MyBase.New()

        ' ReDim v(n) gives indexes 0 to n, and _Image_Create loops 0 to the same _Enum_GetMax
        ' value, so every state has a slot.
        ReDim vImage(_Enum_GetMax(GetType(EnumImages)))
        ReDim vRegion(_Enum_GetMax(GetType(EnumImages)))
        ReDim vOperations(_Enum_GetMax(GetType(EnumOperations)))

        ' The work bitmap must exist before _Image_Create draws into it.
        _BitmapResize()

        ' This assignment and the _BorderColor one go through their setters and set the dirty
        ' flag; the remaining defaults are written straight to stPrivate.
        BackColor = Color.Transparent

        _BorderColor = Color.FromArgb(80, 80, 80)
        stPrivate.ImageAlign = ContentAlignment.MiddleCenter
        stPrivate.FillMode = LinearGradientMode.Vertical

        stPrivate.Color2 = Color.Gray
        stPrivate.Color1 = Color.DarkGray

        ' The dirty flag is still set here, so the first Paint renders again at whatever size the
        ' control has by then.
        _Image_Create()
    End Sub

    Public Sub _Refresh()
        Try
            ' Resetting lastImg forces the next Paint to reassign Region even if the enabled state
            ' has not changed.
            stPrivate.lastImg = EnumImages.None
            vOperations(EnumOperations.CreateImage) = True
        Catch ex As Exception
        End Try
        Me.Invalidate()
    End Sub
#End Region
#Region "Event"
#Region "Create/Destroy/Resize/Draw"
    Private Sub _BitmapResize()
        Try
            If stPrivate.oBmp IsNot Nothing Then
                stPrivate.oBmp.Dispose()
            End If
        Catch ex As Exception
        End Try
        stPrivate.oBmp = Nothing
        Try
            ' The Bitmap constructor throws for zero width or height; that is swallowed here and
            ' leaves oBmp as Nothing.
            stPrivate.oBmp = New Bitmap(Width, Height)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub CPanel_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            ' Any size change invalidates both the cached bitmaps and the region shapes.
            vOperations(EnumOperations.CreateImage) = True
            Invalidate()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim iImg As EnumImages = _Image_Show()

        If vOperations(EnumOperations.CreateImage) Then
            ' Cleared before rendering, so a render that throws does not retry on every paint
            ' until something sets the flag again.
            vOperations(EnumOperations.CreateImage) = False
            Try
                ' A zero-sized control skips rendering and keeps the previous cache.
                If Width <> 0 AndAlso Height <> 0 Then
                    If stPrivate.oBmp Is Nothing OrElse stPrivate.oBmp.Width <> Width OrElse stPrivate.oBmp.Height <> Height Then
                        _BitmapResize()
                    End If
                    ' Ensures the newly built region is applied below, even though the enabled
                    ' state is unchanged.
                    stPrivate.lastImg = EnumImages.None
                    _Image_Create()
                End If
            Catch ex As Exception
            End Try
        End If

        Try
            ' Assigning Region reshapes the window, so it is done only when needed. A clone is
            ' assigned so that disposing the old Region never disposes the cached vRegion entry.
            If Region Is Nothing OrElse stPrivate.lastImg <> iImg Then
                stPrivate.lastImg = iImg
                If Region IsNot Nothing Then
                    Region.Dispose()
                End If
                Region = vRegion(iImg).Clone()
            End If
            If Me.vImage(iImg) IsNot Nothing Then
                ' The cached bitmap already matches the control size, so it is drawn unscaled at
                ' the origin.
                e.Graphics.DrawImage(Me.vImage(iImg), 0, 0)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Function _Image_Show() As EnumImages
        Dim iImg As EnumImages
        ' Only Normal or DisableNormal is returned, never None, so Paint never selects the empty
        ' cache slot.
        If Enabled Then
            iImg = EnumImages.Normal
        Else
            iImg = EnumImages.DisableNormal
        End If
        Return iImg
    End Function
    Private Sub _Image_Create()
        Dim iImg As Integer
        Dim oG As Graphics = Nothing
        Dim vCreate As Boolean

        Dim oGp As New Drawing2D.GraphicsPath
        Dim oGp2 As New Drawing2D.GraphicsPath
        Dim oReg As Region = Nothing
        Dim vRect As Rectangle
        Dim vLinGrBrush As LinearGradientBrush = Nothing
        Dim myPen As Pen = Nothing

        Try
            oG = Graphics.FromImage(stPrivate.oBmp)
        Catch ex As Exception
        End Try

        Try
            oReg = New Region(oGp)
        Catch ex As Exception
        End Try

        Dim c1 As Color
        ' Nothing converts to Color.Empty, so an empty gradient color falls back to BackColor.
        If _Color1.Equals(Nothing) Then
            c1 = BackColor
        Else
            c1 = _Color1
        End If

        Dim c2 As Color
        If _Color2.Equals(Nothing) Then
            c2 = BackColor
        Else
            c2 = _Color2
        End If

        oG.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        iImg = _Enum_GetMax(GetType(EnumImages))
        vRect = New Rectangle(0, 0, Width, Height)

        oGp.Dispose()
        oGp = New Drawing2D.GraphicsPath
        ' Full-size outline used for both the fill and the control's clip region.
        RegionRoundRect(oGp, vRect.Left, vRect.Top, vRect.Width, vRect.Height, _RoundedCorner)

        oReg.Dispose()
        oReg = New Region(oGp)

        oGp2.Dispose()
        oGp2 = New Drawing2D.GraphicsPath
        ' One pixel smaller, so the border's right and bottom edges lie on the last pixel column
        ' and row (Width-1, Height-1) instead of just outside the bitmap.
        RegionRoundRect(oGp2, vRect.Left, vRect.Top, vRect.Width - 1, vRect.Height - 1, _RoundedCorner)

        vLinGrBrush = New Drawing2D.LinearGradientBrush(vRect, c1, c2, _FillMode)

        ' Each pass clears the shared bitmap to transparent, draws one state, then clones it into
        ' the cache.
        For i As Integer = 0 To iImg
            vCreate = False
            Try
                oG.Clear(Color.Transparent)

                Select Case i
                    Case EnumImages.Normal
                        vCreate = True
                        oG.FillRegion(vLinGrBrush, oReg)

                    ' The disabled fill ignores the user colors and uses a fixed LightGray-to-Gray
                    ' gradient. The c1/c2 brush is rebuilt afterwards so any later pass and the
                    ' final Dispose still have a live brush.
                    Case EnumImages.DisableNormal
                        vCreate = True

                        If vLinGrBrush IsNot Nothing Then
                            vLinGrBrush.Dispose()
                        End If
                        vLinGrBrush = New Drawing2D.LinearGradientBrush(vRect, Color.LightGray, Color.Gray, _FillMode)

                        oG.FillRegion(vLinGrBrush, oReg)
                        If vLinGrBrush IsNot Nothing Then
                            vLinGrBrush.Dispose()
                        End If
                        vLinGrBrush = New Drawing2D.LinearGradientBrush(vRect, c1, c2, _FillMode)

                End Select

                If vCreate Then
                    'Borderino
                    If _BorderSize > 0 Then
                        If myPen IsNot Nothing Then
                            myPen.Dispose()
                        End If
                        Select Case i
                            Case EnumImages.DisableNormal
                                ' The disabled border uses a fixed dark gray; other states use
                                ' _BorderColor.
                                myPen = New Pen(Color.FromArgb(80, 80, 80), _BorderSize)
                            Case Else
                                myPen = New Pen(_BorderColor, _BorderSize)
                        End Select
                        oG.DrawPath(myPen, oGp2)
                    End If
                    'Immagine
                    If stPrivate.oImage IsNot Nothing Then
                        _DrawImage(oG, i)
                    End If
                End If
                ' Old entries are disposed even when nothing was drawn, so the None slots end up
                ' Nothing rather than holding stale images.
                If Me.vImage(i) IsNot Nothing Then
                    Me.vImage(i).Dispose()
                End If
                Me.vImage(i) = Nothing
                If vRegion(i) IsNot Nothing Then
                    vRegion(i).Dispose()
                End If
                vRegion(i) = Nothing

                If vCreate Then
                    ' A snapshot is required because oBmp is cleared and redrawn on the next pass.
                    Me.vImage(i) = DirectCast(stPrivate.oBmp.Clone, Image)
                    vRegion(i) = oReg.Clone
                End If
            Catch ex As Exception
            End Try
        Next

        Try
            If myPen IsNot Nothing Then
                myPen.Dispose()
            End If
            vLinGrBrush.Dispose()
            oReg.Dispose()
            oGp2.Dispose()
            oGp.Dispose()
            oG.Dispose()
        Catch ex As Exception

        End Try

        vLinGrBrush = Nothing
        oReg = Nothing
        oGp2 = Nothing
        oGp = Nothing
        oG = Nothing
    End Sub
    ''' <summary>
    ''' Fits the background image inside the area left after subtracting the border on each side and
    ''' the control's Margin, then places it according to BackgroundImageAlignment. It draws the
    ''' gray copy for the disabled state.
    ''' </summary>
    Private Sub _DrawImage(ByRef g As Graphics, ByVal iImg As EnumImages)
        Try
            If Not BackgroundImage.Equals(Nothing) Then
                Dim vLeft As Integer
                Dim vTop As Integer

                Dim pSize As Integer = _BorderSize

                vLeft = pSize
                vTop = pSize

                Dim vWidth As Integer = Width - pSize * 2 - Margin.Left - Margin.Right
                Dim vHeight As Integer = Height - pSize * 2 - Margin.Top - Margin.Bottom

                Dim vWRatio As Single = (vWidth / BackgroundImage.Width)
                Dim vHRatio As Single = (vHeight / BackgroundImage.Height)

                ' Scales down only, never up. Example: Width 200, Height 100, border 2 and zero
                ' margins give a 196x96 area. A 400x100 image gives ratios 0.49 and 0.96, so the
                ' image is drawn at 196x49.
                Dim vRatio As Single = Math.Min(1, Math.Min(vHRatio, vWRatio))
                vWidth = CInt(BackgroundImage.Width * vRatio)
                vHeight = CInt(BackgroundImage.Height * vRatio)

                Select Case stPrivate.ImageAlign
                    Case ContentAlignment.BottomCenter, ContentAlignment.MiddleCenter, ContentAlignment.TopCenter
                        ' Centering splits the leftover space evenly. In the example above, vLeft
                        ' = 2 + (200-4-196)/2 = 2, and vTop = CInt(2 + (100-4-49)/2) = CInt(25.5)
                        ' = 26 under VB banker's rounding.
                        vLeft = CInt(pSize + Margin.Left + (Width - pSize * 2 - vWidth - Margin.Left - Margin.Right) / 2)
                    Case ContentAlignment.BottomLeft, ContentAlignment.MiddleLeft, ContentAlignment.TopLeft
                        vLeft = pSize + Margin.Left
                    Case ContentAlignment.BottomRight, ContentAlignment.MiddleRight, ContentAlignment.TopRight
                        vLeft = Width - pSize - vWidth - Margin.Right
                End Select
                Select Case stPrivate.ImageAlign
                    Case ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight
                        ' The bottom and right cases compute their positions without a division,
                        ' so no rounding occurs there.
                        vTop = Height - pSize - vHeight - Margin.Bottom
                    Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
                        vTop = CInt(pSize + Margin.Top + (Height - pSize * 2 - vHeight - Margin.Top - Margin.Bottom) / 2)
                    Case ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight
                        vTop = pSize + Margin.Top
                End Select

                Select Case iImg
                    Case EnumImages.DisableNormal
                        ' The DisableNormal image uses the precomputed gray copy. It is scaled to
                        ' the same rectangle, so both states line up.
                        g.DrawImage(stPrivate.oImageGray, vLeft, vTop, vWidth, vHeight)
                    Case Else
                        g.DrawImage(BackgroundImage, vLeft, vTop, vWidth, vHeight)
                End Select
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Appends one closed figure to gp: a plain rectangle for radius 0, otherwise a rectangle with
    ''' quarter-circle corners of the given radius.
    ''' </summary>
    Private Sub RegionRoundRect(ByVal gp As Drawing2D.GraphicsPath, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal radius As Single)
        gp.StartFigure()
        ' If the corners would not fit, the path becomes a single circle whose diameter is the
        ' shorter side, anchored at the top-left. For example, width 100, height 40 and radius 30
        ' give 60 >= 40, so the result is a 40x40 circle at x,y.
        If radius * 2 >= width OrElse radius * 2 >= height Then
            radius = Math.Min(width / 2, height / 2)
            gp.AddArc(x, y, radius * 2, radius * 2, 0, 360)
        Else
            If radius <> 0 Then
                ' Edges and corners are added clockwise from the top edge. GDI+ angles run
                ' clockwise from the positive x-axis, so 270, 0, 90 and 180 start the top-right,
                ' bottom-right, bottom-left and top-left corners. GraphicsPath joins each segment
                ' to the next.
                gp.AddLine(x + radius, y, x + width - radius * 2, y)
                gp.AddArc(x + width - radius * 2, y, radius * 2, radius * 2, 270, 90)
                gp.AddLine(x + width, y + radius, x + width, y + height - radius * 2)
                gp.AddArc(x + width - radius * 2, y + height - radius * 2, radius * 2, radius * 2, 0, 90)
                gp.AddLine(x + width - radius * 2, y + height, x + radius, y + height)
                gp.AddArc(x, y + height - radius * 2, radius * 2, radius * 2, 90, 90)
                gp.AddLine(x, y + height - radius * 2, x, y + radius)
                gp.AddArc(x, y, radius * 2, radius * 2, 180, 90)
            Else
                ' With no rounding, the four sides are traced clockwise from the top-left corner.
                gp.AddLine(x, y, x + width, y)
                gp.AddLine(x + width, y, x + width, y + height)
                gp.AddLine(x + width, y + height, x, y + height)
                gp.AddLine(x, y + height, x, y)
            End If
        End If
        ' Closing the figure joins its last point back to its first, so fills and regions treat it
        ' as one closed shape.
        gp.CloseFigure()
    End Sub
#End Region
#End Region

End Class
