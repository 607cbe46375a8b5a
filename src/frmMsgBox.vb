Friend Class frmMsgBox

    Private Structure S_Button
        Dim WidthMax As Integer
        Dim WidthTotal As Integer
        Dim Number As Integer
        Dim SpaceBetweenButton As Integer
    End Structure
    Private Structure S_Private
        Dim DefaultButton As Integer
        Dim Exit_Timeout As Long
        Dim bExit As Boolean
        Dim TextSize As System.Drawing.Size
        Dim TextSizeFont As System.Drawing.Size
        Dim vButton() As _Button.CButton
        Dim Button As S_Button
    End Structure
    Private stPrivate As S_Private

    ''' <summary>
    ''' Holds the clicked button's Tag, 1 to 5. It stays 0 if no button is clicked.
    ''' </summary>
    Friend Property _ButtonPressed As Integer
    Private WithEvents tmrMain As New Timer
    Private swTimeout As New System.Diagnostics.Stopwatch

    ''' <summary>
    ''' vCaptionButton must not be Nothing. DefaultButton is 1-based, and Exit_Timeout is in
    ''' milliseconds, where 0 or less turns the timeout off.
    ''' </summary>
    Public Sub New(ByVal FormType As _Forms.MsgBox.EnumMsgBox, ByVal Title As String, ByVal Message As String, ByVal DefaultButton As Integer, ByVal Exit_Timeout As Long, ByVal vCaptionButton() As String)
        Dim oSize As System.Drawing.Size
        'Crea l'InitializeComponent()
        Me.InitializeComponent()

        'Imposta le unità d'uscita per il timer
        Me.stPrivate.bExit = False

        'Imposta le destinazioni
        Me.stPrivate.Button.SpaceBetweenButton = 6
        Me.stPrivate.DefaultButton = DefaultButton
        Me.stPrivate.Exit_Timeout = Exit_Timeout


        'assegna i pulsanti
        ReDim Me.stPrivate.vButton(4)
        Me.stPrivate.vButton(0) = Me.btnUser1
        Me.stPrivate.vButton(1) = Me.btnUser2
        Me.stPrivate.vButton(2) = Me.btnUser3
        Me.stPrivate.vButton(3) = Me.btnUser4
        Me.stPrivate.vButton(4) = Me.btnUser5

        'Assegna le proprietà al form e al messaggio
        Try

            For i As Integer = 0 To Me.stPrivate.vButton.Length - 1
                ' Every button starts 90 wide, so _ResizeButton takes the widest one after its
                ' caption is set.
                Me.stPrivate.vButton(i).Width = 90
            Next

            Me.Text = Title
            Me.txtMsgBox.BorderStyle = BorderStyle.None
            Me.txtMsgBox.Text = Message

            'Set Image di error
            Try
                If Me.picMsgBox.Image IsNot Nothing Then
                    Me.picMsgBox.Image.Dispose()
                End If
            Catch ex As Exception

            End Try
            ' Any other FormType shows no icon.
            Select Case FormType
                Case _Forms.MsgBox.EnumMsgBox.Question
                    Me.picMsgBox.Image = System.Drawing.SystemIcons.Question.ToBitmap
                Case _Forms.MsgBox.EnumMsgBox.Error
                    Me.picMsgBox.Image = System.Drawing.SystemIcons.Error.ToBitmap
                Case _Forms.MsgBox.EnumMsgBox.Information
                    Me.picMsgBox.Image = System.Drawing.SystemIcons.Information.ToBitmap
            End Select

        Catch ex As Exception

        End Try


        Try
            'imposta la dimensione massima e misura la grandezza del font
            oSize = New Drawing.Size(txtMsgBox.Width, Integer.MaxValue)
            'Misura la dimensione del testo in rapporto al size
            Me.stPrivate.TextSizeFont = System.Windows.Forms.TextRenderer.MeasureText("Ap", txtMsgBox.Font, oSize, System.Windows.Forms.TextFormatFlags.TextBoxControl)

            'Reset the oSize annd the measure text and set size
            oSize = New Drawing.Size(txtMsgBox.Width, Integer.MaxValue)
            'misura i caratteri del testo e imposta la grandezza.
            Me.stPrivate.TextSize = System.Windows.Forms.TextRenderer.MeasureText(txtMsgBox.Text, txtMsgBox.Font, oSize, TextFormatFlags.TextBoxControl Or System.Windows.Forms.TextFormatFlags.WordBreak)

            'imposta il pulsante nome e visibilità
            For i As Integer = 0 To Me.stPrivate.vButton.Length - 1
                ' Captions past the fifth are ignored. A button without a caption keeps its
                ' designer text and visibility.
                If i < vCaptionButton.Length Then
                    With Me.stPrivate.vButton(i)
                        .Text = vCaptionButton(i)
                        .Visible = True
                    End With
                End If
            Next

        Catch ex As Exception

        End Try

        'impsta il numero del pulsante
        Me.stPrivate.Button.Number = Math.Min(vCaptionButton.Count, Me.stPrivate.vButton.Length)
        ' Number is at least 1, so the first button is always laid out even with no captions. The
        ' calls below must run in this order: button widths, then form size, then centring on the
        ' final ClientSize.
        Me.stPrivate.Button.Number = Math.Max(1, Me.stPrivate.Button.Number)

        'cambia la grandezza del pulsante secondo una matrice comune regolando la posizione dei pulsanti
        Me._ResizeButton()

        'cambia la grandezza del form
        Me._ResizeForm()

        'regola la posizione del pulsante
        Me._PositionButton()

    End Sub

    Private Sub _PositionButton()
        Dim Location As System.Drawing.Point

        'Set initial button position
        Try
            ' The row is centred. With ClientSize.Width 400 and WidthTotal 282, the first button
            ' goes at 59.
            Me.stPrivate.vButton(0).Left = CInt((ClientSize.Width - Me.stPrivate.Button.WidthTotal) / 2)
        Catch ex As Exception

        End Try

        'Move the others buttonsusing the first button location
        For i As Integer = 1 To Me.stPrivate.Button.Number - 1
            Try
                'add new button location
                Location = Me.stPrivate.vButton(i).Location
                ' Every button has the same WidthMax, so each one follows the previous one's left
                ' edge plus one width and the gap.
                Location.X = Me.stPrivate.vButton(i - 1).Left + Me.stPrivate.Button.WidthMax + Me.stPrivate.Button.SpaceBetweenButton
                Me.stPrivate.vButton(i).Location = Location
            Catch ex As Exception

            End Try
        Next

    End Sub
    Private Sub _ResizeForm()
        'Regolo la dimensione del form, la grandezza del testo e dell'immagine
        'cambio la larghezza e l'altezza del form in base al testo
        Dim l As Integer
        Dim bIsVertical As Boolean
        Dim oSize1 As System.Drawing.Size = Me.Size
        Dim oSize2 As System.Drawing.Size = Me.txtMsgBox.Size

        'imposta la larghezza del testo
        If Me.stPrivate.TextSize.Width < oSize2.Width Then
            ' A narrow text shrinks the box to its width plus 22, and the form to the box's right
            ' edge plus 11.
            oSize2.Width = Me.stPrivate.TextSize.Width + 22
            oSize1.Width = Me.txtMsgBox.Left + oSize2.Width + 11
        End If

        Try
            'controlla se il Form è largo abbastanza per contenere i pulsanti
            If Me.stPrivate.Button.WidthTotal + 24 > oSize1.Width Then
                ' The form is widened to fit the whole button row, and the text box is then
                ' stretched to fill it.
                oSize1.Width = Me.stPrivate.Button.WidthTotal + 22
                oSize2.Width = oSize1.Width - Me.txtMsgBox.Left - 11
            End If

            'prova la landscape view e imposta la grandezza dell'altezza
            If Me.txtMsgBox.Height < Me.stPrivate.TextSizeFont.Height + Me.stPrivate.TextSize.Height Then
                ' If the text plus one extra line would not fit the designed height, the box keeps
                ' that height and scrolls instead of growing.
                bIsVertical = True
            End If

            'Impsta l'altezza in orrizontale con spazio del testo
            If Not bIsVertical Then
                oSize2.Height = Me.stPrivate.TextSize.Height + 6
            Else
                Me.txtMsgBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical

            End If
            'imposta l'altezza textsize
            If Not Me.txtMsgBox.Size.Equals(oSize2) Then
                Me.txtMsgBox.Size = oSize2
            End If

            'imposta l'altezza del Form
            l = System.Windows.Forms.SystemInformation.CaptionHeight + Math.Max(Me.txtMsgBox.Top + Me.txtMsgBox.Height, Me.picMsgBox.Top + Me.picMsgBox.Height)
            ' This reads the height still set by the designer, keeping the strip below the button
            ' top, which holds the bottom-anchored buttons, at its designed size.
            l += Me.Height - Me.btnUser1.Top
            oSize1.Height = l + 8
            Me.Size = oSize1

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' All shown buttons get the widest width. With three 90-wide buttons and a 6 pixel gap,
    ''' WidthTotal is (90+6)*3-6 = 282.
    ''' </summary>
    Private Sub _ResizeButton()
        Dim i As Integer

        'visualizza il massimo delle dimensioni del pulsante maggiore
        Me.stPrivate.Button.WidthMax = 0

        For i = 0 To Me.stPrivate.Button.Number - 1
            Me.stPrivate.Button.WidthMax = Math.Max(Me.stPrivate.Button.WidthMax, Me.stPrivate.vButton(i).Width)
        Next

        'Larghezza del pulsante
        For i = 0 To Me.stPrivate.Button.Number - 1
            ' AutoSize is switched off so the shared width is not changed again by the caption.
            Me.stPrivate.vButton(i).AutoSize = False
            Me.stPrivate.vButton(i).Width = Me.stPrivate.Button.WidthMax
        Next

        'Larghezza dei pulsanti
        Me.stPrivate.Button.WidthTotal = ((Me.stPrivate.Button.WidthMax + Me.stPrivate.Button.SpaceBetweenButton) * Me.stPrivate.Button.Number) - Me.stPrivate.Button.SpaceBetweenButton
    End Sub

    ''' <summary>
    ''' After this runs, vButton is Nothing, so _ButtonColor throws.
    ''' </summary>
    Private Sub Local_Finalize()
        Dim i As Integer

        'Resetta timer e variabili
        Me.stPrivate.bExit = True

        'disabilita il timer
        Me.tmrMain.Enabled = False

        'Dispios i timer
        Try
            Me.tmrMain.Dispose()
            Me.tmrMain = Nothing
        Catch ex As Exception

        End Try

        'Dispose e reset le immagini
        Try
            ' The Image may be Nothing when no icon was set.
            Me.picMsgBox.Image.Dispose()

        Catch ex As Exception

        End Try

        Me.picMsgBox.Image = Nothing

        'reset strut
        Me.stPrivate.TextSize = New System.Drawing.Size

        'Dispose pulsante
        For i = 0 To Me.stPrivate.vButton.Length - 1
            Me.stPrivate.vButton(i) = Nothing
        Next
        Me.stPrivate.vButton = Nothing

    End Sub

    Public Sub _Dispose()

        'Finalizza il do l
        Me.Local_Finalize()

    End Sub

    Public Sub _ButtonColor(ByVal BackColor1 As System.Drawing.Color, ByVal BackColor2 As System.Drawing.Color, ByVal ForeColor As System.Drawing.Color)
        'imposta il colore backcolro del pulsante.
        For i As Integer = 0 To Me.stPrivate.vButton.Length - 1
            With Me.stPrivate.vButton(i)
                ' Passing Color.Empty leaves that colour unchanged.
                If BackColor1 <> Drawing.Color.Empty Then
                    ._Color1 = BackColor1
                End If

                If BackColor2 <> Drawing.Color.Empty Then
                    ._Color2 = BackColor2
                End If
                If ForeColor <> Drawing.Color.Empty Then
                    .ForeColor = ForeColor
                End If
            End With

        Next
    End Sub

    ''' <summary>
    ''' One handler serves all five buttons. Hiding rather than closing leaves _ButtonPressed
    ''' readable.
    ''' </summary>
    Private Sub btnUser1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUser1.Click, btnUser2.Click, btnUser3.Click, btnUser4.Click, btnUser5.Click

        Me.stPrivate.bExit = True
        ' The stopwatch is stopped so a later tick cannot press the default button.
        Me.swTimeout.Reset()

        'Disabilita il timer
        Me.tmrMain.Enabled = False

        'salva l'uscita e nasconde il form poichè (imposta il timer per scaricare il modulo)
        Try
            Me._ButtonPressed = sender.Tag
        Catch ex As Exception

        End Try

        ' A DialogResult ends ShowDialog and hides the form; Hide() under Mono leaves the other forms disabled.
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub frmMsgBox_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Me.stPrivate.bExit = True
    End Sub

    Private Sub frmMsgBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            'imposta il pulsante forcus
            If (Me.stPrivate.DefaultButton >= 1) AndAlso (Not Me.stPrivate.DefaultButton > Me.stPrivate.Button.Number) Then
                ' An out-of-range DefaultButton leaves the focus where it is.
                Me.stPrivate.vButton(Me.stPrivate.DefaultButton - 1).Select()
                Me.AcceptButton = Me.stPrivate.vButton(Me.stPrivate.DefaultButton - 1)
            End If
        Catch ex As Exception

        End Try

        'Se il timeout è impostato, avvio lo stopwatch
        If Me.stPrivate.Exit_Timeout > 0 Then
            Me.swTimeout.Restart()
        End If

        Try
            'forza ilform a rimanere davanti alle altre finestre.
            Me.TopMost = True
        Catch ex As Exception

        End Try

        'imposta il timer e si attiva
        Me.tmrMain.Interval = 500
        ' The timeout is only checked on each 500 ms tick, so a 3000 ms timeout presses the button
        ' somewhere between 3000 and 3500 ms.
        Me.tmrMain.Enabled = True

    End Sub

    ''' <summary>
    ''' The timer is switched off on entry and re-armed only while bExit is False, so a button press
    ''' stops the ticking for good.
    ''' </summary>
    Private Sub tmrMain_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrMain.Tick
        Try
            'disabilita il timer
            Me.tmrMain.Enabled = False

            'porta il form in primo piano
            Me.BringToFront()

            'Se non si fa il breack, ricomincia il timer
            If Not Me.stPrivate.bExit Then
                Me.tmrMain.Enabled = True
            End If

            If Me.stPrivate.Exit_Timeout > 0 Then
                'controlla se il timeout è stato raggiunto e, se si, simula il bottone premuto.
                If Me.swTimeout.ElapsedMilliseconds >= Me.stPrivate.Exit_Timeout Then
                    ' The stopwatch is reset before the click so the timeout cannot fire a second
                    ' time.
                    Me.swTimeout.Reset()
                    Try
                        ' A DefaultButton outside 1 to Number falls back to the first button.
                        If (Me.stPrivate.DefaultButton >= 1) AndAlso (Not Me.stPrivate.DefaultButton > Me.stPrivate.Button.Number) Then
                            Me.stPrivate.vButton(Me.stPrivate.DefaultButton - 1).PerformClick()
                        Else
                            Me.stPrivate.vButton(0).PerformClick()
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

End Class
