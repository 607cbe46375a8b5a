' Replaces the outside library WelsaLio_GP (can't be had): only the members ElreFen calls.
Namespace _String
    Public Module modString
        ''' <summary>
        ''' The text enclosed in cEnclose, each cEnclose inside doubled, e.g. O'Neil with "'" gives
        ''' 'O''Neil', a literal for a DataView RowFilter.
        ''' </summary>
        Public Function _CharEnclose(ByVal sValue As String, ByVal cEnclose As Char) As String
            Return cEnclose & If(sValue, "").Replace(cEnclose.ToString(), cEnclose & cEnclose) & cEnclose
        End Function
    End Module
End Namespace
