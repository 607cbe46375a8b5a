' Turns the raw values of grid cells into what the cells show, and keeps a cache of image files
' for cells that display pictures. Columns with value items map each stored code to an image or a
' description. Other columns are formatted as clock, length, PAL or NTSC frame strings, as dates
' or through a format string, or have their value loaded as an image file. Each image load goes
' through _ImageLoad into vImageLoaded and restarts a stopwatch through _ThreadStart_Image. A
' background thread running _ImageRemove waits until five seconds pass with no restart, then drops
' cached images that no nearby visible row still names. vImageLoaded is also the lock object that
' the formatting handler, the sweep and the thread starter share. The file also switches the main
' timer and keeps the list of sort columns that header clicks build.
Imports System.Threading

Imports WelsaLio_GP
Imports WelsaLio_GP._Time
Imports WelsaLio_GP._Misc
Imports WelsaLio_GP._File

Namespace _Grid
    Partial Public Class DataGridView_List
        Inherits DataGridView
        Implements IDisposable

        ''' <summary>
        ''' Runs for every cell the grid paints. A column whose definition has value items goes down
        ''' the code-matching path, even when it also has a Format or FormatDetail. Any other column
        ''' is formatted only when its definition sets a Format or a FormatDetail. Every exception
        ''' is swallowed by the outer Try, so a failure leaves e.Value as it was at that point and
        ''' the grid shows that.
        ''' </summary>
        Private Sub DataGridView_List_CellFormatting(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles Me.CellFormatting
            Dim bNegative As Boolean
            Dim lValueTimeFrame, lValueTime As Long

            Dim iArrayIndex, iImageIndex As Integer

            Dim eFrame As modTime.EnumFrame
            Dim sValue As String

            ' sValue starts empty, which matters later: an item with no description, or a file
            ' name cell that cannot be read, reaches the image code with an empty name.
            sValue = ""

            ' Once the control is disposed, each cell is marked as already formatted, so the grid
            ' does no conversion of its own on a control that is being torn down.
            If disposed Then
                e.FormattingApplied = True
            Else
                Try
                    If _Activate Then

                        If Not e.FormattingApplied Then

                            If e.ColumnIndex >= 0 AndAlso e.ColumnIndex < Me.Columns.Count Then
                                If Me.Columns(e.ColumnIndex).Visible Then
                                    ' -1 means no entry in oColumns matches this grid column, and
                                    ' the cell is left to the grid's default formatting.
                                    iArrayIndex = _ArrayIndexFromColumnIndex(e.ColumnIndex)
                                    If iArrayIndex > -1 Then
                                        Dim bCode As Boolean = False
                                        If oColumns(iArrayIndex).ValueItems IsNot Nothing Then
                                            If oColumns(iArrayIndex).ValueItems.Count > 0 Then
                                                bCode = True
                                            End If
                                        End If
                                        ' FormattingApplied is set before the search, so when no
                                        ' value item matches, the cell keeps its raw e.Value and
                                        ' the grid adds no formatting of its own.
                                        If bCode Then
                                            e.FormattingApplied = True

                                            Dim bNested As Boolean = False
                                            ' Nested columns compare only Boolean cell values
                                            ' directly. Any other value, Nothing included, matches
                                            ' the first item for which Not oCode is true, for
                                            ' example an item coded False.
                                            If oColumns(iArrayIndex).FieldName.StartsWith("NESTED_COLUMN_") Then
                                                bNested = True
                                            End If

                                            ' Only the first item's code type is checked. If it is
                                            ' Int32, Int64 or Decimal, string and null cell values
                                            ' are compared numerically against every item in the
                                            ' column.
                                            Dim bCode_TypeNumeric As Boolean = False
                                            If oColumns(iArrayIndex).ValueItems(0).oCode IsNot Nothing Then
                                                Dim oType = oColumns(iArrayIndex).ValueItems(0).oCode.GetType()
                                                If oType = GetType(Int32) OrElse oType = GetType(Int64) OrElse oType = GetType(Decimal) Then
                                                    bCode_TypeNumeric = True
                                                End If
                                            End If

                                            ' A Nothing value is classed with DBNull, so both
                                            ' follow the same empty-cell rules below.
                                            Dim bFormattedValueType_Bool, bFormattedValueType_String, bFormattedValueType_DbNull As Boolean

                                            bFormattedValueType_Bool = False
                                            bFormattedValueType_String = False
                                            bFormattedValueType_DbNull = False
                                            If e.Value IsNot Nothing Then
                                                Select Case e.Value.GetType()
                                                    Case GetType(Boolean)
                                                        bFormattedValueType_Bool = True
                                                    Case GetType(String)
                                                        bFormattedValueType_String = True
                                                    Case GetType(DBNull)
                                                        bFormattedValueType_DbNull = True
                                                End Select
                                            Else
                                                bFormattedValueType_DbNull = True
                                            End If

                                            Dim bFound As Boolean
                                            ' Items are tried in list order, and the first match
                                            ' wins through Exit For. The comparisons are
                                            ' late-bound, so one that throws on mismatched types
                                            ' is caught and counts as no match, and the scan goes
                                            ' on.
                                            For iCodeItem As Integer = 0 To oColumns(iArrayIndex).ValueItems.Count - 1
                                                bFound = False
                                                Try
                                                    If bNested Then
                                                        If bFormattedValueType_Bool AndAlso e.Value IsNot Nothing Then
                                                            If oColumns(iArrayIndex).ValueItems(iCodeItem).oCode = e.Value Then
                                                                bFound = True
                                                            End If
                                                        Else
                                                            If Not oColumns(iArrayIndex).ValueItems(iCodeItem).oCode Then
                                                                bFound = True
                                                            End If
                                                        End If
                                                    Else
                                                        If bFormattedValueType_String OrElse bFormattedValueType_DbNull Then
                                                            ' With numeric codes, a string cell is read with
                                                            ' Val, so "12abc" gives 12 and matches code 12. A
                                                            ' null cell matches the item coded 0.
                                                            If bCode_TypeNumeric Then
                                                                If bFormattedValueType_DbNull Then
                                                                    If oColumns(iArrayIndex).ValueItems(iCodeItem).oCode = 0 Then
                                                                        bFound = True
                                                                    End If
                                                                Else
                                                                    If oColumns(iArrayIndex).ValueItems(iCodeItem).oCode = Val(e.Value) Then
                                                                        bFound = True
                                                                    End If
                                                                End If
                                                            Else
                                                                ' With non-numeric codes, a null cell matches the
                                                                ' item whose code equals an empty string, and a
                                                                ' string cell is compared to each code as it stands.
                                                                If bFormattedValueType_DbNull Then
                                                                    If oColumns(iArrayIndex).ValueItems(iCodeItem).oCode = "" Then
                                                                        bFound = True
                                                                    End If
                                                                Else
                                                                    If oColumns(iArrayIndex).ValueItems(iCodeItem).oCode = e.Value Then
                                                                        bFound = True
                                                                    End If
                                                                End If
                                                            End If
                                                        Else
                                                            ' Values that are neither strings nor null, such as
                                                            ' numbers or Booleans, are compared to the codes
                                                            ' with late-bound equality.
                                                            If oColumns(iArrayIndex).ValueItems(iCodeItem).oCode = e.Value Then
                                                                bFound = True
                                                            End If
                                                        End If
                                                    End If
                                                Catch ex As Exception
                                                End Try
                                                If bFound Then
                                                    ' An image on the item takes precedence. Without
                                                    ' one, an Image column treats the item's description
                                                    ' as a file name, and any other column shows the
                                                    ' description as text.
                                                    If oColumns(iArrayIndex).ValueItems(iCodeItem).oImage IsNot Nothing Then
                                                        e.Value = oColumns(iArrayIndex).ValueItems(iCodeItem).oImage
                                                    Else
                                                        Select Case oColumns(iArrayIndex).FormatDetail
                                                            Case EnumFormatDetail.Image
                                                                Try
                                                                    sValue = oColumns(iArrayIndex).ValueItems(iCodeItem).oDescription
                                                                    If Not String.IsNullOrEmpty(sValue) Then
                                                                        ' Handlers hear the row and the file name before the
                                                                        ' image is read, and any error they raise is
                                                                        ' ignored.
                                                                        RaiseEvent _evImage(Me, e.RowIndex, sValue)
                                                                    End If
                                                                Catch ex As Exception
                                                                End Try
                                                                If Not String.IsNullOrEmpty(sValue) Then
                                                                    ' The cache is held while the slot is found and read, so
                                                                    ' the background sweep can't remove or dispose it between.
                                                                    SyncLock vImageLoaded
                                                                        ' _ImageLoad gives the cache slot for the file. A
                                                                        ' negative index falls back to loading the file
                                                                        ' directly, outside the cache.
                                                                        iImageIndex = _ImageLoad(sValue, e.RowIndex, oColumns(iArrayIndex).FieldName)
                                                                        Try
                                                                            If iImageIndex < 0 Then
                                                                                e.Value = modMiscellaneous._Image_Load(sValue)
                                                                            Else
                                                                                e.Value = vImageLoaded(iImageIndex).oImage
                                                                            End If
                                                                        Catch ex As Exception
                                                                        End Try
                                                                    End SyncLock
                                                                Else
                                                                    ' An item with no description blanks the image cell
                                                                    ' instead of leaving the code showing.
                                                                    e.Value = Nothing
                                                                End If
                                                            Case Else
                                                                e.Value = oColumns(iArrayIndex).ValueItems(iCodeItem).oDescription
                                                        End Select
                                                    End If
                                                    Exit For
                                                End If
                                            Next iCodeItem
                                        Else
                                            ' Without a Format string and with FormatDetail None,
                                            ' the column gets no custom formatting here.
                                            If Not String.IsNullOrEmpty(oColumns(iArrayIndex).Format) OrElse oColumns(iArrayIndex).FormatDetail <> EnumFormatDetail.None Then
                                                Select Case oColumns(iArrayIndex).FormatDetail
                                                    Case EnumFormatDetail.Time, EnumFormatDetail.TimeTwoDecimals
                                                        If e.Value IsNot Nothing Then
                                                            ' The late-bound value is converted to Long. Its
                                                            ' sign is removed so the string is built from the
                                                            ' magnitude, and it is put back afterwards: -1500 is
                                                            ' formatted as 1500 and then prefixed with "-".
                                                            lValueTime = e.Value
                                                            If lValueTime < 0 Then
                                                                bNegative = True : lValueTime = -lValueTime
                                                            End If

                                                            sValue = modTime._ToStr(modTime.EnumTimeObjectType.eClock, lValueTime, oColumns(iArrayIndex).TimeFormat)

                                                            If oColumns(iArrayIndex).DeleteZeroUnnecessary Then
                                                                sValue = modTime._RemoveZeroUnnecessary(oColumns(iArrayIndex).TimeFormat, sValue, oColumns(iArrayIndex).KeepAtLeastZeroMinute)
                                                            End If

                                                            ' The minus is added only to a non-empty result, so
                                                            ' a value that formats to nothing stays blank.
                                                            If bNegative AndAlso Not String.IsNullOrEmpty(sValue) Then
                                                                sValue = "-" & sValue
                                                            End If

                                                            Select Case oColumns(iArrayIndex).FormatDetail
                                                                ' For formats that carry milliseconds,
                                                                ' TimeTwoDecimals drops the last character, so a
                                                                ' string ending ".125" ends ".12". An empty string
                                                                ' makes Substring throw, which is caught, and the
                                                                ' value is kept unchanged.
                                                                Case EnumFormatDetail.TimeTwoDecimals
                                                                    Select Case oColumns(iArrayIndex).TimeFormat
                                                                        Case modTime.EnumTimeFormat.HoursMinutesSecondsMilliseconds_1, modTime.EnumTimeFormat.HoursMinutesSecondsMilliseconds_2, modTime.EnumTimeFormat.SecondsMilliseconds_1, modTime.EnumTimeFormat.MinutesSecondsMilliseconds
                                                                            Try
                                                                                sValue = sValue.Substring(0, sValue.Length - 1)
                                                                            Catch ex As Exception
                                                                            End Try
                                                                    End Select
                                                            End Select
                                                        End If
                                                        ' A null cell reaches this line with sValue still
                                                        ' empty, so it shows as blank text.
                                                        e.Value = sValue
                                                        e.FormattingApplied = True
                                                    ' Length values follow the same sign handling as
                                                    ' Time, but are formatted as eLength and support the
                                                    ' WithoutMilliseconds option.
                                                    Case EnumFormatDetail.Length, EnumFormatDetail.LengthTwoDecimals
                                                        If e.Value IsNot Nothing Then
                                                            lValueTime = e.Value
                                                            If lValueTime < 0 Then
                                                                bNegative = True : lValueTime = -lValueTime
                                                            End If
                                                            sValue = modTime._ToStr(modTime.EnumTimeObjectType.eLength, lValueTime, oColumns(iArrayIndex).TimeFormat)

                                                            If oColumns(iArrayIndex).DeleteZeroUnnecessary Then
                                                                sValue = modTime._RemoveZeroUnnecessary(oColumns(iArrayIndex).TimeFormat, sValue, oColumns(iArrayIndex).KeepAtLeastZeroMinute)
                                                            End If

                                                            ' WithoutMilliseconds takes precedence over
                                                            ' LengthTwoDecimals. It cuts the last four
                                                            ' characters, so "1:02.125" becomes "1:02".
                                                            If oColumns(iArrayIndex).WithoutMilliseconds Then
                                                                Select Case oColumns(iArrayIndex).TimeFormat
                                                                    Case modTime.EnumTimeFormat.HoursMinutesSecondsMilliseconds_1, modTime.EnumTimeFormat.HoursMinutesSecondsMilliseconds_2, modTime.EnumTimeFormat.SecondsMilliseconds_1, modTime.EnumTimeFormat.MinutesSecondsMilliseconds
                                                                        sValue = sValue.Substring(0, sValue.Length - 4)
                                                                End Select
                                                            Else
                                                                Select Case oColumns(iArrayIndex).FormatDetail
                                                                    Case EnumFormatDetail.LengthTwoDecimals
                                                                        Select Case oColumns(iArrayIndex).TimeFormat
                                                                            Case modTime.EnumTimeFormat.HoursMinutesSecondsMilliseconds_1, modTime.EnumTimeFormat.HoursMinutesSecondsMilliseconds_2, modTime.EnumTimeFormat.SecondsMilliseconds_1, modTime.EnumTimeFormat.MinutesSecondsMilliseconds
                                                                                Try
                                                                                    sValue = sValue.Substring(0, sValue.Length - 1)
                                                                                Catch ex As Exception
                                                                                End Try
                                                                        End Select
                                                                End Select
                                                            End If

                                                            If bNegative AndAlso Not String.IsNullOrEmpty(sValue) Then
                                                                sValue = "-" & sValue
                                                            End If
                                                        End If
                                                        e.Value = sValue
                                                        e.FormattingApplied = True
                                                    ' The value is split at thousands. The part below
                                                    ' 1000 goes through _ToFrame for the chosen frame
                                                    ' rate and is multiplied by ten. The rest goes
                                                    ' through _ToNumber. The two results are added and
                                                    ' formatted as a clock string. For 5040, the 40 goes
                                                    ' to _ToFrame and the 5000 to _ToNumber.
                                                    Case EnumFormatDetail.LengthPal, EnumFormatDetail.LengthNtsc
                                                        If e.Value IsNot Nothing Then
                                                            Select Case oColumns(iArrayIndex).FormatDetail
                                                                Case EnumFormatDetail.LengthPal
                                                                    eFrame = modTime.EnumFrame.ePAL
                                                                Case EnumFormatDetail.LengthNtsc
                                                                    eFrame = modTime.EnumFrame.eNTSC
                                                            End Select

                                                            ' Only the event argument is negated, not the stored
                                                            ' cell value, so the Mod arithmetic below works on
                                                            ' the magnitude. e.Value is replaced by the string
                                                            ' at the end anyway.
                                                            If e.Value < 0 Then
                                                                bNegative = True : e.Value = -e.Value
                                                            End If

                                                            lValueTimeFrame = modTime._ToFrame(modTime.EnumTimeObjectType.eLength, e.Value Mod 1000, eFrame) * 10
                                                            lValueTime = modTime._ToNumber(modTime.EnumTimeObjectType.eLength, e.Value - (e.Value Mod 1000))

                                                            sValue = modTime._ToStr(modTime.EnumTimeObjectType.eClock, lValueTime + lValueTimeFrame, oColumns(iArrayIndex).TimeFormat)

                                                            If oColumns(iArrayIndex).DeleteZeroUnnecessary Then
                                                                sValue = modTime._RemoveZeroUnnecessary(oColumns(iArrayIndex).TimeFormat, sValue, oColumns(iArrayIndex).KeepAtLeastZeroMinute)
                                                            End If

                                                            Select Case oColumns(iArrayIndex).TimeFormat
                                                                Case modTime.EnumTimeFormat.HoursMinutesSecondsMilliseconds_1, modTime.EnumTimeFormat.HoursMinutesSecondsMilliseconds_2, modTime.EnumTimeFormat.SecondsMilliseconds_1, modTime.EnumTimeFormat.MinutesSecondsMilliseconds
                                                                    ' For millisecond formats, one trailing character is
                                                                    ' always dropped here, before the
                                                                    ' WithoutMilliseconds trim is applied on top of it.
                                                                    sValue = sValue.Remove(sValue.Length - 1, 1)
                                                            End Select

                                                            If oColumns(iArrayIndex).WithoutMilliseconds Then
                                                                Select Case oColumns(iArrayIndex).TimeFormat
                                                                    Case modTime.EnumTimeFormat.HoursMinutesSecondsMilliseconds_1, modTime.EnumTimeFormat.HoursMinutesSecondsMilliseconds_2, modTime.EnumTimeFormat.SecondsMilliseconds_1, modTime.EnumTimeFormat.MinutesSecondsMilliseconds
                                                                        ' A result of three characters or fewer becomes
                                                                        ' empty instead of making Remove throw.
                                                                        If sValue.Length > 3 Then
                                                                            sValue = sValue.Remove(sValue.Length - 3, 3)
                                                                        Else
                                                                            sValue = ""
                                                                        End If
                                                                End Select
                                                            End If

                                                            If bNegative AndAlso Not String.IsNullOrEmpty(sValue) Then
                                                                sValue = "-" & sValue
                                                            End If
                                                        End If
                                                        e.Value = sValue
                                                        e.FormattingApplied = True
                                                    ' Here the file name is read from the cell's stored
                                                    ' Value by the column's field name, not from
                                                    ' e.Value. If that read fails, sValue stays empty,
                                                    ' yet the cache lookup below still runs.
                                                    Case EnumFormatDetail.Image
                                                        Try
                                                            sValue = Me.Rows(e.RowIndex).Cells(oColumns(iArrayIndex).FieldName.ToString).Value
                                                            If Not String.IsNullOrEmpty(sValue) Then
                                                                RaiseEvent _evImage(Me, e.RowIndex, sValue)
                                                            End If
                                                        Catch ex As Exception
                                                        End Try

                                                        ' Held as above, against the background sweep.
                                                        SyncLock vImageLoaded
                                                            iImageIndex = _ImageLoad(sValue, e.RowIndex, oColumns(iArrayIndex).FieldName)
                                                            Try
                                                                If iImageIndex < 0 Then
                                                                    e.Value = modMiscellaneous._Image_Load(sValue)
                                                                Else
                                                                    e.Value = vImageLoaded(iImageIndex).oImage
                                                                End If
                                                            Catch ex As Exception
                                                            End Try
                                                        End SyncLock

                                                        ' Formatting is marked done even when no image could
                                                        ' be assigned, so the grid never tries to draw the
                                                        ' file name text as an image.
                                                        e.FormattingApplied = True
                                                    Case Else
                                                        ' With a Format string, values are formatted through
                                                        ' IFormattable with no provider, which uses the
                                                        ' current culture. A value that does not implement
                                                        ' IFormattable makes DirectCast throw, and the outer
                                                        ' handler leaves the cell unformatted.
                                                        If Not String.IsNullOrEmpty(oColumns(iArrayIndex).Format) Then
                                                            Select Case oColumns(iArrayIndex).FormatDetail
                                                                Case EnumFormatDetail.Date
                                                                    Dim bYearIsZero As Boolean = False
                                                                    ' A null or DBNull date counts like a zero year and
                                                                    ' shows as empty.
                                                                    If e.Value Is Nothing OrElse Microsoft.VisualBasic.IsDBNull(e.Value) Then
                                                                        bYearIsZero = True
                                                                    Else
                                                                        Select Case e.Value.GetType()
                                                                            Case GetType(DateTime), GetType(Date)
                                                                                If e.Value.year = 0 Then
                                                                                    bYearIsZero = True
                                                                                End If
                                                                            Case Else
                                                                                ' Types other than DateTime are checked by their
                                                                                ' lower-cased full name. The name must contain
                                                                                ' "mysqldatetime" at some position after the first
                                                                                ' character. Year is then read late-bound.
                                                                                If e.Value.GetType().ToString.ToLower.IndexOf("mysqldatetime") > 0 Then
                                                                                    If e.Value.year = 0 Then
                                                                                        bYearIsZero = True
                                                                                    End If
                                                                                End If
                                                                        End Select
                                                                    End If

                                                                    If bYearIsZero Then
                                                                        sValue = ""
                                                                    Else
                                                                        sValue = DirectCast(e.Value, IFormattable).ToString(oColumns(iArrayIndex).Format, Nothing)
                                                                    End If
                                                                Case Else
                                                                    ' Null values leave sValue empty, so they show as
                                                                    ' blank instead of raising an error.
                                                                    If e.Value IsNot Nothing AndAlso Not Microsoft.VisualBasic.IsDBNull(e.Value) Then
                                                                        sValue = DirectCast(e.Value, IFormattable).ToString(oColumns(iArrayIndex).Format, Nothing)
                                                                    End If
                                                            End Select
                                                            e.Value = sValue
                                                            e.FormattingApplied = True
                                                        Else
                                                            ' Without a Format string, only Date columns are
                                                            ' handled: a null or zero-year value becomes an
                                                            ' empty string. Every other value keeps the grid's
                                                            ' default formatting, because FormattingApplied
                                                            ' stays False.
                                                            Select Case oColumns(iArrayIndex).FormatDetail
                                                                Case EnumFormatDetail.Date
                                                                    Dim bYearIsZero As Boolean = False
                                                                    If e.Value Is Nothing OrElse Microsoft.VisualBasic.IsDBNull(e.Value) Then
                                                                        bYearIsZero = True
                                                                    Else
                                                                        Select Case e.Value.GetType()
                                                                            Case GetType(DateTime), GetType(Date)
                                                                                If e.Value.year = 0 Then
                                                                                    bYearIsZero = True
                                                                                End If
                                                                            Case Else
                                                                                If e.Value.GetType().ToString.ToLower.IndexOf("mysqldatetime") > 0 Then
                                                                                    If e.Value.year = 0 Then
                                                                                        bYearIsZero = True
                                                                                    End If
                                                                                End If
                                                                        End Select
                                                                    End If

                                                                    If bYearIsZero Then
                                                                        e.Value = ""
                                                                        e.FormattingApplied = True
                                                                    End If
                                                            End Select
                                                        End If
                                                End Select
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If

            sValue = Nothing
        End Sub

        ''' <summary>
        ''' Must be called while vImageLoaded is locked, as both formatting callers do. The file's
        ''' signature is its size text, a space, then its date number, all read through
        ''' _DateTime_Size. A cached entry with the same name (case ignored) is reloaded only when
        ''' that signature has changed. A name not yet cached gets a new entry, loaded only when the
        ''' date is above zero. The method returns the slot index. After an exception it returns
        ''' whatever index the code had reached.
        ''' </summary>
        Private Function _ImageLoad(ByVal Filename As String, ByVal RowIndex As Integer, ByVal ColumnName As String) As Integer
            Dim lDateTime As Long
            Dim sSize As String

            sSize = ""

            Dim iImageIndex As Integer

            Dim stImageLoaded As S_ImageLoaded
            Dim bLoadImage As Boolean = True
            Try
                ' lDateTime and sSize are filled through ByRef, then joined into one string. A
                ' size change or a date change both make it differ from the stored text.
                Call modFile._DateTime_Size(Filename, lDateTime, sSize)
                sSize = sSize & " " & lDateTime

                ' If nothing matches, the loop leaves iImageIndex equal to Count. The test below
                ' uses that to tell a new file from a cached one.
                For iImageIndex = 0 To vImageLoaded.Count - 1
                    If String.Compare(vImageLoaded(iImageIndex).Filename, Filename, True) = 0 Then
                        If String.Compare(vImageLoaded(iImageIndex).DateTime_Size, sSize, True) = 0 Then
                            bLoadImage = False
                        End If
                        Exit For
                    End If
                Next

                If iImageIndex >= vImageLoaded.Count Then
                    stImageLoaded = Nothing
                    ' S_ImageLoaded is a structure: fields are set on a zeroed local without New,
                    ' so the entry starts with no image and is copied into the list.
                    stImageLoaded.DateTime_Size = sSize : stImageLoaded.Filename = Filename : vImageLoaded.Add(stImageLoaded)
                    iImageIndex = vImageLoaded.Count - 1

                    ' A date of zero or less means there is no file to load, so the new entry
                    ' keeps a Nothing image and the cell shows nothing.
                    If lDateTime <= 0 Then
                        bLoadImage = False
                    End If

                    ' Each new entry restarts the sweep countdown and makes sure the sweep thread
                    ' runs, so the entry can later be dropped.
                    Call _ThreadStart_Image()
                End If
                ' The old image is disposed before it is replaced. The changed structure copy must
                ' be written back to the list, or the new image would be lost.
                If bLoadImage Then
                    stImageLoaded = vImageLoaded(iImageIndex)
                    If stImageLoaded.oImage IsNot Nothing Then
                        stImageLoaded.oImage.Dispose()
                    End If
                    stImageLoaded.oImage = modMiscellaneous._Image_Load(Filename) : vImageLoaded(iImageIndex) = stImageLoaded

                    Call _ThreadStart_Image()
                End If

                ' Column names are stored upper-cased and only once. The sweep uses them to know
                ' which columns hold file names.
                If vImageLoadedColumn.IndexOf(ColumnName.ToUpper) < 0 Then
                    vImageLoadedColumn.Add(ColumnName.ToUpper)
                End If
            Catch ex As Exception
            End Try

            _ImageLoad = iImageIndex
        End Function

        ''' <summary>
        ''' The body of the background thread. It polls every 100 ms and runs one sweep once 5000 ms
        ''' have passed since the stopwatch was last restarted. A sweep collects the file names of
        ''' visible image cells, plus three rows above and below, and then removes cached images
        ''' outside that set. It also reloads kept images flagged bLoadImage. Handlers of _evImage
        ''' are raised on this thread, not on the UI thread.
        ''' </summary>
        Private Sub _ImageRemove()
            Dim iRowCurrentFirstDisplayed, iRowFirst, iRowLast As Integer
            Dim iRowCurrent As Integer

            Dim c_iBlockVerticalNumber As Integer = 3

            Dim iColumnIndex, iImageColumnIndex As Integer
            Dim sValue As String

            Dim oImageKeepList As List(Of String) = New List(Of String)
            Dim stImageLoaded As S_ImageLoaded

            ' Covers a start without a prior Restart. Normally _ThreadStart_Image has already
            ' restarted the stopwatch before the thread starts.
            If Not stPrivate.swImageRemove.IsRunning Then stPrivate.swImageRemove.Restart()
            While (True)
                If stPrivate.swImageRemove.ElapsedMilliseconds >= 5000 Then
                    ' Reset stops the stopwatch at zero. It stays at zero unless a load restarts
                    ' it during the sweep, and the exit check at the bottom reads exactly that.
                    stPrivate.swImageRemove.Reset()

                    Try
                        If _Activate Then
                            If vImageLoadedColumn.Count > 0 Then
                                stPrivate.bImageLoaded = False
                                Try
                                    ' _CellGet fills the first displayed row through its
                                    ' arguments. If it throws, the row index from the previous
                                    ' sweep is used, or 0 on the first sweep.
                                    Call _CellGet(iRowCurrentFirstDisplayed, iColumnIndex, iImageColumnIndex)
                                Catch ex As Exception
                                End Try

                                ' With the first displayed row at 10 and 20 rows displayed, the
                                ' range is 10 to 30. It is then widened to 7 to 33 and clamped to
                                ' 0 and Rows.Count - 1.
                                iRowFirst = iRowCurrentFirstDisplayed : iRowLast = iRowCurrentFirstDisplayed + MyBase.DisplayedRowCount(True)

                                iRowFirst = Math.Max(0, iRowFirst - c_iBlockVerticalNumber)
                                iRowLast = Math.Min(MyBase.Rows.Count - 1, iRowLast + c_iBlockVerticalNumber)

                                Try
                                    For iImageColumnIndex = 0 To vImageLoadedColumn.Count - 1
                                        Try
                                            ' The names are compared in upper case here, as a lookup by name may
                                            ' match case (it does under Mono).
                                            iColumnIndex = Me.Columns.Cast(Of DataGridViewColumn).First(Function(c) c.Name.ToUpper = vImageLoadedColumn(iImageColumnIndex)).Index
                                            ' A column that is hidden, or no longer exists (First
                                            ' throws), is skipped, so its images are not kept by
                                            ' this column.
                                            If Not Me.Columns(iColumnIndex).Visible Then
                                                iColumnIndex = -1
                                            End If
                                        Catch ex As Exception
                                            iColumnIndex = -1
                                        End Try
                                        If iColumnIndex < 0 Then Continue For
                                        ' Rows are walked from the bottom up. A null cell still
                                        ' raises the event, but then ToUpper throws and the name
                                        ' is not kept.
                                        For iRowCurrent = iRowLast To iRowFirst Step -1
                                            Try
                                                sValue = MyBase.Rows(iRowCurrent).Cells(iColumnIndex).Value
                                                RaiseEvent _evImage(Me, iRowCurrent, sValue)
                                                If oImageKeepList.IndexOf(sValue.ToUpper) < 0 Then
                                                    oImageKeepList.Add(sValue.ToUpper)
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        Next iRowCurrent
                                    Next iImageColumnIndex
                                Catch ex As Exception
                                End Try

                                ' If no row gave a name, the cache is left untouched instead of
                                ' being emptied.
                                If oImageKeepList.Count > 0 Then
                                    ' The cache is held while entries are removed or reloaded, so a cell
                                    ' being formatted never reads one that is going or gone.
                                    SyncLock vImageLoaded
                                        ' Walking backwards keeps RemoveAt from shifting entries
                                        ' that have not been checked yet.
                                        For iImageIndex As Integer = vImageLoaded.Count - 1 To 0 Step -1
                                            Try
                                                If oImageKeepList.IndexOf(vImageLoaded(iImageIndex).Filename.ToUpper) < 0 Then
                                                    If vImageLoaded(iImageIndex).oImage IsNot Nothing Then
                                                        vImageLoaded(iImageIndex).oImage.Dispose()
                                                    End If
                                                    vImageLoaded.RemoveAt(iImageIndex)
                                                Else
                                                    ' Kept entries flagged bLoadImage are reloaded here,
                                                    ' on the sweep thread. The flag is cleared and the
                                                    ' copy is written back, as the entry is a structure.
                                                    If vImageLoaded(iImageIndex).bLoadImage Then
                                                        stImageLoaded = vImageLoaded(iImageIndex) : stImageLoaded.bLoadImage = False
                                                        If stImageLoaded.oImage IsNot Nothing Then
                                                            stImageLoaded.oImage.Dispose()
                                                        End If
                                                        stImageLoaded.oImage = modMiscellaneous._Image_Load(stImageLoaded.Filename) : vImageLoaded(iImageIndex) = stImageLoaded
                                                    End If
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        Next iImageIndex
                                    End SyncLock
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    ' Zero means nothing restarted the stopwatch during the sweep, so the thread
                    ' ends. Otherwise the list is emptied and the loop waits for the next five
                    ' seconds. The check and the release of thrImage are made under the lock
                    ' _ThreadStart_Image takes, so a load just after the check starts a new sweep.
                    SyncLock vImageLoaded
                        If stPrivate.swImageRemove.ElapsedMilliseconds = 0 Then
                            thrImage = Nothing
                            Exit While
                        Else
                            oImageKeepList.Clear()
                        End If
                    End SyncLock
                End If

                ' The 100 ms sleep sets the polling grain, so a sweep starts at most about 100 ms
                ' after the five seconds are up.
                Thread.Sleep(100)
            End While

            oImageKeepList.Clear() : oImageKeepList = Nothing

            sValue = Nothing
        End Sub

        ''' <summary>
        ''' Each call pushes the next sweep five seconds later. A new background thread is created
        ''' only when none is alive. SyncLock is re-entrant for the thread that already holds the
        ''' lock, so calls from _ImageLoad, made while its caller holds vImageLoaded, do not block.
        ''' </summary>
        Private Sub _ThreadStart_Image()
            Try
                SyncLock vImageLoaded
                    stPrivate.swImageRemove.Restart()

                    If thrImage Is Nothing OrElse Not thrImage.IsAlive Then
                        thrImage = Nothing

                        thrImage = New Thread(AddressOf _ImageRemove)
                        ' A background thread does not keep the process alive at exit.
                        thrImage.IsBackground = True
                        thrImage.Start()
                    End If
                End SyncLock
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Ends the sweep thread with Thread.Abort when it is alive and ignores any error from the
        ''' call. thrImage is cleared in every case, so the next _ThreadStart_Image creates a fresh
        ''' thread.
        ''' </summary>
        Private Sub _ThreadStop_Image()
            Try
                If thrImage IsNot Nothing Then
                    If thrImage.IsAlive Then
                        thrImage.Abort()
                    End If
                End If
            Catch ex As Exception
            End Try
            thrImage = Nothing
        End Sub

        Private Sub _ThreadStart_Search()
        End Sub

        Private Sub _ThreadStop_Search()
        End Sub

        ''' <summary>
        ''' Enables tmrMain only when it is off, and ignores any error from the timer.
        ''' </summary>
        Private Sub _TimerStart_DropInternal()
            Try
                If Not tmrMain.Enabled Then
                    tmrMain.Enabled = True
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Disables tmrMain only when it is on, and ignores any error.
        ''' </summary>
        Private Sub _TimerStop_DropInternal()
            Try
                If tmrMain.Enabled Then
                    tmrMain.Enabled = False
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Keeps stPrivate.oSort.oColumnIndex in step with header clicks. A right click cycles the
        ''' column's sort glyph and adds the column to the list, or removes it once the glyph
        ''' returns to None, which builds a multi-column sort. A left click makes the column the
        ''' only sort column. In virtual mode, if it already is the only one, only its glyph flips
        ''' between ascending and descending.
        ''' </summary>
        Private Sub _Update_ColumnSortDueToHeaderClick(ByVal bMouseRight As Boolean, ByVal iCol As Integer)
            Dim bRemove As Boolean
            Dim iIndex As Integer
            Dim bUpdate As Boolean = True

            Try
                If bMouseRight Then
                    With Me.Columns(iCol)
                        .SortMode = DataGridViewColumnSortMode.Automatic
                        ' SortOrder has None = 0, Ascending = 1, Descending = 2. If _Enum_GetMax
                        ' returns the largest of these, 2, the modulus is 3: None goes to
                        ' Ascending, Ascending to Descending, and Descending, (2+1) Mod 3 = 0,
                        ' back to None.
                        .HeaderCell.SortGlyphDirection = CType((.HeaderCell.SortGlyphDirection + 1) Mod (modMiscellaneous._Enum_GetMax(GetType(SortOrder)) + 1), SortOrder)
                        If .HeaderCell.SortGlyphDirection = SortOrder.None Then
                            bRemove = True
                        End If
                    End With
                Else
                    ' A repeated left click on the single sort column only flips its direction,
                    ' and bUpdate = False leaves the list as it is.
                    If Me.VirtualMode AndAlso (stPrivate.oSort.oColumnIndex.Count = 1 AndAlso stPrivate.oSort.oColumnIndex(0) = iCol) Then
                        With Me.Columns(iCol)
                            .SortMode = DataGridViewColumnSortMode.Automatic
                            Select Case .HeaderCell.SortGlyphDirection
                                Case SortOrder.Ascending
                                    .HeaderCell.SortGlyphDirection = SortOrder.Descending
                                Case Else
                                    .HeaderCell.SortGlyphDirection = SortOrder.Ascending
                            End Select
                        End With
                        bUpdate = False
                    Else
                        ' Any other left click clears the list, and the update below adds this
                        ' column, so it becomes the only sort column.
                        stPrivate.oSort.oColumnIndex.Clear()
                    End If
                End If

                If bUpdate Then
                    With stPrivate.oSort
                        iIndex = .oColumnIndex.IndexOf(iCol)
                        If bRemove Then
                            If iIndex >= 0 AndAlso iIndex < .oColumnIndex.Count Then
                                .oColumnIndex.RemoveAt(iIndex)
                            End If
                        Else
                            ' The column is added only when absent, so the list never holds the
                            ' same column twice.
                            If Not (iIndex >= 0 AndAlso iIndex < stPrivate.oSort.oColumnIndex.Count) Then
                                .oColumnIndex.Add(iCol)
                            End If
                        End If
                    End With
                End If
            Catch ex As Exception
            End Try
        End Sub

    End Class
End Namespace
