' Hosts a row of ExAudioMeterChannel bars inside one control and draws a text label scale beside
' them. One ExAudioMeterStyle decides the channel count, label side and value range. The _Style
' setter passes that style to each channel, and _ChannelsCreate adds or removes bars to match.
' _ChannelsLocate then measures the labels and splits the remaining space evenly among the bars.
' OnLayout and OnPaint re-check the layout first, so style edits made in place are still picked
' up. Callers feed levels through _Level by channel index, and a double-click on any bar is raised
' again as the meter's own DoubleClick.
Namespace _AudioMeter
Partial Public Class ExAudioMeter
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' stPrivate caches what _ChannelsLocate measured: the largest label width and height, and the
    ''' label side the current layout was built for, which _ChannelsCheck compares against.
    ''' </summary>
    Dim m_Style As New ExAudioMeterStyle, stPrivate As New CPrivate
    Dim vChannels As New List(Of ExAudioMeterChannel)
    ''' <summary>
    ''' Each entry's Value is the scale position passed to _VolumeToPixel and its Text is what gets
    ''' drawn, so the two are independent; Size is filled in by _ChannelsLocate from the measured
    ''' text.
    ''' </summary>
    Public vLabels As New List(Of CLabels)
    Private Class CPrivate
        Public labelWidth As Integer, labelHeight As Integer, showLabels As ExAudioMeterStyle.EnumLabels
    End Class
    Public Class CLabels
        Public Value As Single, Text As String = "", Size As Size
        Public Sub New(Value As Single, Text As String)
            Me.Value = Value
            Me.Text = Text
        End Sub
    End Class

    <System.ComponentModel.Category("Appearance"), System.ComponentModel.Description("Stile controllo")>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)>
    Public Property _Style() As ExAudioMeterStyle
        Get
            Return m_Style
        End Get
        Set(ByVal value As ExAudioMeterStyle)
            If value Is Nothing Then Return
            Dim N As Integer, Create As Boolean
            ' Only a change in channel count or label side needs bars to be added, removed or
            ' relaid out; other style changes are left to a repaint.
            If m_Style.Channels <> value.Channels OrElse m_Style.ShowLabels <> value.ShowLabels Then Create = True
            m_Style = value
            ' The same style object is handed to every channel, so the meter and its bars read one
            ' shared instance and later in-place edits reach all of them.
            For N = 0 To vChannels.Count - 1
                vChannels(N)._Style = m_Style
            Next
            If Create Then _ChannelsCreate()
            MyBase.Invalidate()
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        Me.BackColor = Color.Black
        Me.ForeColor = Color.White
        ' Each label is placed by its first argument through _VolumeToPixel and shows its second
        ' argument as text.
        vLabels.Add(New CLabels(-6, "12"))
        vLabels.Add(New CLabels(-18, "0 dB"))
        vLabels.Add(New CLabels(-30, "-12"))
        vLabels.Add(New CLabels(-42, "-24"))
        vLabels.Add(New CLabels(-66, "-48"))
        vLabels.Add(New CLabels(-90, "-72"))

        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or _
               ControlStyles.ResizeRedraw Or _
               ControlStyles.DoubleBuffer Or _
               ControlStyles.UserPaint Or _
               ControlStyles.Selectable Or _
               ControlStyles.StandardClick Or _
               ControlStyles.SupportsTransparentBackColor _
         , True)
        ' Channels are built here so the control has bars before its first layout or paint.
        _ChannelsCreate()
    End Sub
    ''' <summary>
    ''' Indices outside 0 to channel count minus one are ignored, and any exception raised by the
    ''' channel is swallowed.
    ''' </summary>
    Public Sub _Level(Index As Integer, Value As Single)
        Try
            If Index >= 0 AndAlso Index < vChannels.Count Then vChannels(Index)._Level(Value)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Element N drives channel N; elements past the channel count are dropped by the range check
    ''' in the indexed overload, and a shorter array leaves the remaining channels at their last
    ''' level.
    ''' </summary>
    Public Sub _Level(vValue() As Single)
        Dim N As Integer
        For N = 0 To vValue.Length - 1
            _Level(N, vValue(N))
        Next
    End Sub
    ''' <summary>
    ''' Channels are trimmed from and appended to the end, so bars that survive keep their index and
    ''' current level. New bars get their style, colour and position only in _ChannelsLocate, which
    ''' is why it runs last.
    ''' </summary>
    Public Sub _ChannelsCreate()
        While vChannels.Count > m_Style.Channels
            ' The channel leaves the list before Dispose, whose layout may check the count again, and
            ' the handler is detached so the discarded channel keeps no delegate to this control.
            With vChannels(vChannels.Count - 1)
                vChannels.RemoveAt(vChannels.Count - 1)
                RemoveHandler .DoubleClick, AddressOf Execute_DoubleClick_Channel
                .Dispose()
            End With
        End While
        While vChannels.Count < m_Style.Channels
            vChannels.Add(New ExAudioMeterChannel)
            ' Hooking DoubleClick lets a double-click on a bar surface as the meter's own
            ' DoubleClick through Execute_DoubleClick_Channel.
            AddHandler vChannels(vChannels.Count - 1).DoubleClick, AddressOf Execute_DoubleClick_Channel
            Me.Controls.Add(vChannels(vChannels.Count - 1))
        End While
        _ChannelsLocate()
    End Sub
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
        ' A new size changes each bar's share of space and every label's pixel position, so the
        ' layout is redone and the label area repainted.
        _ChannelsLocate()
        MyBase.Invalidate()
    End Sub
    ''' <summary>
    ''' A PropertyGrid or designer code may change Channels or ShowLabels in place, past the _Style
    ''' setter, so a layout that no longer matches them is rebuilt before laying out or painting.
    ''' </summary>
    Private Sub _ChannelsCheck()
        If vChannels.Count <> m_Style.Channels OrElse stPrivate.showLabels <> m_Style.ShowLabels Then _ChannelsCreate()
    End Sub
    Protected Overrides Sub OnLayout(ByVal e As System.Windows.Forms.LayoutEventArgs)
        _ChannelsCheck()
        MyBase.OnLayout(e)
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        _ChannelsCheck()
        MyBase.OnPaint(e)
        If m_Style.ShowLabels <> ExAudioMeterStyle.EnumLabels.None AndAlso vLabels.Count > 0 Then
            ' Orientation follows the same rule as the channels: taller than wide is vertical, so
            ' a square control lays out horizontally.
            Dim bVertical As Boolean = (Me.Height > Me.Width), N As Integer, X As Integer, Y As Integer, L As Integer, R As Integer, T As Integer, TextPadding As Integer = 0, B As Integer
            Using SB As New SolidBrush(Me.ForeColor), P As New Pen(Me.ForeColor)
                For N = 0 To vLabels.Count - 1
                    Select Case m_Style.ShowLabels
                        Case ExAudioMeterStyle.EnumLabels.Left
                            If bVertical Then
                                X = m_Style.Border
                                ' In vertical mode the scale runs upward from the bottom border;
                                ' e.g. Height 200, Border 2 and a label pixel of 98 give Y = 100,
                                ' and half the text height is then subtracted to centre the text
                                ' on that mark.
                                Y = Me.Height - m_Style.Border - _VolumeToPixel(vLabels(N).Value)
                                L = stPrivate.labelWidth - TextPadding
                                T = Y
                                R = stPrivate.labelWidth
                                B = Y
                                Y -= vLabels(N).Size.Height / 2
                            Else
                                ' Horizontally the scale runs left to right and the labels sit
                                ' along the top border; half the text width is taken off X to
                                ' centre each label over its mark.
                                X = _VolumeToPixel(vLabels(N).Value)
                                Y = m_Style.Border
                                L = X
                                T = stPrivate.labelWidth - TextPadding
                                R = X
                                B = T
                                X -= vLabels(N).Size.Width / 2
                            End If

                        Case ExAudioMeterStyle.EnumLabels.Right
                            ' Right labels start at the right edge of the last channel, so with no
                            ' channel they have no place and are not drawn.
                            If vChannels.Count = 0 Then Exit For
                            If bVertical Then
                                ' Right-hand labels start just past the last bar's right edge,
                                ' which _ChannelsLocate leaves free because bars start at X 0 when
                                ' labels are not on the left.
                                X = vChannels(vChannels.Count - 1).Left + vChannels(vChannels.Count - 1).Width
                                Y = Me.Height - m_Style.Border - _VolumeToPixel(vLabels(N).Value)
                                L = X
                                T = Y
                                R = X + TextPadding
                                B = Y
                                X += TextPadding
                                Y -= vLabels(N).Size.Height / 2
                            Else
                                X = _VolumeToPixel(vLabels(N).Value)
                                ' Horizontally the labels start just below the last bar's bottom
                                ' edge.
                                Y = vChannels(vChannels.Count - 1).Top + vChannels(vChannels.Count - 1).Height
                                L = X
                                T = vLabels(N).Size.Width - TextPadding
                                R = X
                                B = T
                                X -= vLabels(N).Size.Width / 2
                            End If
                    End Select
                    ' A failure drawing one label is swallowed so the remaining labels are still
                    ' drawn.
                    Try
                        e.Graphics.DrawString(vLabels(N).Text, Me.Font, SB, X, Y)
                    Catch ex As Exception
                    End Try
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The channel sender is dropped and the meter raises its own DoubleClick, so handlers see the
    ''' meter as the sender.
    ''' </summary>
    Private Sub Execute_DoubleClick_Channel(sender As Object, e As EventArgs)
        MyBase.OnDoubleClick(e)
    End Sub
    ''' <summary>
    ''' Maps a value linearly from Min..Max onto the long side minus both borders and caps it at
    ''' that length; values below Min are not capped and go negative. E.g. Height 200, Width 40,
    ''' Border 2, Min -60, Max 0 and Value -30 give 196 * 30 / 60 = 98. The Single result is rounded
    ''' to Integer on assignment, and the formula matches the channel's own mapping over the same
    ''' long side.
    ''' </summary>
    Private Function _VolumeToPixel(Value As Single) As Integer
        Dim AreaMaxPixel As Integer = Math.Max(Me.Height, Me.Width) - (m_Style.Border * 2), AreaPosPixel As Integer
        AreaPosPixel = AreaMaxPixel * (Value - m_Style.Min) / (m_Style.Max - m_Style.Min)
        Return Math.Min(AreaPosPixel, AreaMaxPixel)
    End Function
    Private Sub _ChannelsLocate()
        ' This is recorded before the early return, so _ChannelsCheck treats the label side as
        ' handled even when there are no channels.
        stPrivate.showLabels = m_Style.ShowLabels
        If m_Style.Channels <= 0 Then Return
        Dim N As Integer, bVertical As Boolean, Size As New Size, Point As New Point, SizeText As Size
        ' Label space is reset each time; with labels off it stays 0 and the bars take the whole
        ' control.
        stPrivate.labelWidth = 0
        stPrivate.labelHeight = 0
        If m_Style.ShowLabels <> ExAudioMeterStyle.EnumLabels.None Then
            For N = 0 To vLabels.Count - 1
                ' Text is measured with the current Font, which is why OnFontChanged runs this
                ' again; the largest width and height become the reserved strip.
                SizeText = System.Windows.Forms.TextRenderer.MeasureText(vLabels(N).Text, Me.Font)
                vLabels(N).Size.Width = SizeText.Width
                vLabels(N).Size.Height = SizeText.Height
                With vLabels(N).Size
                    stPrivate.labelWidth = Math.Max(stPrivate.labelWidth, .Width)
                    stPrivate.labelHeight = Math.Max(stPrivate.labelHeight, .Height)
                End With
            Next
        End If
        bVertical = (Me.Height > Me.Width)
        If bVertical Then
            ' Integer division spreads the space left after the label strip evenly; e.g. Width
            ' 100, label width 24 and 2 channels give bars 38 wide at X 24 and 62 with Left
            ' labels, or at 0 and 38 with Right labels, which then start at 76.
            Size.Width = (Me.Width - stPrivate.labelWidth) \ m_Style.Channels
            Size.Height = Me.Height
            If m_Style.ShowLabels = ExAudioMeterStyle.EnumLabels.Left Then Point.X = stPrivate.labelWidth
        Else
            ' Horizontally the bars are stacked top to bottom and share the height left after one
            ' label row, which is reserved at the top only for Left labels.
            Size.Height = (Me.Height - stPrivate.labelHeight) \ m_Style.Channels
            Size.Width = Me.Width
            If m_Style.ShowLabels = ExAudioMeterStyle.EnumLabels.Left Then Point.Y = stPrivate.labelHeight
        End If

        For N = 0 To vChannels.Count - 1
            With vChannels(N)
                ' Colour, style and visibility are reapplied to each bar on every layout, which is
                ' where bars added by _ChannelsCreate first receive them.
                .BackColor = Me.BackColor
                ._Style = m_Style
                .Visible = True
                .Size = Size
                .Location = Point
            End With
            If bVertical Then
                Point.X += Size.Width
            Else
                Point.Y += Size.Height
            End If
        Next
    End Sub
    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        ' Label text sizes depend on the font, so they are measured again and the layout redone.
        _ChannelsLocate()
        MyBase.Invalidate()
    End Sub
End Class
End Namespace
