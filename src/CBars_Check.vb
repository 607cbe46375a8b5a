' Lays out a row or column of single-line check buttons inside a panel that sits between two arrow
' buttons, and scrolls it when the items don't fit. _Add and the removal methods keep the _Item
' list and the panel's children matched, and each change ends in _Control_Move. _Control_Move
' first calls _Control_Resize to put the panel between the arrows, then places every item from the
' scroll offset stPrivate.Left. The arrow clicks and the checked-changed handler work together on
' two shared values, Left and FirstElementVisible, and then call _Control_Move to redraw. In
' single-selection mode the handler keeps exactly one item checked and scrolls the checked item
' into view.
Imports System.Drawing.Drawing2D
Imports WelsaLio_GP._Misc.modMiscellaneous
Imports WelsaLio_GP._Font.modFonts
Public Class CBars_Check


#Region " Class Variable "

    Private Structure S_Private
        ''' <summary>
        ''' Length of each item along the strip, in pixels; the cross dimension always follows the
        ''' control.
        ''' </summary>
        Dim Size As Integer
        Dim Arrow_ButtonSize As Integer '16

        ''' <summary>
        ''' Index of the first visible item whose start lies at or after the panel's start; the
        ''' arrow clicks step from it.
        ''' </summary>
        Dim FirstElementVisible As Integer
        ''' <summary>
        ''' Offset of the strip's start from the panel's start: zero when not scrolled, negative
        ''' when scrolled forward.
        ''' </summary>
        Dim Left As Integer

        ''' <summary>
        ''' Set from the control's shape in _Control_Resize, which only ever sets it to True.
        ''' </summary>
        Dim bVertical As Boolean
    End Structure
    '
    Private stPrivate As S_Private
#End Region

#Region " Class Properties "
    '
    Public Property _Autosize As Boolean
    '
    '
    Public Property _Arrow_ButtonDown As _Button.CButton
        Get
            Return btnDown
        End Get
        Set(ByVal Value As _Button.CButton)
            ' btnDown carries Handles clauses, so by language rule assigning it here also moves
            ' btnDown_Click onto the new button.
            btnDown = Value

        End Set
    End Property
    Public Property _Arrow_ButtonUp As _Button.CButton
        Get
            Return btnUp
        End Get
        Set(ByVal Value As _Button.CButton)
            btnUp = Value

        End Set
    End Property
    ''' <summary>
    ''' A new length moves the panel and the arrows at once; assigning the same value does no
    ''' layout.
    ''' </summary>
    Public Property _Arrow_ButtonSize As Integer
        Set(ByVal Value As Integer)
            If stPrivate.Arrow_ButtonSize <> Value Then
                stPrivate.Arrow_ButtonSize = Value
                _Control_Move()
            End If
        End Set
        Get
            Return stPrivate.Arrow_ButtonSize
        End Get
    End Property
    ''' <summary>
    ''' Under _Autosize a horizontal strip uses each item's measured width instead, so there this
    ''' value matters only vertically.
    ''' </summary>
    Public Property _Size As Integer
        Set(ByVal Value As Integer)
            If stPrivate.Size <> Value Then
                stPrivate.Size = Value
                _Control_Move()
            End If
        End Set
        Get
            Return stPrivate.Size
        End Get
    End Property
    ''' <summary>
    ''' When False, the handler does nothing: no unchecking of others, no scrolling and no
    ''' _evChecked.
    ''' </summary>
    Public Property _SingleSelection As Boolean = True
    '
#End Region

#Region " Class Events "
    ''' <summary>
    ''' Raised only in single-selection mode and only when an item becomes checked, after any
    ''' scrolling is done.
    ''' </summary>
    Public Event _evChecked(ByVal sender As _CheckBox.CCheckBoxButton)

#End Region

#Region " Class Construction "

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        With stPrivate
            .Arrow_ButtonSize = 16

            .Size = 100

        End With

    End Sub
    '
#End Region

#Region " Class Method "
    ''' <summary>
    ''' Items put into this list directly get no parent panel and no CheckedChanged handler; _Add
    ''' does both.
    ''' </summary>
    Public _Item As List(Of _CheckBox.CCheckBoxButton) = New List(Of _CheckBox.CCheckBoxButton)
    '
    Public Sub _Add(ByRef Key As String, Text As String)
        '
        If String.IsNullOrEmpty(Key) Then Key = _Guid_Get()
        '
        Call SuspendLayout()
        '
        Call _Item.Add(New _CheckBox.CCheckBoxButton)
        '
        With _Item(_Item.Count - 1)
            ' Making the panel the parent lets the panel clip items that are scrolled outside it.
            .Parent = pnlButton
            .AutoSize = False

            ' The key lives in Tag; _Remove, _IndexFromKey and the single-selection handler all
            ' match items by it, and with duplicate keys they act on the first or the last match.
            .Tag = Key
            .Text = Text
            .ForeColor = Color.FromArgb(40, 40, 40)
            '
            '
            ._BorderColor = Color.Gray
            ._BorderSize = 1
            ._BorderSizeGotFocus = 1

            ._OffsetDown = 0
            '
            ._Color1 = Color.WhiteSmoke
            ._Color2 = Color.Silver
            ._ColorChecked1 = Color.FromArgb(255, 192, 128)
            ._ColorChecked2 = Color.White


            .Visible = True

            ' Every item shares one handler, which finds the sender in the list by its Tag.
            AddHandler .CheckedChanged, AddressOf _Event_CheckedChanged

        End With


        ' Layout is redone with layout still suspended, so the new item shows only in its final
        ' place.
        Call _Control_Move()

        Call ResumeLayout()

    End Sub
    '
    Public Sub _Remove(ByVal Key As String)
        ' Removes only the first item whose Tag equals Key; an unknown key changes nothing but the
        ' layout.
        Dim I As Integer
        '
        Call SuspendLayout()
        '
        For I = 0 To _Item.Count - 1
            If String.Compare(_Item(I).Tag, Key) = 0 Then
                With _Item(I)
                    RemoveHandler .CheckedChanged, AddressOf _Event_CheckedChanged
                    '
                End With
                ' The handler is taken off before Dispose so the disposed item can't call back
                ' into this control.
                _Item(I).Dispose()
                _Item(I) = Nothing
                Call _Item.RemoveAt(I)
                Exit For
            End If
        Next I
        '
        Call _Control_Move()

        Call ResumeLayout()
    End Sub
    '
    Public Sub _RemoveAt(ByVal Index As Integer)
        ' Index must lie between 0 and _Item.Count - 1.
        Call SuspendLayout()
        '
        With _Item(Index)
            RemoveHandler .CheckedChanged, AddressOf _Event_CheckedChanged
            '
        End With
        _Item(Index).Dispose()
        _Item(Index) = Nothing
        Call _Item.RemoveAt(Index)
        '
        Call _Control_Move()

        Call ResumeLayout()
    End Sub
    '
    Public Sub _Clear()
        ' Each _RemoveAt nests its own SuspendLayout inside this one; WinForms lays out only when
        ' the outermost ResumeLayout runs.
        Dim I As Integer
        '
        Call SuspendLayout()
        '
        For I = _Item.Count - 1 To 0 Step -1
            ' Going backwards keeps the lower indexes valid while items are removed.
            Call _RemoveAt(I)
        Next I
        '
        stPrivate.Left = 0
        ' With no items left, the scroll position goes back to the start.
        stPrivate.FirstElementVisible = 0
        Call _Control_Move()

        Call ResumeLayout()
    End Sub
    '
    Public Function _IndexFromKey(ByVal Key As String) As Integer
        Dim I As Integer
        ' Stays at -1 when no item's Tag equals Key.
        _IndexFromKey = -1
        '
        For I = 0 To _Item.Count - 1
            '
            If String.Compare(_Item(I).Tag, Key) = 0 Then
                _IndexFromKey = I
                Exit For
            End If
        Next I
    End Function
    '
    Public Sub _Control_Move()
        '
        Call _Control_Resize()
        ' The strip goes back to its start when the item it was scrolled to is gone.
        If stPrivate.FirstElementVisible >= _Item.Count Then stPrivate.Left = 0 : stPrivate.FirstElementVisible = 0
        '
        Dim PntItem As Point
        ' Layout starts with _Control_Resize, so the panel is shrunk between the arrows each time
        ' and is widened again further down only if no scrolling is needed.
        Dim szItem As Size
        Dim szTmp As Size
        Dim I As Integer
        Dim bVisibleArrow As Boolean
        '
        If _Autosize = True Then
            For I = 0 To _Item.Count - 1
                ' Turning AutoSize on and reading Size measures the item's natural size; turning
                ' it off then fixes that size, with the cross dimension forced to the control's.
                _Item(I).AutoSize = True

                szItem = _Item(I).Size
                _Item(I).AutoSize = False
                If stPrivate.bVertical = True Then

                    szItem.Width = Me.Width
                Else
                    szItem.Height = Me.Height
                End If

                _Item(I).Size = szItem
            Next
        End If
        '
        If stPrivate.bVertical = True Then
            ' Base item size: full control width by _Size in a column, or full control height by
            ' _Size in a row.
            szItem.Width = Me.Width
            szItem.Height = _Size
            '
            PntItem.Y = stPrivate.Left
            '
        Else
            szItem.Height = Me.Height
            szItem.Width = _Size
            '
            PntItem.X = stPrivate.Left

        End If
        '

        For I = 0 To _Item.Count - 1
            ' Visible items are placed back to back from Left, as the scroll code counts them; a
            ' hidden item takes no room. While the panel itself is not shown every item reads as
            ' hidden, so all of them take room until the panel shows and the layout is redone.
            With _Item(I)
                szTmp = szItem
                '
                If _Autosize = True Then
                    If stPrivate.bVertical = False Then
                        ' In a row under _Autosize, each item keeps its measured width; a column
                        ' always uses _Size.
                        szTmp.Width = _Item(I).Size.Width
                    End If
                End If
                '
                .Location = PntItem
                .Size = szTmp

                If .Visible = True OrElse pnlButton.Visible = False Then
                    If stPrivate.bVertical = True Then
                        PntItem.Y = PntItem.Y + szTmp.Height
                    Else
                        PntItem.X = PntItem.X + szTmp.Width
                    End If
                End If

            End With
        Next I
        '
        If _Item.Count > 0 Then
            '
            With _Item(_Item.Count - 1)
                ' The arrows show only when the strip overruns the panel at either end; PntItem
                ' is the end of the strip.
                If stPrivate.bVertical = True Then
                    If _Item(0).Top < 0 OrElse PntItem.Y > pnlButton.Height Then
                        bVisibleArrow = True
                    End If
                Else
                    If _Item(0).Left < 0 OrElse PntItem.X > pnlButton.Width Then
                        bVisibleArrow = True
                    End If
                End If
                '
            End With


        End If
        '
        btnUp.Visible = bVisibleArrow
        ' The overrun test ran against the shrunk panel, so the arrows appear exactly when the
        ' items don't fit between them.
        btnDown.Visible = bVisibleArrow

        If bVisibleArrow = False Then
            ' Without arrows the panel is grown over the space the arrows held. For example, with
            ' a 200-wide row and 16-pixel arrows, btnDown.Left is 184, so the width is 184 + 16 -
            ' 0 = 200.
            PntItem = pnlButton.Location
            szItem = pnlButton.Size

            If stPrivate.bVertical = True Then
                PntItem.Y = btnUp.Top
                szItem.Height = btnDown.Top + btnDown.Height - PntItem.Y
            Else
                PntItem.X = btnUp.Top
                szItem.Width = btnDown.Left + btnDown.Width - PntItem.X
            End If

            pnlButton.Location = PntItem
            pnlButton.Size = szItem
        End If

    End Sub
    '
    Private Sub _Event_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Runs for every item whose Checked changes, including those unchecked by the loop below.
        Dim I As Integer
        Dim J As Integer
        Dim iFirstVisibleIndex As Integer = -1
        Dim iLastVisibleIndex As Integer
        Dim iSizeControl As Integer
        '
        Dim iSizeArea As Integer
        '
        Dim iSenderIndex As Integer
        '
        If _SingleSelection = True Then
            ' Checking an item unchecks all the others; each of those unchecks comes back here as
            ' an unchecked sender.
            If sender.Checked = True Then
                For I = 0 To _Item.Count - 1
                    With _Item(I)

                        ' If keys repeat, the sender's index is the last item carrying its key,
                        ' and items sharing its key are not unchecked.
                        If String.Compare(.Tag, sender.tag) = 0 Then
                            iSenderIndex = I

                        End If

                        If .Checked = True Then
                            If String.Compare(.Tag, sender.tag) <> 0 Then
                                .Checked = False
                            End If
                            '
                        End If
                        ' The first and last visible indexes decide whether a scroll should snap
                        ' to the start or align to the end.
                        If .Visible = True Then
                            iLastVisibleIndex = I
                            If iFirstVisibleIndex < 0 Then
                                iFirstVisibleIndex = I
                            End If

                        End If
                        '
                    End With
                Next I
                '
                If stPrivate.bVertical = True Then
                    I = sender.top
                    J = sender.height
                    iSizeArea = pnlButton.Height

                Else
                    I = sender.left
                    J = sender.width
                    iSizeArea = pnlButton.Width

                End If



                '
                If I + J > iSizeArea AndAlso J > iSizeArea = False Then

                    ' The sender overruns the panel end but fits in it. If it is the last visible
                    ' item, its end is aligned with the panel end; otherwise the strip moves back
                    ' by the sender's own length.
                    If iSenderIndex = iLastVisibleIndex Then
                        stPrivate.FirstElementVisible = iSenderIndex

                        ' Example: with a 168 panel and three 100 items, sender 2 gives Left = 168
                        ' - 100 - 100 - 100 = -132, so the sender starts at 68 and ends at 168.
                        stPrivate.Left = iSizeArea - J

                        For I = iSenderIndex - 1 To 0 Step -1
                            If _Item(I).Visible = True Then

                                If stPrivate.bVertical = True Then
                                    stPrivate.Left -= _Item(I).Height
                                Else
                                    stPrivate.Left -= _Item(I).Width
                                End If


                            End If
                        Next I

                    Else
                        ' The sender moves back by its length, which is not always enough to bring
                        ' its end inside.
                        stPrivate.Left -= J
                    End If

                    Call _Control_Move()

                Else
                    ' The sender starts before the panel, so the strip moves forward by the
                    ' sender's length.
                    If If(stPrivate.bVertical, sender.Top, sender.left) < 0 Then
                        stPrivate.Left += J
                        '
                        If iSenderIndex = iFirstVisibleIndex AndAlso stPrivate.Left <> 0 Then
                            ' Reaching the first visible item snaps the strip to the start, since
                            ' end alignment can leave offsets that are not whole item lengths.
                            stPrivate.Left = 0
                        End If

                        Call _Control_Move()
                    End If
                End If


                ' FirstElementVisible is rebuilt from Left by adding visible item lengths until
                ' the running start is no longer negative. With Left = -132 and items of 100, the
                ' running start goes -132, -32, 68, so the result is item 2.
                iSizeControl = stPrivate.Left

                For I = 0 To _Item.Count - 1
                    If _Item(I).Visible = True Then
                        If iSizeControl >= 0 Then
                            stPrivate.FirstElementVisible = I
                            Exit For
                        Else
                            If stPrivate.bVertical = True Then
                                iSizeControl += _Item(I).Height
                            Else
                                iSizeControl += _Item(I).Width
                            End If

                        End If

                    End If
                Next I
                '
                RaiseEvent _evChecked(sender)

            Else
                ' Unchecking the only checked item is undone, so at least one item stays checked.
                For I = 0 To _Item.Count - 1
                    If _Item(I).Checked = True Then
                        Exit For
                    End If
                Next I
                If I >= _Item.Count Then
                    sender.Checked = True
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Any change of size can change the orientation, the panel size and whether the arrows are
    ''' needed.
    ''' </summary>
    Private Sub UC_Bars_Check_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        Call _Control_Move()

    End Sub

    Private Sub pnlButton_VisibleChanged(sender As Object, e As System.EventArgs) Handles pnlButton.VisibleChanged
        ' Items hidden before the panel showed are read only now.
        If pnlButton.Visible = True Then Call _Control_Move()

    End Sub

    Private Sub _Control_Resize()

        ' A control taller than it is wide becomes a column with up and down arrows; otherwise the
        ' left and right arrows are used.
        If Me.Height > Me.Width Then
            stPrivate.bVertical = True
        End If

        Call SuspendLayout()
        '
        Dim Pnt As Point = Me.Location
        Dim Size As Size = Me.Size
        '
        If stPrivate.bVertical = True Then
            Me.btnUp._ImageDefault = _Button.CButton.EnumImageDefault.Arrow_Up
            Me.btnDown._ImageDefault = _Button.CButton.EnumImageDefault.Arrow_Down
            '
            Pnt.Y = stPrivate.Arrow_ButtonSize
            Pnt.X = 0

            ' The panel starts one arrow length in and is two arrow lengths shorter than the
            ' control; 200 wide with 16-pixel arrows gives X = 16 and width 168.
            Size.Height = Size.Height - stPrivate.Arrow_ButtonSize * 2
        Else
            Me.btnUp._ImageDefault = _Button.CButton.EnumImageDefault.Arrow_Left
            Me.btnDown._ImageDefault = _Button.CButton.EnumImageDefault.Arrow_Right

            Pnt.Y = 0
            Pnt.X = stPrivate.Arrow_ButtonSize

            Size.Width = Size.Width - stPrivate.Arrow_ButtonSize * 2

        End If
        pnlButton.Location = Pnt
        pnlButton.Size = Size

        ' Both arrows take the control's full cross size and one arrow length along the strip.
        If stPrivate.bVertical = True Then
            Pnt.Y = 0
            Size.Height = stPrivate.Arrow_ButtonSize
        Else
            Pnt.X = 0
            Size.Width = stPrivate.Arrow_ButtonSize
        End If

        Me.btnUp.Location = Pnt
        Me.btnUp.Size = Size

        If stPrivate.bVertical = True Then
            Pnt.Y = Pnt.Y + (Me.Height - stPrivate.Arrow_ButtonSize)
        Else
            ' btnDown sits at the far end; 200 wide with 16-pixel arrows puts it at X = 184.
            Pnt.X = Pnt.X + (Me.Width - stPrivate.Arrow_ButtonSize)
        End If

        Me.btnDown.Location = Pnt

        Me.btnDown.Size = Size

        Call ResumeLayout()

    End Sub


    ''' <summary>
    ''' Steps the strip forward by one item until the last visible item is fully in view.
    ''' </summary>
    Private Sub btnDown_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDown.Click
        Dim I As Integer
        Dim iSizeArea As Integer
        Dim iStart As Integer
        Dim iSizeControl As Integer
        Dim iSizeButton As Integer
        Dim iSizeFirst As Integer


        '
        For I = _Item.Count - 1 To 0 Step -1
            ' iStart is the last visible item; with none visible it stays 0.
            If _Item(I).Visible = True Then
                iStart = I
                Exit For

            End If
        Next

        ' An empty list makes _Item(iStart) throw, and the empty Catch swallows it, so the click
        ' does nothing.
        Try
            '

            If stPrivate.bVertical = True Then
                iSizeArea = _Item(iStart).Top
                iSizeButton = _Item(iStart).Height
                iSizeControl = pnlButton.Height
            Else
                iSizeArea = _Item(iStart).Left
                iSizeButton = _Item(iStart).Width

                iSizeControl = pnlButton.Width
            End If

            ' Nothing moves once the last item ends inside the panel, or when it is longer than
            ' the panel.
            If iSizeArea + iSizeButton > iSizeControl = True AndAlso iSizeButton > iSizeControl = False Then

                For I = stPrivate.FirstElementVisible + 1 To iStart
                    If _Item(I).Visible = True Then
                        ' The old first item's length is kept as the step; if no later visible
                        ' item exists, the step stays 0.
                        iSizeFirst = If(stPrivate.bVertical, _Item(stPrivate.FirstElementVisible).Height, _Item(stPrivate.FirstElementVisible).Width)
                        stPrivate.FirstElementVisible = I
                        Exit For
                    End If
                Next I

                ' If the last item starts inside the panel, its end is aligned with the panel end;
                ' otherwise the strip steps back by the length of the item leaving view, the old
                ' first one.
                If iSizeArea <= iSizeControl Then
                    ' Example with a 168 panel and items of 100: from Left = 0 the first click
                    ' takes the step branch, giving Left = -100; the next click aligns item 2's
                    ' end, giving Left = 168 - 300 = -132.
                    stPrivate.Left = iSizeControl - iSizeButton


                    For I = iStart - 1 To 0 Step -1
                        If _Item(I).Visible = True Then

                            If stPrivate.bVertical = True Then
                                stPrivate.Left -= _Item(I).Height
                            Else
                                stPrivate.Left -= _Item(I).Width
                            End If

                        End If
                    Next I

                Else
                    stPrivate.Left -= iSizeFirst
                End If


                Call _Control_Move()
            End If


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Steps the strip back by one visible item, the reverse of btnDown_Click.
    ''' </summary>
    Private Sub btnUp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUp.Click
        Dim I As Integer

        Dim iStart As Integer
        Dim iSizeControl As Integer
        '
        For I = 0 To _Item.Count - 1
            ' iStart is the first visible item; FirstElementVisible at or before it means the
            ' strip is already at its start.
            If _Item(I).Visible = True Then
                iStart = I
                Exit For

            End If
        Next

        If stPrivate.FirstElementVisible <= iStart Then
            Exit Sub
        End If

        ' Moves FirstElementVisible to the nearest visible item before it.
        For I = stPrivate.FirstElementVisible - 1 To iStart Step -1
            If _Item(I).Visible = True Then
                stPrivate.FirstElementVisible = I
                Exit For
            End If
        Next I

        If stPrivate.bVertical = True Then
            ' The step is the length of the item coming into view, the new first one.
            iSizeControl = _Item(stPrivate.FirstElementVisible).Height
        Else
            iSizeControl = _Item(stPrivate.FirstElementVisible).Width

        End If
        stPrivate.Left += iSizeControl
        '
        If stPrivate.FirstElementVisible = iStart Then
            ' Reaching the first item snaps Left to 0. From -132 with items of 100, one click
            ' gives -32 and the next gives 68, which is reset to 0.
            If stPrivate.Left <> 0 Then
                stPrivate.Left = 0
            End If
        End If
        '
        Call _Control_Move()

    End Sub

#End Region

End Class
