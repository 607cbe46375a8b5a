' Replaces the outside library WelsaLio_GP (can't be had): only the members ElreFen calls.
Namespace _Misc
    Public Module modMiscellaneous
        ''' <summary>
        ''' A new unique identifier without dashes, usable inside a control name.
        ''' </summary>
        Public Function _Guid_Get() As String
            Return Guid.NewGuid().ToString("N")
        End Function

        ''' <summary>
        ''' The highest value of an enumeration, to size an array indexed by it.
        ''' </summary>
        Public Function _Enum_GetMax(ByVal oType As Type) As Long
            Dim lMax As Long = 0
            For Each oValue As Object In [Enum].GetValues(oType)
                lMax = Math.Max(lMax, Convert.ToInt64(oValue))
            Next
            Return lMax
        End Function

        ''' <summary>
        ''' An image read from a file, held in memory so the file stays free; Nothing when the file is
        ''' missing or is no image.
        ''' </summary>
        Public Function _Image_Load(ByVal sFile As String) As Image
            Try
                If String.IsNullOrEmpty(sFile) OrElse Not IO.File.Exists(sFile) Then Return Nothing
                Using oStream As New IO.MemoryStream(IO.File.ReadAllBytes(sFile))
                    Using oImage As Image = Image.FromStream(oStream)
                        Return New Bitmap(oImage)
                    End Using
                End Using
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Makes room for oControl's TabIndex in oParent: the other controls at or past it move one on.
        ''' </summary>
        Public Sub _Control_ModifyTabIndexValue(ByVal oParent As Control, ByVal oControl As Control)
            If oParent Is Nothing OrElse oControl Is Nothing Then Exit Sub
            For Each oChild As Control In oParent.Controls
                If oChild IsNot oControl AndAlso oChild.TabIndex >= oControl.TabIndex Then
                    oChild.TabIndex += 1
                End If
            Next
        End Sub
    End Module

    ''' <summary>
    ''' A code with its description or image; a list shows the description.
    ''' </summary>
    Public Class CItem
        Public oCode As Object
        Public oDescription As String
        Public oImage As Image

        Public Sub New(ByVal Code As Object, ByVal Description As String)
            oCode = Code
            oDescription = Description
        End Sub
        Public Sub New(ByVal Code As Object, ByVal Image As Image)
            oCode = Code
            oImage = Image
        End Sub

        Public Overrides Function ToString() As String
            Return oDescription
        End Function
    End Class
End Namespace
