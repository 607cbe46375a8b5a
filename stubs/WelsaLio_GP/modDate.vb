' Replaces the outside library WelsaLio_GP (can't be had): only the members ElreFen calls.
Namespace _Date
    Public Module modDate
        ''' <summary>
        ''' Milliseconds gone by since dStart, a UTC time.
        ''' </summary>
        Public Function _ElapsedMilliseconds(ByVal dStart As Date) As Long
            Return CLng((Date.UtcNow - dStart).TotalMilliseconds)
        End Function
    End Module
End Namespace
