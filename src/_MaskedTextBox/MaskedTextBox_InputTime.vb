' A time-entry masked text box. The constructor takes a short time mask from the shared time
' formatter and keeps two forms of it: the mask itself, also used with a leading minus sign, and a
' copy without separators for matching digit-only input. _Text reads and writes the digits without
' separators, and it adds or strips the sign by switching the mask. When _AllowMinus is set, the
' key handlers toggle the sign; because changing Mask disturbs the content, they save the digits
' in stPrivate and arm the timer, whose tick writes them back. The focus handlers select all, at
' once for keyboard focus or on the tick for mouse focus.
Imports WelsaLio_GP._Time.modTime
Namespace _MaskedTextBox
Public Class MaskedTextBox_InputTime
    Inherits MaskedTextBox
    Implements IDisposable
    ''' <summary>
    ''' Guards Dispose(Boolean) so the timer cleanup and the base dispose run only once.
    ''' </summary>
    Private disposed As Boolean
    ''' <summary>
    ''' Tells the shared timer tick which deferred action to perform; the tick resets it to None.
    ''' </summary>
    Private Enum EnumOperation
        None = 0
        MouseUp
        KeyUp
    End Enum
    Private Structure S_Private
        ''' <summary>
        ''' Text saved by KeyDown for the timer tick to write back after a mask change.
        ''' </summary>
        Dim sMaskText As String
        ''' <summary>
        ''' The mask without any sign; the signed form is always built as "-" plus this value.
        ''' </summary>
        Dim sMaskHour As String
        ''' <summary>
        ''' sMaskHour with its separators removed, so "00:00" gives "0000"; the _Text setter
        ''' compares its length to detect separator-free input.
        ''' </summary>
        Dim sMaskHourShort As String
        ''' <summary>
        ''' Set once select-all has happened for the current focus, so the mouse timer does not
        ''' select again; cleared on Leave.
        ''' </summary>
        Dim AlreadyFocused As Boolean
        Dim AllowMinus As Boolean
        Dim nOp As EnumOperation
    End Structure
    Private stPrivate As S_Private
    Private WithEvents oTmr As Timer

#Region "Dispose"
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Overrides, so a parent that disposes its controls reaches it too. MyBase.Dispose(disposing)
    ''' goes to the base, so there is no recursion.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
            End If

            Local_Finalize()
            Try
                MyBase.Dispose(disposing)
            Catch ex As Exception
            End Try
            disposed = True
        End If
    End Sub
#End Region

    Public Sub New()
        MyBase.New()
        Me.oTmr = New Timer
        ' A short delay, one tick per arming, so deferred work runs after the current mouse or key
        ' processing has finished.
        Me.oTmr.Interval = 30
        Me.InsertKeyMode = Windows.Forms.InsertKeyMode.Overwrite
        ' With prompt "0" and IncludePrompt, empty positions read as zeros, so a partly typed time
        ' still yields a full digit string.
        Me.PromptChar = "0"
        Me.TextMaskFormat = Windows.Forms.MaskFormat.IncludePrompt
        stPrivate.sMaskText = ""
        stPrivate.sMaskHour = _ToStr(EnumTimeObjectType.eTO_Time, 0, EnumTimeFormat.eTF_Short)
        MyBase.Mask = stPrivate.sMaskHour
        ' Removes every occurrence of the character at index 2, so a mask such as "00:00" gives
        ' "0000".
        stPrivate.sMaskHourShort = stPrivate.sMaskHour.Replace(stPrivate.sMaskHour.Substring(2, 1), "")
    End Sub
    ''' <summary>
    ''' Stops and releases the timer and clears the stored masks; Dispose(Boolean) calls it before
    ''' the base dispose.
    ''' </summary>
    Private Sub Local_Finalize()
        Try
            Me.oTmr.Enabled = False
            Me.oTmr.Dispose()
            Me.oTmr = Nothing
            stPrivate.sMaskText = ""
            stPrivate.sMaskHour = ""
            stPrivate.sMaskHourShort = ""
        Catch ex As Exception
        End Try
    End Sub

    <System.ComponentModel.Description("Consente inserimento valori negativi"), _
        System.ComponentModel.DefaultValue(False)> _
    Public Property _AllowMinus As Boolean
        Get
            Return stPrivate.AllowMinus
        End Get
        Set(ByVal value As Boolean)
            Dim sText As String

            stPrivate.AllowMinus = value
            ' Turning the option off drops a sign already shown and reapplies the current text
            ' under the unsigned mask; turning it on changes nothing until a minus is typed or
            ' assigned.
            If stPrivate.AllowMinus = False Then
                If MyBase.Mask.StartsWith("-") Then
                    sText = Me._Text
                    MyBase.Mask = stPrivate.sMaskHour
                    MyBase.Text = sText
                End If
            End If
            sText = Nothing
        End Set
    End Property
    <System.ComponentModel.Description("Impostazione stringa completa")> _
    Public Property _Text As String
        Get
            ' The text with prompts and without literals, as TextMaskFormat IncludePrompt gives it
            ' (Mono's Text shows prompts as blanks), leaves the sign out, so it is added back here.
            If Me._AllowMinus AndAlso MyBase.Mask.StartsWith("-") Then
                Return "-" & MyBase.MaskedTextProvider.ToString(True, False)
            Else
                Return MyBase.MaskedTextProvider.ToString(True, False)
            End If
        End Get
        Set(ByVal value As String)
            Dim sText As String = ""
            Dim n As Integer
            Dim nIndex As Integer = 0
            Dim nIndexMin(10) As Integer
            Dim nIndexMax(10) As Integer

            ' The sign is a mask literal, not input, so it moves into the mask and is removed from
            ' the value before parsing.
            If value.StartsWith("-") Then
                MyBase.Mask = "-" & stPrivate.sMaskHour
                value = value.Remove(0, 1)
            Else
                MyBase.Mask = stPrivate.sMaskHour
            End If
            ' Splits sMaskHour into runs of "0" positions, with each separator ending a run, so
            ' "00:00" gives the ranges 0-1 and 3-4; the arrays hold up to 11 runs.
            nIndex = 0
            nIndexMin(nIndex) = 0
            For n = 0 To stPrivate.sMaskHour.Length - 1
                If stPrivate.sMaskHour.Substring(n, 1) <> "0" Then
                    nIndexMax(nIndex) = n - 1
                    nIndex += 1
                    nIndexMin(nIndex) = n + 1
                End If
            Next
            nIndexMax(nIndex) = stPrivate.sMaskHour.Length - 1
            ' Copies each run from the same positions of value, so "12:34" yields "1234"; a run
            ' that ends past the value's end is skipped, and any failing Substring is ignored.
            For n = 0 To nIndex
                Try
                    If nIndexMax(n) < value.Length Then
                        sText &= value.Substring(nIndexMin(n), nIndexMax(n) - nIndexMin(n) + 1)
                    End If
                Catch ex As Exception
                End Try
            Next
            ' A value without separators, as the getter returns it, already holds the digits in order.
            If value.Length = stPrivate.sMaskHourShort.Length Then sText = value

            ' The base control fills the editable positions in order from sText.
            MyBase.Text = sText
            sText = Nothing
            Erase nIndexMin
            Erase nIndexMax
            nIndexMax = Nothing
            nIndexMin = Nothing
        End Set
    End Property

    Private Sub MaskedTextBox_InputTime_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        ' Keyboard focus selects all at once; with a mouse button down, the click would then place
        ' the caret, so selection waits for the timer tick.
        If Control.MouseButtons = MouseButtons.None Then
            MyBase.SelectAll()
            stPrivate.AlreadyFocused = True
        Else
            stPrivate.nOp = EnumOperation.MouseUp
            Me.oTmr.Enabled = True
        End If
    End Sub
    Private Sub MaskedTextBox_Input_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim nSelStart As Integer
        Dim nSelLenght As Integer

        ' Cleared on every key, so the tick only writes back text that this key saved.
        stPrivate.sMaskText = ""
        If Me._AllowMinus Then
            With sender
                Select Case e.KeyCode
                    ' Delete at the start of a signed value removes the sign: it sets the unsigned
                    ' mask, keeps the selection, and the tick writes back the saved digits.
                    Case Keys.Delete
                        If .SelectionStart = 0 Then
                            If .Mask.StartsWith("-") Then
                                ' With a wider selection nothing is saved, so the tick leaves the
                                ' text as the mask change left it.
                                If .SelectionLength <= 1 Then
                                    stPrivate.sMaskText = MyBase.MaskedTextProvider.ToString(True, False)
                                End If
                                nSelStart = .SelectionStart
                                nSelLenght = .SelectionLength
                                .Mask = stPrivate.sMaskHour
                                .SelectionStart = nSelStart
                                .SelectionLength = nSelLenght
                                e.Handled = True
                                stPrivate.nOp = EnumOperation.KeyUp
                                Me.oTmr.Enabled = True
                            End If
                        End If
                    ' Backspace just after the sign, at position 1, removes it in the same way.
                    Case Keys.Back
                        If .SelectionStart = 1 Then
                            If .Mask.StartsWith("-") Then
                                stPrivate.sMaskText = MyBase.MaskedTextProvider.ToString(True, False)
                                nSelStart = .SelectionStart
                                nSelLenght = .SelectionLength
                                .Mask = stPrivate.sMaskHour
                                .SelectionStart = nSelStart
                                .SelectionLength = nSelLenght
                                e.Handled = True
                                stPrivate.nOp = EnumOperation.KeyUp
                                Me.oTmr.Enabled = True
                            End If
                        End If
                    ' Minus at position 0 adds the sign by prefixing the mask; the tick then
                    ' writes back "-" plus the current digits, for example "-1234".
                    Case Keys.Subtract, Keys.OemMinus
                        If .SelectionStart = 0 Then
                            If Not .Mask.StartsWith("-") Then
                                stPrivate.sMaskText = "-" & MyBase.MaskedTextProvider.ToString(True, False)
                                .Mask = "-" & stPrivate.sMaskHour
                                e.Handled = True
                                stPrivate.nOp = EnumOperation.KeyUp
                                Me.oTmr.Enabled = True
                            End If
                        End If
                    Case Else
                        ' Typing over a selection that starts at the sign drops the sign first,
                        ' and the selection shrinks by one because the sign position no longer
                        ' exists. The key code is read as a character to test for digit and letter
                        ' keys.
                        If .SelectionStart = 0 AndAlso .SelectionLength > 0 _
                                AndAlso (Char.IsDigit(Chr(e.KeyCode)) _
                                OrElse Char.IsLetter(Chr(e.KeyCode)) _
                                OrElse Char.IsNumber(Chr(e.KeyCode))) Then
                            If .Mask.StartsWith("-") Then
                                nSelStart = .SelectionStart
                                nSelLenght = .SelectionLength
                                .Mask = stPrivate.sMaskHour
                                .SelectionStart = nSelStart
                                .SelectionLength = nSelLenght - 1
                                e.Handled = True
                            End If
                        End If
                End Select
            End With
        End If
    End Sub
    Private Sub MaskedTextBox_InputTime_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Leave
        ' Lets the next mouse focus select all again.
        stPrivate.AlreadyFocused = False
    End Sub
    Private Sub MaskedTextBox_InputTime_MaskChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MaskChanged
        Dim sChar As String
        Dim n As Integer

        ' Adopts only masks other than the known signed and unsigned ones, so the class's own sign
        ' toggling never redefines the format.
        If String.Compare(MyBase.Mask, stPrivate.sMaskHour) <> 0 AndAlso _
           String.Compare(MyBase.Mask, "-" & stPrivate.sMaskHour) <> 0 Then
            stPrivate.sMaskHour = MyBase.Mask
            If stPrivate.sMaskHour.StartsWith("-") Then
                stPrivate.sMaskHour = stPrivate.sMaskHour.Remove(0, 1)
            End If
            ' Removes every non-"0" character, so "00:00:00" becomes "000000"; masks of two
            ' characters or fewer are kept as they are.
            If stPrivate.sMaskHour.Length > 2 Then
                stPrivate.sMaskHourShort = stPrivate.sMaskHour
                For n = stPrivate.sMaskHourShort.Length - 1 To 0 Step -1
                    If stPrivate.sMaskHourShort.Substring(n, 1) <> "0" Then
                        sChar = stPrivate.sMaskHourShort.Substring(n, 1)
                        stPrivate.sMaskHourShort = stPrivate.sMaskHourShort.Replace(sChar, "")
                    End If
                Next
            Else
                stPrivate.sMaskHourShort = stPrivate.sMaskHour
            End If
        End If
        sChar = Nothing
    End Sub
    Private Sub oTmr_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles oTmr.Tick
        Dim nStart As Integer

        Try
            ' Disabled first, so each arming yields a single tick.
            Me.oTmr.Enabled = False
        Catch ex As Exception
        End Try

        Select Case stPrivate.nOp
            Case EnumOperation.MouseUp
                Try
                    ' Selects all only if the click left no selection and nothing has been
                    ' selected yet for this focus, so a drag selection is kept.
                    If Not stPrivate.AlreadyFocused Then
                        If MyBase.SelectionLength = 0 Then
                            stPrivate.AlreadyFocused = True
                            MyBase.SelectAll()
                        End If
                    End If
                Catch ex As Exception
                End Try
            Case EnumOperation.KeyUp
                Try
                    ' Restores the saved text after the mask change and keeps the caret start
                    ' where the mask change left it.
                    If Not String.IsNullOrEmpty(stPrivate.sMaskText) Then
                        nStart = MyBase.SelectionStart
                        MyBase.Text = stPrivate.sMaskText
                        MyBase.SelectionStart = nStart
                    End If
                Catch ex As Exception
                End Try
        End Select
        ' Cleared so a later tick repeats no action unless a handler sets it again.
        stPrivate.nOp = EnumOperation.None
    End Sub
End Class
End Namespace
