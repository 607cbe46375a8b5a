' Draws one level bar as three colour zones (normal, limit, peak) along the control's long side,
' with optional gradients between zones and separator stripes that split the bar into blocks.
' _Level clamps the incoming value and requests a repaint. OnPaint keeps an off-screen bitmap and
' cached zone pixel ranges, rebuilding them only after a resize or when the style fields that
' shape them differ from a saved copy. Each paint first shows the whole scale in the dark colours.
' It then redraws the bitmap in the bright colours and copies only the part up to the current
' level on top.
Imports System.Drawing.Drawing2D

Namespace _AudioMeter
Partial Public Class ExAudioMeterChannel
    Inherits System.Windows.Forms.UserControl
    ''' <summary>
    ''' m_Style is the object the meter hands over and shares with it; stPrivate holds the cached
    ''' drawing state that OnPaint maintains.
    ''' </summary>
    Dim m_Style As New ExAudioMeterStyle, stPrivate As New CPrivate
    ''' <summary>
    ''' A pixel range along the scale measured from its start (the bottom when vertical, the left
    ''' when horizontal), as produced by _VolumeToPixel.
    ''' </summary>
    Private Class CValue
        Public min As Integer, max As Integer
        Public Sub New(_min As Integer, _max As Integer)
            min = _min
            max = _max
        End Sub
    End Class
    Private Class CPrivate
        ''' <summary>
        ''' bResize marks that the bitmap and zone geometry must be rebuilt at the next paint; bmp
        ''' and g are the reused off-screen surface.
        ''' </summary>
        Public Value As Single, bResize As Boolean, bmp As Bitmap = Nothing, g As Graphics = Nothing
        ''' <summary>
        ''' vValue holds the normal, limit and peak zone ranges, vBlendRect the gradient rectangles
        ''' between them, and oldStyle a copy of the style fields they came from. A copy is needed
        ''' because the shared style object may be edited in place, so comparing m_Style with itself
        ''' would never show a change.
        ''' </summary>
        Public vBlendRect(1) As Rectangle, vValue(2) As CValue, oldStyle As New ExAudioMeterStyle
    End Class

    <System.ComponentModel.Browsable(False)>
    Public Property _Style() As ExAudioMeterStyle
        Get
            Return m_Style
        End Get
        Set(ByVal value As ExAudioMeterStyle)
            ' No repaint is requested here; OnPaint notices geometry changes by comparing against
            ' oldStyle.
            m_Style = value
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or _
                   ControlStyles.ResizeRedraw Or _
                   ControlStyles.DoubleBuffer Or _
                   ControlStyles.UserPaint Or _
                   ControlStyles.Selectable Or _
                   ControlStyles.StandardClick Or _
                   ControlStyles.SupportsTransparentBackColor _
             , True)
        ' The bar starts at Min, which Phase 2 of OnPaint treats as empty.
        stPrivate.Value = m_Style.Min
    End Sub
    Public Sub _Level(Value As Single)
        Try
            ' The value is clamped to Min..Max before it is stored, and a repaint is requested
            ' only when it changes, so repeated equal levels cost nothing.
            Value = Math.Max(Value, m_Style.Min)
            Value = Math.Min(Value, m_Style.Max)
            If stPrivate.Value <> Value Then
                stPrivate.Value = Value
                MyBase.Invalidate()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        ' Only a flag is set; the bitmap is recreated in OnPaint at the new size.
        stPrivate.bResize = True
        MyBase.OnResize(e)
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim vColorBlend As New List(Of Color), Phase As Integer, bVertical As Boolean = (Me.Height > Me.Width), Areas As Boolean, rArea As Rectangle, N As Integer
        MyBase.OnPaint(e)
        Try
            ' Each branch compares one group of style fields that feed the zone ranges or blend
            ' rectangles; any difference forces them to be recomputed below.
            If stPrivate.oldStyle.BlendLimit <> m_Style.BlendLimit OrElse stPrivate.oldStyle.BlendPeak <> m_Style.BlendPeak Then
                Areas = True
            ElseIf stPrivate.oldStyle.ValueLimit <> m_Style.ValueLimit OrElse stPrivate.oldStyle.ValuePeak <> m_Style.ValuePeak Then
                Areas = True
            ElseIf stPrivate.oldStyle.Min <> m_Style.Min OrElse stPrivate.oldStyle.Max <> m_Style.Max OrElse stPrivate.oldStyle.Border <> m_Style.Border Then
                Areas = True
            End If
        Catch ex As Exception
        End Try
        Try
            If stPrivate.bResize OrElse Areas Then
                With stPrivate.oldStyle
                    .BlendLimit = m_Style.BlendLimit
                    .BlendPeak = m_Style.BlendPeak
                    .ValueLimit = m_Style.ValueLimit
                    .ValuePeak = m_Style.ValuePeak
                    .Min = m_Style.Min
                    .Max = m_Style.Max
                    .Border = m_Style.Border
                End With
                ' Zones 0 and 1 end one blend width short of the next threshold, leaving a gap for
                ' the gradients. E.g. with a usable length of 120, Min -60, Max 0, ValueLimit -20
                ' and BlendLimit 4, zone 0 spans 0..72 and zone 1 starts at 80, so the first blend
                ' covers pixels 72..80.
                stPrivate.vValue(0) = New CValue(_VolumeToPixel(m_Style.Min), _VolumeToPixel(m_Style.ValueLimit - m_Style.BlendLimit))
                stPrivate.vValue(1) = New CValue(_VolumeToPixel(m_Style.ValueLimit), _VolumeToPixel(m_Style.ValuePeak - m_Style.BlendPeak))
                stPrivate.vValue(2) = New CValue(_VolumeToPixel(m_Style.ValuePeak), _VolumeToPixel(m_Style.Max))
                If Me.Height > Me.Width Then
                    rArea.X = m_Style.Border
                    rArea.Width = Me.Width - (m_Style.Border * 2)
                    ' Vertical pixels count up from the bottom border, so a blend rectangle's top
                    ' is where the next zone starts and its height is the gap; with the ranges
                    ' above, Height 124 and Border 2, that gives Y 42 and height 8.
                    rArea.Y = Me.Height - m_Style.Border - stPrivate.vValue(1).min
                    rArea.Height = stPrivate.vValue(1).min - stPrivate.vValue(0).max
                    stPrivate.vBlendRect(0) = rArea
                    rArea.Y = Me.Height - m_Style.Border - stPrivate.vValue(2).min
                    rArea.Height = stPrivate.vValue(2).min - stPrivate.vValue(1).max
                    stPrivate.vBlendRect(1) = rArea
                Else
                    rArea.Y = m_Style.Border
                    rArea.Height = Me.Height - (m_Style.Border * 2)
                    ' Horizontally pixels count from the left border, so X starts where the lower
                    ' zone ends.
                    rArea.X = m_Style.Border + stPrivate.vValue(0).max
                    rArea.Width = stPrivate.vValue(1).min - stPrivate.vValue(0).max
                    stPrivate.vBlendRect(0) = rArea
                    rArea.X = m_Style.Border + stPrivate.vValue(1).max
                    rArea.Width = stPrivate.vValue(2).min - stPrivate.vValue(1).max
                    stPrivate.vBlendRect(1) = rArea
                End If
            End If
            ' The bitmap must match the control's current size, so it is replaced only after a
            ' resize; the old Graphics is disposed before its bitmap.
            If stPrivate.bResize Then
                stPrivate.bResize = False
                If stPrivate.g IsNot Nothing Then
                    stPrivate.g.Dispose()
                    stPrivate.g = Nothing
                End If
                If stPrivate.bmp IsNot Nothing Then
                    stPrivate.bmp.Dispose()
                    stPrivate.bmp = Nothing
                End If
                stPrivate.bmp = New Bitmap(MyBase.Width, MyBase.Height)
                stPrivate.g = Graphics.FromImage(stPrivate.bmp)
            End If
            ' Both phases render into the same bitmap, clearing it first, and Areas is reused as
            ' the flag that decides whether a phase draws at all.
            For Phase = 1 To 2
                Areas = True
                Select Case Phase   'Phase 1 - disegno gradimento dark e area soglie  
                    Case 1
                        vColorBlend.Clear()
                        vColorBlend.Add(m_Style.ColorNormalDark)
                        vColorBlend.Add(m_Style.ColorLimitDark)
                        vColorBlend.Add(m_Style.ColorPeakDark)

                    Case 2   'Phase 2 - disegno valore sopra gradimento dark
                        ' At Min nothing is lit, so Phase 2 is skipped and only the dark scale
                        ' shows.
                        If stPrivate.Value > m_Style.Min Then
                            vColorBlend.Clear()
                            vColorBlend.Add(m_Style.ColorNormal)
                            vColorBlend.Add(m_Style.ColorLimit)
                            vColorBlend.Add(m_Style.ColorPeak)
                        Else
                            Areas = False
                        End If
                End Select
                ' Blends are drawn first and the zone fills after, so the zones overlap each
                ' gradient only along its edges.
                If Areas Then
                    stPrivate.g.Clear(Me.BackColor)
                    _BlendDraw(stPrivate.g, vColorBlend)
                    If bVertical Then
                        rArea.X = m_Style.Border
                        rArea.Width = Me.Width - (m_Style.Border * 2)
                        For N = 0 To stPrivate.vValue.Length - 1
                            ' Each zone becomes a top-down rectangle whose top is the zone's far
                            ' end measured from the bottom border; one pixel is added so
                            ' neighbouring zones touch without a gap.
                            rArea.Y = Me.Height - m_Style.Border - stPrivate.vValue(N).min
                            rArea.Height = stPrivate.vValue(N).max - stPrivate.vValue(N).min
                            rArea.Y -= rArea.Height
                            rArea.Height += 1
                            Using SB As New SolidBrush(vColorBlend(N))
                                stPrivate.g.FillRectangle(SB, rArea)
                            End Using
                        Next
                    Else
                        rArea.Y = m_Style.Border
                        rArea.Height = Me.Height - (m_Style.Border * 2)
                        For N = 0 To stPrivate.vValue.Length - 1
                            ' Horizontally a zone starts at its near end from the left border,
                            ' with one extra pixel of width for the same reason.
                            rArea.X = m_Style.Border + stPrivate.vValue(N).min
                            rArea.Width = stPrivate.vValue(N).max - stPrivate.vValue(N).min + 1
                            Using SB As New SolidBrush(vColorBlend(N))
                                stPrivate.g.FillRectangle(SB, rArea)
                            End Using
                        Next
                    End If
                    'se richiesto disegno delimitatori
                    _BlockLine(stPrivate.g)

                    Select Case Phase
                        Case 1  'disegno totale alpha dark channel
                            ' Phase 1 paints the whole dark bitmap over the control.
                            e.Graphics.DrawImage(stPrivate.bmp, 0, 0)

                        Case 2     'disegno valore
                            If bVertical Then
                                ' Phase 2 copies only the slice from the scale start up to the
                                ' current level, reusing the X and Width, or the Y and Height,
                                ' left over from the zone loop. E.g. Height 200, Border 2, zone 0
                                ' starting at 0 and a level of 98 pixels give rows 100 to 197.
                                rArea.Y = Me.Height - m_Style.Border - stPrivate.vValue(0).min
                                rArea.Height = _VolumeToPixel(stPrivate.Value) - stPrivate.vValue(0).min
                                rArea.Y -= rArea.Height
                            Else
                                rArea.X = m_Style.Border + stPrivate.vValue(0).min
                                rArea.Width = _VolumeToPixel(stPrivate.Value) - stPrivate.vValue(0).min
                            End If
                            ' Source and destination rectangles are identical, so the lit slice
                            ' lands exactly over its dark counterpart.
                            e.Graphics.DrawImage(stPrivate.bmp, rArea, rArea, GraphicsUnit.Pixel)
                    End Select
                End If
            Next
        Catch ex As Exception
        End Try
        vColorBlend.Clear()
    End Sub
    ''' <summary>
    ''' This uses the same linear mapping as the meter's _VolumeToPixel, over this bar's long side
    ''' minus both borders and capped at that length.
    ''' </summary>
    Private Function _VolumeToPixel(Value As Single) As Integer
        Dim AreaMaxPixel As Integer = Math.Max(Me.Height, Me.Width) - (m_Style.Border * 2), AreaPosPixel As Integer
        AreaPosPixel = AreaMaxPixel * (Value - m_Style.Min) / (m_Style.Max - m_Style.Min)
        Return Math.Min(AreaPosPixel, AreaMaxPixel)
    End Function
    ''' <summary>
    ''' Gradients are drawn only for blends with a positive width. Vertical gradients run top to
    ''' bottom, so the start and end colours are swapped to put the higher zone's colour at the top;
    ''' horizontal ones run left to right from the lower zone's colour. vColor needs at least three
    ''' colours, as both phases of OnPaint supply.
    ''' </summary>
    Private Sub _BlendDraw(g As Graphics, vColor As List(Of Color))
        Dim lgC As LinearGradientMode, iColorStart As Integer, iColorEnd As Integer
        If m_Style.BlendLimit > 0 OrElse m_Style.BlendPeak > 0 Then
            If Me.Height > Me.Width Then
                lgC = LinearGradientMode.Vertical
                iColorStart = 1
                iColorEnd = 0
            Else
                lgC = LinearGradientMode.Horizontal
                iColorStart = 0
                iColorEnd = 1
            End If

            If m_Style.BlendLimit > 0 Then
                Using LGB As New LinearGradientBrush(stPrivate.vBlendRect(0), vColor(iColorStart), vColor(iColorEnd), lgC)
                    g.FillRectangle(LGB, stPrivate.vBlendRect(0))
                End Using
            End If
            If m_Style.BlendPeak > 0 Then
                Using LGB As New LinearGradientBrush(stPrivate.vBlendRect(1), vColor(iColorStart + 1), vColor(iColorEnd + 1), lgC)
                    g.FillRectangle(LGB, stPrivate.vBlendRect(1))
                End Using
            End If
        End If
    End Sub
    ''' <summary>
    ''' Stripes BlockDistance pixels thick are painted every BlockSize plus BlockDistance pixels
    ''' along the long side, the first one BlockSize pixels past the border, until the position
    ''' reaches the usable length. E.g. Border 2, BlockSize 4 and BlockDistance 1 put stripes at 6,
    ''' 11, 16 and so on.
    ''' </summary>
    Private Sub _BlockLine(g As Graphics)
        Dim Max As Integer, N As Integer, Area As Rectangle, cBorder As Color
        If m_Style.BlockSize > 0 AndAlso m_Style.BlockDistance > 0 Then
            Max = Math.Max(Me.Height, Me.Width) - (m_Style.Border * 2)
            N = m_Style.Border + m_Style.BlockSize
            ' A transparent or empty separator colour falls back to the back colour, so the gaps
            ' look cut out of the bar.
            If m_Style.ColorBlockSeparator.Equals(Color.Transparent) OrElse m_Style.ColorBlockSeparator.Equals(Color.Empty) Then
                cBorder = Me.BackColor
            Else
                cBorder = m_Style.ColorBlockSeparator
            End If
            Using SB As New SolidBrush(cBorder)
                If Me.Height > Me.Width Then
                    Area.X = m_Style.Border
                    Area.Width = Me.Width - (m_Style.Border * 2)
                    Area.Height = m_Style.BlockDistance
                    While N < Max
                        ' Vertically the position counts up from the bottom edge, so each stripe
                        ' starts N pixels above it and extends BlockDistance pixels downward.
                        Area.Y = Me.Height - N
                        g.FillRectangle(SB, Area)
                        N += m_Style.BlockDistance + m_Style.BlockSize
                    End While
                Else
                    Area.Y = m_Style.Border
                    Area.Height = Me.Height - (m_Style.Border * 2)
                    Area.Width = m_Style.BlockDistance
                    While N < Max
                        Area.X = N
                        g.FillRectangle(SB, Area)
                        N += m_Style.BlockDistance + m_Style.BlockSize
                    End While
                End If
            End Using
        End If
    End Sub
End Class
End Namespace
