' Replaces the outside library WelsaLio_GP (can't be had): only the members ElreFen calls.
Namespace _Time
    Public Module modTime
        ''' <summary>
        ''' What a value in milliseconds stands for: eClock is a time of day (it wraps at 24 hours),
        ''' eLength and eTO_Time are lengths of time (the hours go on past 24).
        ''' </summary>
        Public Enum EnumTimeObjectType
            eTO_Time = 0
            eClock
            eLength
        End Enum

        Public Enum EnumTimeFormat
            ''' <summary>Hours and minutes, "HH:mm"</summary>
            eTF_Short = 0
            ''' <summary>"HH:mm:ss.fff"</summary>
            HoursMinutesSecondsMilliseconds_1
            ''' <summary>"HH:mm:ss,fff"</summary>
            HoursMinutesSecondsMilliseconds_2
            ''' <summary>"ss.fff", the seconds going on past 59</summary>
            SecondsMilliseconds_1
            ''' <summary>"mm:ss.fff", the minutes going on past 59</summary>
            MinutesSecondsMilliseconds
        End Enum

        ''' <summary>Frames per second: PAL 25, NTSC 29.97</summary>
        Public Enum EnumFrame
            ePAL
            eNTSC
        End Enum

        ''' <summary>
        ''' A time given in milliseconds as text in the chosen format; the sign is dropped.
        ''' </summary>
        Public Function _ToStr(ByVal eType As EnumTimeObjectType, ByVal lValue As Long, ByVal eFormat As EnumTimeFormat) As String
            Dim lMs As Long = Math.Abs(lValue)
            If eType = EnumTimeObjectType.eClock Then lMs = lMs Mod 86400000L

            Dim lHours As Long = lMs \ 3600000L
            Dim lMinutes As Long = (lMs \ 60000L) Mod 60
            Dim lSeconds As Long = (lMs \ 1000L) Mod 60
            Dim lMilliseconds As Long = lMs Mod 1000

            Select Case eFormat
                Case EnumTimeFormat.HoursMinutesSecondsMilliseconds_1, EnumTimeFormat.HoursMinutesSecondsMilliseconds_2
                    ' The two differ only in the separator before the milliseconds.
                    Return lHours.ToString("00") & ":" & lMinutes.ToString("00") & ":" & lSeconds.ToString("00") & If(eFormat = EnumTimeFormat.HoursMinutesSecondsMilliseconds_2, ",", ".") & lMilliseconds.ToString("000")
                Case EnumTimeFormat.SecondsMilliseconds_1
                    Return (lMs \ 1000L).ToString("00") & "." & lMilliseconds.ToString("000")
                Case EnumTimeFormat.MinutesSecondsMilliseconds
                    Return (lMs \ 60000L).ToString("00") & ":" & lSeconds.ToString("00") & "." & lMilliseconds.ToString("000")
                Case Else
                    Return lHours.ToString("00") & ":" & lMinutes.ToString("00")
            End Select
        End Function

        ''' <summary>
        ''' Drops the leading zero groups of a text made by _ToStr and the leading zeros of the first
        ''' group left, e.g. "00:01:05.250" gives "1:05.250" and "00:00:05.250" gives "5.250"
        ''' ("0:05.250" when bKeepAtLeastZeroMinute). "HH:mm" keeps both groups: "00:05" gives "0:05".
        ''' </summary>
        Public Function _RemoveZeroUnnecessary(ByVal eFormat As EnumTimeFormat, ByVal sValue As String, Optional ByVal bKeepAtLeastZeroMinute As Boolean = False) As String
            If String.IsNullOrEmpty(sValue) Then Return sValue

            Dim oGroup As New List(Of String)(sValue.Split(":"c))
            Dim iKeep As Integer = 1
            If eFormat = EnumTimeFormat.eTF_Short Then
                iKeep = 2
            ElseIf bKeepAtLeastZeroMinute AndAlso eFormat <> EnumTimeFormat.SecondsMilliseconds_1 Then
                iKeep = 2
            End If

            While oGroup.Count > iKeep AndAlso oGroup(0).Trim("0"c).Length = 0
                oGroup.RemoveAt(0)
            End While

            oGroup(0) = oGroup(0).TrimStart("0"c)
            If oGroup(0).Length = 0 OrElse Not Char.IsDigit(oGroup(0)(0)) Then oGroup(0) = "0" & oGroup(0)

            Return String.Join(":", oGroup)
        End Function

        ''' <summary>
        ''' The frame within its second that lMilliseconds (0 to 999) falls on: PAL 25 frames a
        ''' second, NTSC 29.97.
        ''' </summary>
        Public Function _ToFrame(ByVal eType As EnumTimeObjectType, ByVal lMilliseconds As Long, ByVal eFrame As EnumFrame) As Long
            Dim dFps As Double = If(eFrame = EnumFrame.eNTSC, 29.97, 25.0)
            Return CLng(Math.Floor(lMilliseconds * dFps / 1000.0))
        End Function

        ''' <summary>
        ''' A time as milliseconds: a number is taken as it is, a clock text such as "01:02:03.500"
        ''' (or "02:03", minutes and seconds) is read group by group.
        ''' </summary>
        Public Function _ToNumber(ByVal eType As EnumTimeObjectType, ByVal oValue As Object) As Long
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
            If Not TypeOf oValue Is String Then Return CLng(oValue)

            Dim sValue As String = CStr(oValue).Trim()
            Dim bNegative As Boolean = sValue.StartsWith("-")
            If bNegative Then sValue = sValue.Substring(1)

            Dim lMs As Long = 0
            Dim vPart() As String = sValue.Replace(","c, "."c).Split("."c)
            If vPart.Length > 1 Then lMs = CLng(Val(vPart(1).PadRight(3, "0"c).Substring(0, 3)))

            Dim lSeconds As Long = 0
            For Each sGroup As String In vPart(0).Split(":"c)
                lSeconds = lSeconds * 60 + CLng(Val(sGroup))
            Next
            lMs += lSeconds * 1000
            Return If(bNegative, -lMs, lMs)
        End Function
    End Module
End Namespace
