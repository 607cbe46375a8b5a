' Replaces the outside library WelsaLio_GP (can't be had): only the members ElreFen calls.
Namespace _Time
    Public Module modTime
        Public Enum EnumTimeObjectType
            eTO_Time = 0
        End Enum

        Public Enum EnumTimeFormat
            ''' <summary>Hours and minutes, "HH:mm"</summary>
            eTF_Short = 0
        End Enum

        ''' <summary>
        ''' A time given in milliseconds as text in the chosen format.
        ''' </summary>
        Public Function _ToStr(ByVal eType As EnumTimeObjectType, ByVal lValue As Long, ByVal eFormat As EnumTimeFormat) As String
            Dim ts As TimeSpan = TimeSpan.FromMilliseconds(Math.Abs(lValue))
            Dim iHours As Long = CLng(Math.Floor(ts.TotalHours))
            Return iHours.ToString("00") & ":" & ts.Minutes.ToString("00")
        End Function
    End Module
End Namespace
