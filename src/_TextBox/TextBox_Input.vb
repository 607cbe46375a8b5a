Imports System.ComponentModel


Namespace _TextBox

    Public Class TextBox_Input
        Inherits TextBox

        Public Enum EnumStyleTextBox
            Generic
            Number
        End Enum
        ''' <summary>
        ''' Generic mode applies no filtering.
        ''' </summary>
        <Description("Tipo di input"), DefaultValue(0)> Public Property _Style As EnumStyleTextBox = EnumStyleTextBox.Generic
        <Description("Consente inserimento valori negativi"), DefaultValue(False)> Public Property _AllowMinus As Boolean = False
        <Description("Numero cifre decimali"), DefaultValue(0)> Public Property _DecimalsNumber As Int16 = 0

        Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
            MyBase.OnKeyDown(e)
            ' A key already handled by a KeyDown handler is not filtered again.
            If e.Handled Then Exit Sub
            Select Case _Style
                Case EnumStyleTextBox.Generic
                Case EnumStyleTextBox.Number
                    Number_OnKeyDown(e)
            End Select
        End Sub

        Private Sub Generic_OnKeyDown(ByRef e As System.Windows.Forms.KeyEventArgs)

        End Sub

        Private Sub Number_OnKeyDown(ByRef e As System.Windows.Forms.KeyEventArgs)
            Dim IsBlocked As Boolean = False    'Tasto da bloccare
            Dim n As Integer
            ' The separator is always '.', whatever the culture settings.
            Dim ch_Sep As Char = "."c
            Try
                ' Key combinations with Ctrl or Alt skip the filter entirely, and so do those with
                ' Shift, except on a letter or digit key, where Shift writes a capital or a symbol.
                If e.Control OrElse e.Alt Then Exit Sub
                If e.Shift AndAlso Not (e.KeyCode >= Keys.A AndAlso e.KeyCode <= Keys.Z) _
                    AndAlso Not (e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.D9) Then Exit Sub
                Select Case e.KeyCode
                    Case Keys.OemPeriod, Keys.Decimal   'Separatore decimale
                        If _DecimalsNumber <= 0 Then IsBlocked = True : Exit Select
                        'Controllo posizionamento separatore decimale
                        n = Me.Text.IndexOf(ch_Sep)
                        If n >= 0 Then
                            IsBlocked = True
                            'Se la selezione è compresa nel separatore decimale non lo blocco
                            If n >= Me.SelectionStart AndAlso n <= Me.SelectionStart + Me.SelectionLength - 1 Then IsBlocked = False
                        End If
                        'Controllo posizionamento segno
                        If Not IsBlocked Then
                            n = Me.Text.IndexOf("-")
                            If n >= 0 Then
                                ' The separator may not go at or before the minus sign.
                                If Me.SelectionStart <= n Then IsBlocked = True
                            End If
                            'Controllo numero decimali già inseriti (quelli selezionati vengono sostituiti)
                            If Not IsBlocked Then
                                ' Counts the characters after the selection, which would become
                                ' decimals if the separator were typed here. Example: "12.34",
                                ' caret at 2, nothing selected: 5-1-2+1-0 = 3, so with 2 decimals
                                ' allowed it is blocked.
                                n = Me.Text.Length - 1 - Me.SelectionStart + 1 - Me.SelectionLength
                                If n > _DecimalsNumber Then
                                    IsBlocked = True
                                End If
                            End If
                        End If
                        ' The keypad key writes the separator of the keyboard, a comma in many
                        ' cultures, so the '.' the checks look for is written in its place.
                        If Not IsBlocked AndAlso e.KeyCode = Keys.Decimal Then Me.SelectedText = ch_Sep : IsBlocked = True


                    Case Keys.OemMinus, Keys.Subtract   'Segno negativo
                        If Not _AllowMinus Then IsBlocked = True : Exit Select
                        If Me.SelectionStart > 0 Then IsBlocked = True : Exit Select
                        If Me.Text.IndexOf("-") >= 0 Then
                            IsBlocked = True
                            ' An existing minus can only be replaced by a selection that starts at
                            ' 0.
                            If Me.SelectionStart = 0 AndAlso Me.SelectionLength >= 1 Then IsBlocked = False
                        End If
                    Case Keys.D0 To Keys.D9, Keys.NumPad0 To Keys.NumPad9   'Numeri
                        If e.Shift Then IsBlocked = True : Exit Select
                        'Controllo sufficenza decimali per carattere
                        n = Me.Text.IndexOf(ch_Sep)
                        If n >= 0 Then
                            If Me.SelectionStart > n Then
                                ' Decimals there would be with the new digit, the selected ones it
                                ' replaces taken off. Example: "1.5" with caret at 3 gives 2,
                                ' allowed only when at least 2 decimals are permitted.
                                n = Me.Text.Length - n - Me.SelectionLength
                                If n > _DecimalsNumber Then IsBlocked = True
                            End If
                        End If

                    Case Keys.Delete, Keys.Back, Keys.Enter 'Cancellazioni
                        'Sempre permesse

                        'Va a capo
                        'Sempre permesso

                    Case Else
                        Select Case e.KeyCode
                            Case Keys.Enter 'A capo
                            Case Keys.Left 'Freccia sinistra
                            Case Keys.Right 'Freccia destra
                            Case Keys.Tab 'Tabulazione
                            Case Keys.End, Keys.Home 'Freccia fine/inizio
                            Case Else   'Blocco dei rimanenti tasti
                                IsBlocked = True
                        End Select
                End Select

                If IsBlocked Then
                    e.Handled = True
                    ' Suppressing the key press keeps the character from being inserted.
                    e.SuppressKeyPress = True
                Else
                    e.SuppressKeyPress = False
                End If

            Catch ex As Exception

            End Try
        End Sub

    End Class

End Namespace
