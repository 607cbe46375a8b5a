Imports System.IO
Imports System.Xml.Serialization
Imports ElreFen._AudioMeter

Public Class ExAudioMeterTests
    ''' <summary>
    ''' The colour painted at the level Value of a vertical channel, from its bottom border up.
    ''' </summary>
    Private Function ColorAt(oChannel As Control, oStyle As ExAudioMeterStyle, Value As Single) As Color
        Using oBmp As New Bitmap(oChannel.Width, oChannel.Height)
            oChannel.DrawToBitmap(oBmp, New Rectangle(Point.Empty, oChannel.Size))
            ' The level runs over the channel height minus a border at top and bottom. Value is
            ' scaled linearly from Min to Max over that area and measured up from the bottom
            ' border; for example, a 100-pixel area from -60 to 20 puts -20 at 50 pixels up.
            Dim iArea As Integer = oChannel.Height - oStyle.Border * 2
            Dim iPos As Integer = CInt(iArea * (Value - oStyle.Min) / (oStyle.Max - oStyle.Min))
            Return oBmp.GetPixel(oChannel.Width \ 2, oChannel.Height - oStyle.Border - iPos)
        End Using
    End Function

    <Fact>
    Public Sub Level_FillsEachChannelInItsColourZones()
        Dim oMeter As New ExAudioMeter With {.Size = New Size(40, 182)}
        ' With no gap between blocks, the sampled pixel never falls on a separator, so it shows
        ' the zone colour.
        oMeter._Style.BlockDistance = 0
        Using oForm = Host(oMeter)
            Dim oStyle = oMeter._Style
            Dim oLeft = oMeter.Controls(0), oRight = oMeter.Controls(1)
            ' Only channel 0 is set, to 0. Below the level it shows the lit zone colours (lime,
            ' yellow, red by height); above it the dark peak colour. The untouched right channel
            ' stays all dark.
            oMeter._Level(0, 0)
            Pump()
            Assert.Equal(Color.Lime.ToArgb(), ColorAt(oLeft, oStyle, -40).ToArgb())
            Assert.Equal(Color.Yellow.ToArgb(), ColorAt(oLeft, oStyle, -15).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), ColorAt(oLeft, oStyle, -3).ToArgb())
            Assert.Equal(Color.DarkRed.ToArgb(), ColorAt(oLeft, oStyle, 20).ToArgb())
            Assert.Equal(Color.DarkGreen.ToArgb(), ColorAt(oRight, oStyle, -40).ToArgb())

            ' The array sets the channels in order: the left at -100 is dark throughout and the
            ' right at 25 lights its peak zone at 20. The third value has no channel to go to and
            ' must not break the call.
            oMeter._Level({-100.0F, 25.0F, 5.0F})
            Pump()
            Assert.Equal(Color.DarkGreen.ToArgb(), ColorAt(oLeft, oStyle, -40).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), ColorAt(oRight, oStyle, 20).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub ShowLabelsAndChannels_LayTheMeterOutAgain()
        Dim oMeter As New ExAudioMeter With {.Size = New Size(120, 200)}
        ' Changed in place, as a form's designer code does.
        oMeter._Style.Channels = 3
        oMeter._Style.ShowLabels = ExAudioMeterStyle.EnumLabels.Left
        Using oForm = Host(oMeter)
            Dim oFirst = oMeter.Controls(0), oLast = oMeter.Controls(2)
            Assert.True(oFirst.Left > 20)
            Assert.True(HasText(oMeter, 0, oFirst.Left))

            ' Assigning a new style through the setter lays the meter out at once, so the
            ' right-hand labels are in place before any paint.
            oMeter._Style = New ExAudioMeterStyle With {.Channels = 3, .ShowLabels = ExAudioMeterStyle.EnumLabels.Right}
            Assert.Equal(0, oFirst.Left)
            Assert.True(oLast.Right < oMeter.Width - 20)
            Assert.True(HasText(oMeter, oLast.Right, oMeter.Width))

            ' In place on a shown meter, as a PropertyGrid does: the next paint lays it out again.
            oMeter._Style.ShowLabels = ExAudioMeterStyle.EnumLabels.None
            oMeter.Invalidate()
            Pump()
            Assert.Equal(oMeter.Width, oLast.Right)

            ' Fewer channels, in place and through the setter, leave that many channel bars.
            oMeter._Style.Channels = 2
            oMeter.Invalidate()
            Pump()
            Assert.Equal(2, oMeter.Controls.Count)
            oMeter._Style = New ExAudioMeterStyle With {.Channels = 1}
            Assert.Equal(1, oMeter.Controls.Count)
            ' With no channel at all, right labels have no place, and the meter still paints.
            oMeter._Style = New ExAudioMeterStyle With {.Channels = 0, .ShowLabels = ExAudioMeterStyle.EnumLabels.Right}
            Assert.False(HasText(oMeter, 0, oMeter.Width))
        End Using
    End Sub

    ''' <summary>
    ''' True when the meter paints some pixel in its ForeColor between the two X positions.
    ''' </summary>
    Private Function HasText(oMeter As ExAudioMeter, iFrom As Integer, iTo As Integer) As Boolean
        Using oBmp As New Bitmap(oMeter.Width, oMeter.Height)
            oMeter.DrawToBitmap(oBmp, New Rectangle(Point.Empty, oMeter.Size))
            ' Every column from iFrom up to iTo minus one is scanned over the full height; one
            ' pixel exactly equal to ForeColor counts as text.
            For x As Integer = iFrom To iTo - 1
                For y As Integer = 0 To oMeter.Height - 1
                    If oBmp.GetPixel(x, y).ToArgb() = oMeter.ForeColor.ToArgb() Then Return True
                Next
            Next
        End Using
        Return False
    End Function

    <Fact>
    Public Sub Style_WriteXmlReadXml_KeepsEverySetting()
        Dim oStyle As New ExAudioMeterStyle With {
            .Channels = 4, .Border = 3, .Min = -50, .Max = 10, .AudioModifier = True,
            .BlockDistance = 1, .BlockSize = 4,
            .ColorNormal = Color.Blue, .ColorLimit = Color.FromArgb(128, 1, 2, 3), .ColorPeak = Color.Pink,
            .ColorNormalDark = Color.Navy, .ColorLimitDark = Color.Brown, .ColorPeakDark = Color.Maroon,
            .ColorBlockSeparator = Color.Gray, .ValueLimit = -20.5F, .ValuePeak = -3,
            .BlendLimit = 2, .BlendPeak = 1, .ShowLabels = ExAudioMeterStyle.EnumLabels.Right}
        ' Every property is set away from its default, so a property the XML round trip drops or
        ' changes fails the comparison below.
        Dim oSerializer As New XmlSerializer(GetType(ExAudioMeterStyle))
        Dim oWriter As New StringWriter()
        oSerializer.Serialize(oWriter, oStyle)
        Dim oRead = DirectCast(oSerializer.Deserialize(New StringReader(oWriter.ToString())), ExAudioMeterStyle)
        For Each oProp In GetType(ExAudioMeterStyle).GetProperties()
            ' Each public property is compared with Object.Equals. For Color, that compares more
            ' than the ARGB value, so named colours and the half-transparent ColorLimit must come
            ' back exactly as they were set.
            Assert.True(Object.Equals(oProp.GetValue(oStyle), oProp.GetValue(oRead)), oProp.Name)
        Next
    End Sub
End Class
