Imports System.ComponentModel

Namespace _CheckBox
''' <summary>
''' A CButton that toggles on each click. While checked it is painted with _ColorChecked1 and
''' _ColorChecked2 in place of _Color1 and _Color2.
''' </summary>
Public Class CCheckBoxButton
    Inherits _Button.CButton

    ''' <summary>
    ''' Raised on every change of Checked, from a click or from code.
    ''' </summary>
    Public Event CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' Color1 and Color2 are the unchecked colours; the base class holds whichever pair is shown.
    ''' </summary>
    Private Structure S_Private
        Dim Checked As Boolean
        Dim Color1 As Color
        Dim Color2 As Color
        Dim ColorChecked1 As Color
        Dim ColorChecked2 As Color
    End Structure
    Private stPrivate As S_Private

    Public Sub New()
        MyBase.New()
        stPrivate.Color1 = MyBase._Color1
        stPrivate.Color2 = MyBase._Color2
        stPrivate.ColorChecked1 = ControlPaint.Dark(stPrivate.Color1)
        stPrivate.ColorChecked2 = ControlPaint.Dark(stPrivate.Color2)
    End Sub

    <DefaultValue(False)> _
    Public Property Checked As Boolean
        Get
            Return stPrivate.Checked
        End Get
        Set(ByVal value As Boolean)
            If stPrivate.Checked <> value Then
                stPrivate.Checked = value
                _Colors_Set()
                RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Public Shadows Property _Color1 As Color
        Get
            Return stPrivate.Color1
        End Get
        Set(ByVal value As Color)
            stPrivate.Color1 = value
            _Colors_Set()
        End Set
    End Property
    Public Shadows Property _Color2 As Color
        Get
            Return stPrivate.Color2
        End Get
        Set(ByVal value As Color)
            stPrivate.Color2 = value
            _Colors_Set()
        End Set
    End Property
    <Description("Color1 when checked")> _
    Public Property _ColorChecked1 As Color
        Get
            Return stPrivate.ColorChecked1
        End Get
        Set(ByVal value As Color)
            stPrivate.ColorChecked1 = value
            _Colors_Set()
        End Set
    End Property
    <Description("Color2 when checked")> _
    Public Property _ColorChecked2 As Color
        Get
            Return stPrivate.ColorChecked2
        End Get
        Set(ByVal value As Color)
            stPrivate.ColorChecked2 = value
            _Colors_Set()
        End Set
    End Property

    <Description("Pixels text and image move when pressed"), DefaultValue(2)> _
    Public Property _OffsetDown As Integer
        Get
            Return iOffsetDown
        End Get
        Set(ByVal value As Integer)
            If iOffsetDown <> value Then
                iOffsetDown = value
                _Refresh()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hands the pair for the current state to the base class, which rebuilds its images on the
    ''' next paint.
    ''' </summary>
    Private Sub _Colors_Set()
        If stPrivate.Checked Then
            MyBase._Color1 = stPrivate.ColorChecked1
            MyBase._Color2 = stPrivate.ColorChecked2
        Else
            MyBase._Color1 = stPrivate.Color1
            MyBase._Color2 = stPrivate.Color2
        End If
        Me.Invalidate()
    End Sub

    Private Sub CCheckBoxButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        Checked = Not Checked
    End Sub

End Class
End Namespace
