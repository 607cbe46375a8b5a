' Owner-drawn TabControl that paints its own background, page border, tab headers, tab images and
' text, using solid colours or two-colour gradients. Each colour property pairs a base colour with
' a "To" colour. The base setters keep cached solid brushes and pens in a private structure, and
' gradients are built while painting whenever a "To" colour is set. OnPaint calls DrawControl,
' which fills the background, draws the page border, clips to the tab strip, refreshes page
' backgrounds through _CreateBackgroundImage and then calls DrawTab for every tab with the current
' hover index. Mouse move and mouse leave update that hover index and invalidate the control, so
' the next paint shows the highlight.
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Namespace _TabControl
Public Class CTabControl
    Inherits System.Windows.Forms.TabControl
    Private components As System.ComponentModel.Container = Nothing
    ''' <summary>
    ''' Starts at -1, so no tab counts as hovered until the mouse first moves over one.
    ''' </summary>
    Private hoverIndex As Integer = -1
    ''' <summary>
    ''' Read only by the constructor, where it is still False, so the string format always hides the
    ''' hotkey prefix.
    ''' </summary>
    Private FlagControl As Boolean = False
    ''' <summary>
    ''' Drawing objects shared by every paint: a centred string format, the colour set, a pen for
    ''' the page border and tab outlines, a pen in the unselected-tab colour, solid brushes for
    ''' selected, hovered and plain tabs, and per-position flags recording which pages already got
    ''' their background.
    ''' </summary>
    Private Structure S_Private
        Public stringFormat As StringFormat
        Public Color As S_Color
        Public penTabBorder As Pen
        Public penBackcolor As Pen
        Public HB_Selected As SolidBrush
        Public HB_Hover As SolidBrush
        Public HB As SolidBrush
        Public vBackgroundImage As Boolean()
    End Structure
    Private stPrivate As S_Private
    ''' <summary>
    ''' Each base colour has a matching "To" colour. A "To" colour left as Nothing (Color.Empty)
    ''' means that area is filled solid with the base colour rather than with a gradient.
    ''' </summary>
    Private Structure S_Color
        Public SelectedTabBack As Color
        Public SelectedTabBackTo As Color
        Public Back As Color
        Public BackTo As Color
        Public TabBorder As Color
        Public Hover As Color
        Public HoverTo As Color
    End Structure
    Public Sub New()
        MyBase.New()
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        ' Starts as an empty array so _CreateBackgroundImage can read its Length and grow it with
        ' ReDim Preserve as tabs appear.
        ReDim stPrivate.vBackgroundImage(-1)

        With stPrivate
            .stringFormat = New StringFormat
            .stringFormat.Alignment = StringAlignment.Center
            .stringFormat.LineAlignment = StringAlignment.Center
            If FlagControl Then
                .stringFormat.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
            Else
                .stringFormat.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Hide
            End If
        End With
        ' Assigning through the properties is what creates HB, penBackcolor, HB_Selected,
        ' penTabBorder and HB_Hover. The Is Nothing test in each setter makes this happen even
        ' when the value equals the stored one, so painting and Dispose find every object in
        ' place.
        _Backcolor = Color.Gray
        _BackcolorTo = Nothing
        _HeaderBackcolor = Color.FromArgb(176, 176, 176)
        _HeaderBackcolorTo = Nothing
        _PageBackcolor = Color.FromArgb(176, 176, 176)
        _PageBackcolorTo = Nothing
        _SelectedTabBackcolor = Color.FromArgb(176, 176, 176)
        _SelectedTabBackcolorTo = Nothing
        _TabBorderColor = Color.DimGray
        _HoverColor = Color.FromArgb(160, 160, 160)
        _HoverColorTo = Nothing
    End Sub
    ''' <summary>
    ''' Disposes the cached GDI objects without null checks and relies on the constructor having
    ''' created all of them.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            With stPrivate
                .stringFormat.Dispose()
                .penTabBorder.Dispose()
                .penBackcolor.Dispose()
                .HB_Selected.Dispose()
                .HB_Hover.Dispose()
                .HB.Dispose()
            End With
        End If
        MyBase.Dispose(disposing)
    End Sub
#Region " - PROPERTIES - "
    ''' <summary>
    ''' None of the colour setters invalidates the control, so a change shows at the next paint.
    ''' This setter rebuilds both HB, which fills plain tabs, and penBackcolor, which paints over
    ''' the selected tab's edge, disposing the old objects first.
    ''' </summary>
    <Description("Colore dei tab non selezionati"), DefaultValue(GetType(Color), "Color.Gray")> _
    Public Property _Backcolor() As Color
        Get
            Return stPrivate.Color.Back
        End Get
        Set(ByVal Value As Color)
            If stPrivate.Color.Back <> Value OrElse stPrivate.HB Is Nothing Then
                stPrivate.Color.Back = Value
                If stPrivate.HB IsNot Nothing Then
                    stPrivate.HB.Dispose()
                    stPrivate.HB = Nothing
                End If
                stPrivate.HB = New SolidBrush(_Backcolor)

                If stPrivate.penBackcolor IsNot Nothing Then
                    stPrivate.penBackcolor.Dispose()
                    stPrivate.penBackcolor = Nothing
                End If
                stPrivate.penBackcolor = New Pen(_Backcolor)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only stored. DrawTab builds a gradient brush from it at draw time, so there is nothing to
    ''' cache.
    ''' </summary>
    <Description("Colore dei tab non selezionati (con sfumatura)")> _
    Public Property _BackcolorTo() As Color
        Get
            Return stPrivate.Color.BackTo
        End Get
        Set(ByVal Value As Color)
            If stPrivate.Color.BackTo <> Value Then
                stPrivate.Color.BackTo = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' A non-empty header colour takes priority for the control background and is second choice for
    ''' the page colour. Nothing makes DrawControl fall back to the next colour in its order.
    ''' </summary>
    <Description("Colore di sfondo dei tab")> _
    Public Property _HeaderBackcolor As Color = Nothing
    <Description("Colore di sfondo dei tab (con sfumatura)")> _
    Public Property _HeaderBackcolorTo As Color = Nothing
    <Description("Colore delle pagine")> _
    Public Property _PageBackcolor As Color = Nothing
    <Description("Colore delle pagine (con sfumatura)")> _
    Public Property _PageBackcolorTo As Color = Nothing
    ''' <summary>
    ''' Backs the HB_Selected brush, which fills the selected tab when no differing "To" colour is
    ''' set.
    ''' </summary>
    <Description("Colore dei tab selezionati"), DefaultValue(GetType(Color), "176; 176; 176")> _
    Public Property _SelectedTabBackcolor() As Color
        Get
            Return stPrivate.Color.SelectedTabBack
        End Get
        Set(ByVal Value As Color)
            If stPrivate.Color.SelectedTabBack <> Value OrElse stPrivate.HB_Selected Is Nothing Then
                stPrivate.Color.SelectedTabBack = Value
                If stPrivate.HB_Selected IsNot Nothing Then
                    stPrivate.HB_Selected.Dispose()
                    stPrivate.HB_Selected = Nothing
                End If
                stPrivate.HB_Selected = New SolidBrush(_SelectedTabBackcolor)
            End If
        End Set
    End Property
    <Description("Colore dei tab selezionati (con sfumatura)")> _
    Public Property _SelectedTabBackcolorTo() As Color
        Get
            Return stPrivate.Color.SelectedTabBackTo
        End Get
        Set(ByVal Value As Color)
            If stPrivate.Color.SelectedTabBackTo <> Value Then
                stPrivate.Color.SelectedTabBackTo = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backs the HB_Hover brush, which fills a hovered, unselected tab when no differing "To"
    ''' colour is set.
    ''' </summary>
    <Description("Colore dei tab durante MouseOver"), DefaultValue(GetType(Color), "160; 160; 160")> _
    Public Property _HoverColor() As Color
        Get
            Return stPrivate.Color.Hover
        End Get
        Set(ByVal Value As Color)
            If stPrivate.Color.Hover <> Value OrElse stPrivate.HB_Hover Is Nothing Then
                stPrivate.Color.Hover = Value
                If stPrivate.HB_Hover IsNot Nothing Then
                    stPrivate.HB_Hover.Dispose()
                    stPrivate.HB_Hover = Nothing
                End If
                stPrivate.HB_Hover = New SolidBrush(_HoverColor)
            End If
        End Set
    End Property
    <Description("Colore dei tab durante MouseOver (con sfumatura)")> _
    Public Property _HoverColorTo() As Color
        Get
            Return stPrivate.Color.HoverTo
        End Get
        Set(ByVal Value As Color)
            If stPrivate.Color.HoverTo <> Value Then
                stPrivate.Color.HoverTo = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stroked for the page border rectangle and for every tab outline.
    ''' </summary>
    <Description("Colore bordo delle pagine"), DefaultValue(GetType(Color), "Color.DimGray")> _
    Public Property _TabBorderColor() As Color
        Get
            Return stPrivate.Color.TabBorder
        End Get
        Set(ByVal Value As Color)
            If stPrivate.Color.TabBorder <> Value OrElse stPrivate.penTabBorder Is Nothing Then
                stPrivate.Color.TabBorder = Value
                If stPrivate.penTabBorder IsNot Nothing Then
                    stPrivate.penTabBorder.Dispose()
                    stPrivate.penTabBorder = Nothing
                End If
                stPrivate.penTabBorder = New Pen(stPrivate.Color.TabBorder)
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' The base paint runs first, and DrawControl then draws over the whole control.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        DrawControl(e.Graphics)
    End Sub
    ''' <summary>
    ''' Background colour is taken from header, then page, then selected-tab colour. Page colour is
    ''' taken from page, then header, then unselected-tab colour, so the two priority orders differ.
    ''' </summary>
    Friend Sub DrawControl(ByVal g As Graphics)
        Dim I As Integer, nWidth As Integer, RectAll As Rectangle, Rect4 As Rectangle
        Dim Reg As Region, Rect5 As Rectangle
        Dim leftMargin As Integer = 5, flMargin As Integer
        Dim BC As Drawing2D.LinearGradientBrush = Nothing
        Dim BackC = New Color
        Dim BackC_To = New Color

        Try

            ' Nothing is drawn while hidden. Any exception raised while drawing is caught and
            ' dropped, leaving whatever was already drawn.
            If Me.Visible Then
                RectAll = Me.ClientRectangle
                Rect4 = Me.DisplayRectangle

                If _HeaderBackcolor <> Nothing Then
                    BackC = _HeaderBackcolor
                    BackC_To = _HeaderBackcolorTo
                ElseIf _PageBackcolor <> Nothing Then
                    BackC = _PageBackcolor
                    BackC_To = _PageBackcolorTo
                Else
                    BackC = _SelectedTabBackcolor
                    BackC_To = _SelectedTabBackcolorTo
                End If

                ' The whole client area is first cleared with the base colour. The horizontal
                ' gradient then covers only the display rectangle, so the tab strip stays in the
                ' solid base colour.
                If BackC <> Nothing AndAlso BackC_To <> Nothing Then
                    g.Clear(BackC)
                    BC = New LinearGradientBrush(Rect4, BackC, BackC_To, LinearGradientMode.Horizontal)
                    g.FillRectangle(BC, Rect4)
                    BC.Dispose()
                Else
                    'pulisce lo sfondo
                    g.Clear(BackC)
                End If

                ' With DisplayRectangle (4, 24, 192, 72) and a 3D border width of 2, Rect4 becomes
                ' (4, 25, 193, 72), then (2, 23, 197, 76) after Inflate, and that rectangle is
                ' stroked as the page border.
                Rect4.Y += 1 : Rect4.Width += 1
                nWidth = SystemInformation.Border3DSize.Width
                Rect4.Inflate(nWidth, nWidth)
                g.DrawRectangle(stPrivate.penTabBorder, Rect4)

                ' The current clip is saved here so it can be restored after the tabs are drawn.
                Reg = g.Clip
                ' flMargin adds leftMargin and Rect5 subtracts it again, so the clip is exactly as
                ' wide as the border rectangle and spans the full client height. In the example
                ' above it is (2, 0, 197, client height), which cuts off tabs overflowing to the
                ' right.
                flMargin = (Rect4.Width + leftMargin)
                Rect5 = New Rectangle(Rect4.Left, RectAll.Top, flMargin - leftMargin, RectAll.Height)
                g.SetClip(Rect5)
                If _PageBackcolor <> Nothing Then
                    BackC = _PageBackcolor
                ElseIf _HeaderBackcolor <> Nothing Then
                    BackC = _HeaderBackcolor
                Else
                    BackC = _Backcolor
                End If
                ' The pages' gradient image is laid over the colour set below.
                _CreateBackgroundImage()
                ' A page's BackColor is reassigned only when it differs, so steady repaints do not
                ' set it again.
                For I = 0 To TabCount - 1
                    'Resetta (forza) lo sfondo delle pagine, altrimenti... non lo rimette
                    If Not TabPages(I).BackColor.Equals(BackC) Then
                        TabPages(I).BackColor = BackC
                    End If
                    ' Every tab receives the same hover index, and DrawTab decides per tab whether
                    ' it is the hovered one.
                    DrawTab(g, TabPages(I), I, hoverIndex, Rect4)
                Next I
                g.Clip = Reg
            End If
        Catch ex As Exception
        End Try

        Reg = Nothing
        BC = Nothing
    End Sub
    ''' <summary>
    ''' Gives each tab position, once, either a stretched vertical gradient image or no background
    ''' image. A single bitmap is made from the first page processed in this call, and each page
    ''' receives its own clone, so the bitmap, brush and graphics created here can all be disposed
    ''' at the end.
    ''' </summary>
    Private Sub _CreateBackgroundImage()
        ''imagine con sfumatura x abbellire lo sfondo
        Dim bFirst As Boolean = True
        Dim br As Drawing2D.LinearGradientBrush = Nothing
        Dim bmp As Bitmap = Nothing
        Dim tmp As Graphics = Nothing
        Dim r As Rectangle
        Dim Color1 As Color, Color2 As Color

        ' With no tabs there is nothing to flag or paint.
        If TabCount <= 0 Then Exit Sub

        ' Flags are grown but never shrunk, and they are keyed by tab position, not by page.
        If stPrivate.vBackgroundImage.Length < TabCount Then
            ReDim Preserve stPrivate.vBackgroundImage(TabCount - 1)
        End If

        ' Same priority as the page colour chosen in DrawControl, so the gradient starts from the
        ' colour the page is painted with.
        If _PageBackcolor <> Nothing Then
            Color1 = _PageBackcolor
            Color2 = _PageBackcolorTo
        ElseIf _HeaderBackcolor <> Nothing Then
            Color1 = _HeaderBackcolor
            Color2 = _HeaderBackcolorTo
        Else
            Color1 = _Backcolor
            Color2 = _BackcolorTo
        End If
        For i = 0 To TabCount - 1
            ' Once a position is flagged it is skipped on every later paint, so colour changes
            ' made afterwards do not reach pages already processed.
            If Not stPrivate.vBackgroundImage(i) Then
                ' A gradient is used only when both colours are set and differ; otherwise any
                ' background image is removed.
                If Color1 <> Nothing AndAlso Color2 <> Nothing AndAlso Color1 <> Color2 Then
                    ' The bitmap is sized from the first unflagged page. A page with zero width or
                    ' height makes the Bitmap constructor throw, and that ends the paint in
                    ' DrawControl's handler.
                    If bFirst Then
                        bFirst = False
                        r.X = 0 : r.Y = 0
                        r.Width = TabPages(i).Width : r.Height = TabPages(i).Height
                        bmp = New Bitmap(r.Width, r.Height)
                        tmp = Graphics.FromImage(bmp)
                        tmp.Clear(Color1)
                        br = New Drawing2D.LinearGradientBrush(r, Color1, Color2, LinearGradientMode.Vertical)
                        tmp.FillRectangle(br, r)
                    End If
                    TabPages(i).BackgroundImageLayout = ImageLayout.Stretch
                    TabPages(i).BackgroundImage = bmp.Clone
                Else
                    TabPages(i).BackgroundImage = Nothing
                End If
                stPrivate.vBackgroundImage(i) = True
            End If
        Next
        If br IsNot Nothing Then
            br.Dispose()
        End If
        If bmp IsNot Nothing Then
            bmp.Dispose()
        End If
        If tmp IsNot Nothing Then
            tmp.Dispose()
        End If
        br = Nothing : bmp = Nothing : tmp = Nothing
    End Sub
    ''' <summary>
    ''' Draws one tab header as selected, hovered or plain. Unselected tabs move down 3 px and lose
    ''' 3 px of height, with their text moved 2 px down. Selected tabs keep their top and reach 10
    ''' px lower, so they stand taller than their neighbours. Image, text and, for the selected tab,
    ''' the painted-over edge follow.
    ''' </summary>
    Friend Sub DrawTab(ByVal g As Graphics, ByVal tabPage As TabPage, ByVal nIndex As Integer, _
                   ByVal nHoverIndex As Integer, ByVal TabArea As Rectangle)
        Dim rectBounds As Rectangle = Me.GetTabRect(nIndex)
        Dim tabTextArea As RectangleF = Me.GetTabRect(nIndex)
        Dim isSelected As Boolean = (Me.SelectedIndex = nIndex)
        ' Inflating by the tab's own X and Y grows the rectangle equally on both sides, so its
        ' centre stays the tab's centre and centred text still lands mid-tab. A tab at (2, 2)
        ' sized 60×20 gives a text area of (0, 0, 64, 24).
        tabTextArea.Inflate(rectBounds.X, rectBounds.Y)
        Dim useHover As Boolean = (nIndex = nHoverIndex)

        'Crea una copia dell'area di testo
        Dim brushText As New SolidBrush(tabPage.ForeColor)
        Dim leftMargin As Integer = 8
        Dim spMargin As Integer = 2  'Sepatatore tra l'immagine ed il testo
        Dim rectImage As Rectangle 'mappa dell'area dell'immagine
        Dim width_image As Single 'spazio dell'immagine

        Dim image As System.Drawing.Image = Nothing 'immagine del tabPage
        Dim bgBrush As LinearGradientBrush = Nothing 'sfondo del controllo
        ' A fresh array is created on each call, so for Left and Right alignment, which set no
        ' points, all five stay at (0, 0).
        Dim borderPoints(4) As Point 'Rettangolo che delimita l'area del tab

        Try
            ' Both selected branches draw the same way, so a selected tab never shows the hover
            ' colour. Adding 10 sets the outline, subtracting 8 leaves the fill 2 px taller than
            ' the tab, and adding 8 back restores the extension for image centring. For a 20 px
            ' tab, the outline is 30 px, the fill 22 px, and rectBounds ends at 30 px.
            If isSelected AndAlso useHover Then
                rectBounds.Height += 10
                _RectBoundToArray(rectBounds, borderPoints)
                rectBounds.Height -= 8
                ' A gradient is used only when the "To" colour is set and differs from the base
                ' colour. Otherwise the cached solid brush fills the tab.
                If _SelectedTabBackcolorTo <> Nothing AndAlso _SelectedTabBackcolor <> _SelectedTabBackcolorTo Then
                    bgBrush = New LinearGradientBrush(rectBounds, _SelectedTabBackcolor, _SelectedTabBackcolorTo, LinearGradientMode.Vertical)
                    g.FillRectangle(bgBrush, rectBounds)
                    bgBrush.Dispose() : bgBrush = Nothing
                Else
                    g.FillRectangle(stPrivate.HB_Selected, rectBounds)
                End If
                rectBounds.Height += 8
                'disegna il bordo
                g.DrawPolygon(stPrivate.penTabBorder, borderPoints)
            ElseIf useHover AndAlso Not isSelected Then
                ' For example, a tab at Y 2 with height 20 is drawn at Y 5 with height 17.
                rectBounds.Y += 3 : rectBounds.Height = rectBounds.Height - 3
                tabTextArea.Offset(0, 2)
                _RectBoundToArray(rectBounds, borderPoints)
                If _HoverColorTo <> Nothing AndAlso _HoverColor <> _HoverColorTo Then
                    ' Only the hover gradient is skipped for an empty rectangle, since
                    ' LinearGradientBrush rejects a zero width or height.
                    If rectBounds.Width > 0 AndAlso rectBounds.Height > 0 Then
                        bgBrush = New LinearGradientBrush(rectBounds, _HoverColor, _HoverColorTo, LinearGradientMode.Vertical)
                        g.FillRectangle(bgBrush, rectBounds)
                        bgBrush.Dispose() : bgBrush = Nothing
                    End If
                Else
                    g.FillRectangle(stPrivate.HB_Hover, rectBounds)
                End If
                'disegna il bordo
                g.DrawPolygon(stPrivate.penTabBorder, borderPoints)
            ElseIf Not isSelected Then
                rectBounds.Y += 3 : rectBounds.Height = rectBounds.Height - 3
                tabTextArea.Offset(0, 2)
                _RectBoundToArray(rectBounds, borderPoints)
                If _BackcolorTo <> Nothing AndAlso _Backcolor <> _BackcolorTo Then
                    bgBrush = New LinearGradientBrush(rectBounds, _Backcolor, _BackcolorTo, LinearGradientMode.Vertical)
                    g.FillRectangle(bgBrush, rectBounds)
                    bgBrush.Dispose() : bgBrush = Nothing
                Else
                    g.FillRectangle(stPrivate.HB, rectBounds)
                End If
                'disegna il bordo
                g.DrawPolygon(stPrivate.penTabBorder, borderPoints)
            Else
                rectBounds.Height += 10 'X vedere lo sfondo del tabControl come sfondo
                _RectBoundToArray(rectBounds, borderPoints)
                rectBounds.Height -= 8
                If _SelectedTabBackcolorTo <> Nothing AndAlso _SelectedTabBackcolor <> _SelectedTabBackcolorTo Then
                    bgBrush = New LinearGradientBrush(rectBounds, _SelectedTabBackcolor, _SelectedTabBackcolorTo, LinearGradientMode.Vertical)
                    g.FillRectangle(bgBrush, rectBounds)
                    bgBrush.Dispose() : bgBrush = Nothing
                Else
                    g.FillRectangle(stPrivate.HB_Selected, rectBounds)
                End If
                rectBounds.Height += 8
                'disegna il bordo
                g.DrawPolygon(stPrivate.penTabBorder, borderPoints)
            End If

            ' The image is drawn only for an in-range ImageIndex of an assigned ImageList.
            ' ImageKey is not consulted.
            If tabPage.ImageIndex >= 0 AndAlso Me.ImageList IsNot Nothing AndAlso _
               tabPage.ImageIndex < Me.ImageList.Images.Count Then
                ' With leftMargin 8, spMargin 2 and a 16 px image in a 30 px selected tab, the
                ' image sits 8 px in and 1 + 7 px down. The text area moves right and narrows by
                ' 26 px, so the text centres in the space after the image.
                image = Me.ImageList.Images(tabPage.ImageIndex)
                'calcola l'area dell'immagine
                rectImage = New Rectangle(rectBounds.X + leftMargin, rectBounds.Y + 1, image.Width, image.Height)
                'calcola lo spazio che occupa l'immagine e il seguente spazio
                width_image = leftMargin + image.Width + spMargin
                'centra l'immagine verticalmente
                rectImage.Y += (rectBounds.Height - image.Height) / 2
                'muove il testo X lasciare uno spazio all'immagine
                tabTextArea.X += width_image : tabTextArea.Width -= width_image
                'crea l'immagine
                g.DrawImage(image, rectImage)
            End If

            'CREA IL TESTO
            g.DrawString(tabPage.Text, Me.Font, brushText, tabTextArea, stPrivate.stringFormat)
            'CREA IL BORDO COLOR BACK
            If isSelected Then
                ' For a Top tab, two rows in the unselected-tab colour are painted over the
                ' outline's bottom edge and the row below it, between its sides, opening the
                ' selected tab downwards. For Bottom, three rows are painted over the top edge and
                ' the two rows above it. Left and Right draw nothing.
                Select Case Alignment
                    Case TabAlignment.Top
                        'sotto
                        g.DrawLine(stPrivate.penBackcolor, borderPoints(0).X + 1, borderPoints(0).Y, _
                                   borderPoints(2).X - 1, borderPoints(0).Y)
                        g.DrawLine(stPrivate.penBackcolor, borderPoints(0).X + 1, borderPoints(0).Y + 1, _
                                   borderPoints(2).X - 1, borderPoints(0).Y + 1)
                    Case TabAlignment.Bottom
                        'sopra
                        g.DrawLine(stPrivate.penBackcolor, borderPoints(0).X + 1, borderPoints(0).Y, _
                                   borderPoints(1).X - 1, borderPoints(0).Y)
                        g.DrawLine(stPrivate.penBackcolor, borderPoints(0).X + 1, borderPoints(0).Y - 1, _
                                   borderPoints(1).X - 1, borderPoints(0).Y - 1)
                        g.DrawLine(stPrivate.penBackcolor, borderPoints(0).X + 1, borderPoints(0).Y - 2, _
                                    borderPoints(1).X - 1, borderPoints(0).Y - 2)
                    Case TabAlignment.Left
                        'destra

                    Case TabAlignment.Right
                        'sinistra

                End Select
            End If
        Catch ex As Exception
        End Try
        ' The text brush and the list image are released after the Try block, so they are disposed
        ' even when drawing failed.
        borderPoints = Nothing
        brushText.Dispose()
        If image IsNot Nothing Then
            image.Dispose()
        End If
        image = Nothing
        brushText = Nothing
    End Sub
    ''' <summary>
    ''' Fills the five-point outline for DrawPolygon, which starts and ends at the same corner. For
    ''' Top it runs from bottom-left up, across the top and back down, so the bottom side is the
    ''' last segment. For Bottom it starts at the top-left. Left and Right leave the array
    ''' unchanged.
    ''' </summary>
    Private Sub _RectBoundToArray(ByVal recBounds As Rectangle, ByRef pt As Point())
        Select Case Me.Alignment
            Case TabAlignment.Top
                pt(0) = New Point(recBounds.Left, recBounds.Bottom)
                pt(1) = New Point(recBounds.Left, recBounds.Top)
                pt(2) = New Point(recBounds.Right, recBounds.Top)
                pt(3) = New Point(recBounds.Right, recBounds.Bottom)
                pt(4) = New Point(recBounds.Left, recBounds.Bottom)
            Case TabAlignment.Bottom
                pt(0) = New Point(recBounds.Left, recBounds.Top)
                pt(1) = New Point(recBounds.Right, recBounds.Top)
                pt(2) = New Point(recBounds.Right, recBounds.Bottom)
                pt(3) = New Point(recBounds.Left, recBounds.Bottom)
                pt(4) = New Point(recBounds.Left, recBounds.Top)
            Case TabAlignment.Left
            Case TabAlignment.Right
        End Select
    End Sub

    ''' <summary>
    ''' Only a pointer over some tab changes hoverIndex, so moving onto the page area keeps the last
    ''' tab highlighted until the pointer leaves the control. Each move over a tab invalidates the
    ''' whole control, even when the hovered index has not changed.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        'controlla per ogni tabPage se è in Hover
        Dim pt As Point = e.Location
        For i As Integer = 0 To TabCount - 1
            If GetTabRect(i).Contains(pt) Then
                hoverIndex = i
                Me.Invalidate()
            End If
        Next
    End Sub
    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        MyBase.OnMouseLeave(e)
        ' No tab is hovered once the pointer has left, so none keeps the hover colour, even after
        ' the selection changes.
        hoverIndex = -1
        Me.Invalidate()
    End Sub
End Class
End Namespace
