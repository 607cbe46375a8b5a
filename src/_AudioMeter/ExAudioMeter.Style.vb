' Holds the display settings for an audio meter: channel count, value range, block geometry, the
' value thresholds with their blend distances, colours and label placement. It keeps them in
' fields that the designer-facing properties read and write. The same fields are saved and loaded
' as XML through IXmlSerializable. WriteXml emits one child element per setting, and ReadXml looks
' each one up by name, so element order does not matter. Colours pass through a pair of private
' helpers that turn them into a name or an "A;R;G;B" string and back, so both sides must agree on
' that format.
Imports System

Namespace _AudioMeter

    ''' <summary>
    ''' Stile di base per le gui
    ''' </summary>
    <System.ComponentModel.TypeConverter(GetType(ExAudioMeterStyleTypeConverter))> _
    Public Class ExAudioMeterStyle
        Implements System.Xml.Serialization.IXmlSerializable

        ''' <summary>
        ''' Every setting keeps its field initializer, so a fresh style already matches each
        ''' property's DefaultValue attribute. For example, Channels is 2, Min is -60 and ColorPeak
        ''' is Red.
        ''' </summary>
        Public Sub New()
        End Sub

#Region " Private... "

        ''' <summary>
        ''' These fields are the only storage for the settings. The properties, ReadXml and WriteXml
        ''' all read and write them directly.
        ''' </summary>
        Private m_Channels As Integer = 2
        Private m_BlockDistance As Integer = 2
        Private m_BlockSize As Integer = 6
        ''' <summary>
        ''' These are the lower and upper ends of the value range, by default -60 and 30. Nothing in
        ''' this class checks that Min stays below Max.
        ''' </summary>
        Private m_Min As Single = -60
        Private m_Max As Single = 30

        ''' <summary>
        ''' Each bright colour has a matching dark field below (Lime/DarkGreen, Yellow/Olive,
        ''' Red/DarkRed). All six are serialized the same way.
        ''' </summary>
        Private m_ColorNormal As Color = Color.Lime
        Private m_ColorLimit As Color = Color.Yellow
        Private m_ColorPeak As Color = Color.Red

        Private m_ColorNormalDark As Color = Color.DarkGreen
        Private m_ColorLimitDark As Color = Color.Olive
        Private m_ColorPeakDark As Color = Color.DarkRed

        ''' <summary>
        ''' Transparent is a known colour, so _ColorToString writes it by name rather than as
        ''' numbers.
        ''' </summary>
        Private m_ColorBlockSeparator As Color = Color.Transparent

        ''' <summary>
        ''' With the defaults, the limit threshold (-18) sits below the peak threshold (-6), and
        ''' both fall inside Min..Max. No setter enforces that order.
        ''' </summary>
        Private m_ValueLimit As Single = -18
        Private m_ValuePeak As Single = -6

        Private m_BlendLimit As Single = 6
        Private m_BlendPeak As Single = 6

        Private m_Border As Integer = 2

        Private m_AudioModifier As Boolean = False

        ''' <summary>
        ''' This field has no initializer, so it starts at the enum's first member, None (0), which
        ''' is what DefaultValue(0) on ShowLabels describes.
        ''' </summary>
        Private m_ShowLabels As EnumLabels

#End Region

#Region " Enumerators... "

        ''' <summary>
        ''' The members take the implicit values 0, 1 and 2. Those numbers, not the names, are what
        ''' WriteXml writes and ReadXml parses.
        ''' </summary>
        Public Enum EnumLabels
            None
            Left
            Right
        End Enum

#End Region

#Region " Properties... "

        ''' <summary>
        ''' Category, DefaultValue and Description feed the property grid. When the current value
        ''' equals DefaultValue, the designer shows it as not modified, and Reset can return the
        ''' property to that value.
        ''' </summary>
        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(2)> _
        <System.ComponentModel.Description("Numero canali massimi")> _
        Public Property Channels() As Integer
            Get
                Return m_Channels
            End Get
            Set(Value As Integer)
                ' Any Integer is accepted here, including zero or negatives. Callers that draw
                ' with this value must cope with that.
                If m_Channels <> Value Then m_Channels = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(2)> _
        <System.ComponentModel.Description("Bordo")> _
        Public Property Border() As Integer
            Get
                Return m_Border
            End Get
            Set(Value As Integer)
                If m_Border <> Value Then m_Border = Value
            End Set
        End Property

        ''' <summary>
        ''' DefaultValue must be given as Single (-60.0F) so that its type matches the property when
        ''' the designer compares them.
        ''' </summary>
        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(-60.0F)> _
        <System.ComponentModel.Description("Valore minimo")> _
        Public Property Min() As Single
            Get
                Return m_Min
            End Get
            Set(Value As Single)
                If m_Min <> Value Then m_Min = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(30.0F)> _
        <System.ComponentModel.Description("Valore massimo")> _
        Public Property Max() As Single
            Get
                Return m_Max
            End Get
            Set(Value As Single)
                If m_Max <> Value Then m_Max = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(False)> _
        <System.ComponentModel.Description("Consente di modificare audio")> _
        Public Property AudioModifier() As Boolean
            Get
                Return m_AudioModifier
            End Get
            Set(Value As Boolean)
                m_AudioModifier = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(2)> _
        <System.ComponentModel.Description("Distanza tra blocchi")> _
        Public Property BlockDistance() As Integer
            Get
                Return m_BlockDistance
            End Get
            Set(Value As Integer)
                If m_BlockDistance <> Value Then m_BlockDistance = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(6)> _
        <System.ComponentModel.Description("Dimensione blocchi")> _
        Public Property BlockSize() As Integer
            Get
                Return m_BlockSize
            End Get
            Set(Value As Integer)
                If m_BlockSize <> Value Then m_BlockSize = Value
            End Set
        End Property

        ''' <summary>
        ''' This DefaultValue form passes the colour name as text, which the designer turns into a
        ''' Color through the Color type converter.
        ''' </summary>
        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(GetType(Color), "Yellow")> _
        <System.ComponentModel.Description("Colore limite")> _
        Public Property ColorLimit() As Color
            Get
                Return m_ColorLimit
            End Get
            Set(Value As Color)
                m_ColorLimit = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(GetType(Color), "Red")> _
        <System.ComponentModel.Description("Colore picco")> _
        Public Property ColorPeak() As Color
            Get
                Return m_ColorPeak
            End Get
            Set(Value As Color)
                m_ColorPeak = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(GetType(Color), "Lime")> _
        <System.ComponentModel.Description("Colore normale")> _
        Public Property ColorNormal() As Color
            Get
                Return m_ColorNormal
            End Get
            Set(Value As Color)
                m_ColorNormal = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(GetType(Color), "Olive")> _
        <System.ComponentModel.Description("Colore limite scuro")> _
        Public Property ColorLimitDark() As Color
            Get
                Return m_ColorLimitDark
            End Get
            Set(Value As Color)
                m_ColorLimitDark = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(GetType(Color), "DarkRed")> _
        <System.ComponentModel.Description("Colore picco scuro")> _
        Public Property ColorPeakDark() As Color
            Get
                Return m_ColorPeakDark
            End Get
            Set(Value As Color)
                m_ColorPeakDark = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(GetType(Color), "DarkGreen")> _
        <System.ComponentModel.Description("Colore normale scuro")> _
        Public Property ColorNormalDark() As Color
            Get
                Return m_ColorNormalDark
            End Get
            Set(Value As Color)
                m_ColorNormalDark = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(GetType(Color), "Transparent")> _
        <System.ComponentModel.Description("Colore separatore blocchi")> _
        Public Property ColorBlockSeparator() As Color
            Get
                Return m_ColorBlockSeparator
            End Get
            Set(Value As Color)
                m_ColorBlockSeparator = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(-18.0F)> _
        <System.ComponentModel.Description("Valore limite")> _
        Public Property ValueLimit() As Single
            Get
                Return m_ValueLimit
            End Get
            Set(Value As Single)
                m_ValueLimit = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(-6.0F)> _
        <System.ComponentModel.Description("Valore picco")> _
        Public Property ValuePeak() As Single
            Get
                Return m_ValuePeak
            End Get
            Set(Value As Single)
                m_ValuePeak = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(6.0F)> _
        <System.ComponentModel.Description("Distanza sfumata limite")> _
        Public Property BlendLimit() As Single
            Get
                Return m_BlendLimit
            End Get
            Set(Value As Single)
                m_BlendLimit = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(6.0F)> _
        <System.ComponentModel.Description("Distanza sfumata picco")> _
        Public Property BlendPeak() As Single
            Get
                Return m_BlendPeak
            End Get
            Set(Value As Single)
                m_BlendPeak = Value
            End Set
        End Property

        <System.ComponentModel.Category("Appearance")> _
        <System.ComponentModel.DefaultValue(0)> _
        <System.ComponentModel.Description("Visualizza etichette")> _
        Public Property ShowLabels() As EnumLabels
            Get
                Return m_ShowLabels
            End Get
            Set(Value As EnumLabels)
                m_ShowLabels = Value
            End Set
        End Property

#End Region

#Region " Public method... "

        ''' <summary>
        ''' This returns a new, empty schema object instead of describing the element layout.
        ''' </summary>
        Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
            Return New System.Xml.Schema.XmlSchema
        End Function

        ''' <summary>
        ''' An existing instance is updated in place. Only settings whose element is present are
        ''' changed, and all others keep their current values.
        ''' </summary>
        Public Sub ReadXml(reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml

            Dim oDoc As New System.Xml.XmlDocument
            ' The whole XML is loaded into a DOM so each setting can be found by tag name,
            ' independent of the order WriteXml used.
            oDoc.Load(reader)

            Dim oChannels As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("Channels")
            ' GetElementsByTagName searches all descendants, and only the first match is used.
            ' When the element is absent, the field is left untouched.
            If oChannels.Count > 0 Then
                ' TryParse writes straight into the field. If the element exists but its text is
                ' not a valid Integer, TryParse sets the field to 0 rather than leaving the old
                ' value.
                Integer.TryParse(oChannels.Item(0).InnerText, Me.m_Channels)
            End If
            oChannels = Nothing

            Dim oBorder As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("Border")
            If oBorder.Count > 0 Then
                Integer.TryParse(oBorder.Item(0).InnerText, Me.m_Border)
            End If
            oBorder = Nothing

            Dim oAudioModifier As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("AudioModifier")
            If oAudioModifier.Count > 0 Then
                ' Only the exact text "1" gives True. "0", "true", an empty element or anything
                ' else gives False, which matches the "1"/"0" that WriteXml writes.
                Me.m_AudioModifier = (oAudioModifier.Item(0).InnerText = "1")
            End If
            oAudioModifier = Nothing

            Dim oBlendLimit As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("BlendLimit")
            If oBlendLimit.Count > 0 Then
                ' TryParse without a format provider uses the current culture, so decimal
                ' separators in these Single values are read by that culture's rules.
                Single.TryParse(oBlendLimit.Item(0).InnerText, Me.m_BlendLimit)
            End If
            oBlendLimit = Nothing
            Dim oBlendPeak As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("BlendPeak")
            If oBlendPeak.Count > 0 Then
                Single.TryParse(oBlendPeak.Item(0).InnerText, Me.m_BlendPeak)
            End If
            oBlendPeak = Nothing

            ' The element name is MinValue (and MaxValue below), not Min and Max. It must stay in
            ' step with the names in WriteXml.
            Dim oMinValue As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("MinValue")
            If oMinValue.Count > 0 Then
                Single.TryParse(oMinValue.Item(0).InnerText, Me.m_Min)
            End If
            oMinValue = Nothing
            Dim oMaxValue As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("MaxValue")
            If oMaxValue.Count > 0 Then
                Single.TryParse(oMaxValue.Item(0).InnerText, Me.m_Max)
            End If
            oMaxValue = Nothing

            Dim oBlockSize As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("BlockSize")
            If oBlockSize.Count > 0 Then
                Integer.TryParse(oBlockSize.Item(0).InnerText, Me.m_BlockSize)
            End If
            oBlockSize = Nothing

            Dim oBlockDistance As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("BlockDistance")
            If oBlockDistance.Count > 0 Then
                Integer.TryParse(oBlockDistance.Item(0).InnerText, Me.m_BlockDistance)
            End If
            oBlockDistance = Nothing

            Dim oColorLimit As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("ColorLimit")
            If oColorLimit.Count > 0 Then
                ' Unlike the numeric settings, a malformed colour is not ignored. _ColorFromString
                ' can throw, and the exception leaves ReadXml with only the settings read so far
                ' applied.
                Me.m_ColorLimit = Me._ColorFromString(oColorLimit.Item(0).InnerText)
            End If
            oColorLimit = Nothing

            Dim oColorNormal As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("ColorNormal")
            If oColorNormal.Count > 0 Then
                Me.m_ColorNormal = Me._ColorFromString(oColorNormal.Item(0).InnerText)
            End If
            oColorNormal = Nothing

            Dim oColorPeak As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("ColorPeak")
            If oColorPeak.Count > 0 Then
                Me.m_ColorPeak = Me._ColorFromString(oColorPeak.Item(0).InnerText)
            End If
            oColorPeak = Nothing

            Dim oColorLimitDark As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("ColorLimitDark")
            If oColorLimitDark.Count > 0 Then
                Me.m_ColorLimitDark = Me._ColorFromString(oColorLimitDark.Item(0).InnerText)
            End If
            oColorLimitDark = Nothing

            Dim oColorNormalDark As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("ColorNormalDark")
            If oColorNormalDark.Count > 0 Then
                Me.m_ColorNormalDark = Me._ColorFromString(oColorNormalDark.Item(0).InnerText)
            End If
            oColorNormalDark = Nothing

            Dim oColorPeakDark As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("ColorPeakDark")
            If oColorPeakDark.Count > 0 Then
                Me.m_ColorPeakDark = Me._ColorFromString(oColorPeakDark.Item(0).InnerText)
            End If
            oColorPeakDark = Nothing

            Dim oColorBlockSeparator As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("ColorBlockSeparator")
            If oColorBlockSeparator.Count > 0 Then
                Me.m_ColorBlockSeparator = Me._ColorFromString(oColorBlockSeparator.Item(0).InnerText)
            End If
            oColorBlockSeparator = Nothing

            Dim oValueLimit As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("ValueLimit")
            If oValueLimit.Count > 0 Then
                Single.TryParse(oValueLimit.Item(0).InnerText, Me.m_ValueLimit)
            End If
            oValueLimit = Nothing

            Dim oValuePeak As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("ValuePeak")
            If oValuePeak.Count > 0 Then
                Single.TryParse(oValuePeak.Item(0).InnerText, Me.m_ValuePeak)
            End If
            oValuePeak = Nothing

            Dim oShowLabels As System.Xml.XmlNodeList = oDoc.GetElementsByTagName("ShowLabels")
            If oShowLabels.Count > 0 Then
                Dim iShowLabels As Integer
                ' If the text does not parse, iShowLabels stays 0, so the labels fall back to
                ' None.
                Integer.TryParse(oShowLabels.Item(0).InnerText, iShowLabels)
                ' The Integer is stored into the enum with no range check. For example, a saved
                ' "5" becomes an enum value that matches none of None, Left or Right.
                Me.m_ShowLabels = iShowLabels
            End If
            oShowLabels = Nothing

            oDoc = Nothing

        End Sub

        ''' <summary>
        ''' One flat element is written per setting, inside the element the serializer has already
        ''' opened. Each name written here must match the tag ReadXml looks for.
        ''' </summary>
        Public Sub WriteXml(writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
            ' Integer and Single values are handed to a String parameter and converted implicitly.
            ' ReadXml parses them back with TryParse under the current culture.
            writer.WriteElementString("Channels", Me.m_Channels)
            writer.WriteElementString("Border", Me.m_Border)
            writer.WriteElementString("MinValue", Me.m_Min)
            writer.WriteElementString("MaxValue", Me.m_Max)
            writer.WriteElementString("BlockSize", Me.m_BlockSize)
            writer.WriteElementString("BlockDistance", Me.m_BlockDistance)
            writer.WriteElementString("ValueLimit", Me.m_ValueLimit)
            writer.WriteElementString("ValuePeak", Me.m_ValuePeak)
            writer.WriteElementString("BlendLimit", Me.m_BlendLimit)
            writer.WriteElementString("BlendPeak", Me.m_BlendPeak)
            writer.WriteElementString("ColorLimit", Me._ColorToString(Me.m_ColorLimit))
            writer.WriteElementString("ColorLimitDark", Me._ColorToString(Me.m_ColorLimitDark))
            writer.WriteElementString("ColorNormal", Me._ColorToString(Me.m_ColorNormal))
            writer.WriteElementString("ColorNormalDark", Me._ColorToString(Me.m_ColorNormalDark))
            writer.WriteElementString("ColorPeak", Me._ColorToString(Me.m_ColorPeak))
            writer.WriteElementString("ColorPeakDark", Me._ColorToString(Me.m_ColorPeakDark))
            writer.WriteElementString("ColorBlockSeparator", Me._ColorToString(Me.m_ColorBlockSeparator))
            ' The Boolean is written as "1" or "0" because ReadXml treats only "1" as True.
            writer.WriteElementString("AudioModifier", If(Me.m_AudioModifier, "1", "0"))
            ' The enum is passed through the same implicit conversion, giving its numeric value.
            ' For example, Right is written as "2".
            writer.WriteElementString("ShowLabels", Me.m_ShowLabels)
        End Sub

        ''' <summary>
        ''' This produces the text form that _ColorFromString reads back. The output is a colour
        ''' name, an empty string for Color.Empty, or "A;R;G;B".
        ''' </summary>
        Private Function _ColorToString(oColor As System.Drawing.Color) As String
            ' Known, named and system colours are written by name. For example, Color.Lime gives
            ' "Lime", and Transparent gives "Transparent".
            If oColor.IsKnownColor OrElse oColor.IsNamedColor OrElse oColor.IsSystemColor Then
                Return oColor.Name
            Else
                ' Color.Empty is none of the three kinds above, so it reaches this branch and is
                ' written as an empty string. That empty string reads back as Color.Empty.
                If oColor.IsEmpty Then
                    Return String.Empty
                Else
                    ' Any other colour is written as four decimal components in alpha, red, green,
                    ' blue order. For example, FromArgb(128, 255, 0, 0) gives "128;255;0;0".
                    Return String.Format("{0};{1};{2};{3}", oColor.A, oColor.R, oColor.G, oColor.B)
                End If
            End If
        End Function

        ''' <summary>
        ''' This reverses _ColorToString. A string containing ";" is taken as ARGB numbers, a blank
        ''' string as Color.Empty, and anything else as a colour name.
        ''' </summary>
        Private Function _ColorFromString(sColor As String) As System.Drawing.Color
            Dim vArgb As String() = sColor.Split(";")
            ' With more than one part, four parts are read. For example, "128;255;0;0" gives
            ' A=128, R=255, G=0, B=0. Fewer than four parts, non-numeric text or a number outside
            ' 0..255 raises an exception.
            If vArgb.Length > 1 Then
                Return System.Drawing.Color.FromArgb(Convert.ToInt32(vArgb(0).Trim), Convert.ToInt32(vArgb(1).Trim), Convert.ToInt32(vArgb(2).Trim), Convert.ToInt32(vArgb(3).Trim))
            Else
                ' Whitespace alone counts as empty, so " " returns Color.Empty, just as the empty
                ' string written for Color.Empty does.
                If String.IsNullOrEmpty(sColor.Trim) Then
                    Return System.Drawing.Color.Empty
                Else
                    ' Color.FromName does not fail on an unknown name. It returns a colour
                    ' carrying that name with all four components at zero.
                    Return System.Drawing.Color.FromName(sColor)
                End If
            End If
        End Function

#End Region

    End Class

End Namespace
