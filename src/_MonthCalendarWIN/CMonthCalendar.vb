Namespace _MonthCalendarWIN
''' <summary>
''' A MonthCalendar whose bolded dates come from BoldedDatesCollection, grouped by the categories
''' of BoldedDateCategoryCollection. The collections raise no events, so the calendar takes the
''' dates over each time it paints.
''' </summary>
Public Class CMonthCalendar
    Inherits MonthCalendar

    Private Const WM_PAINT As Integer = &HF

    Private ReadOnly m_BoldedDatesCollection As New BoldedDatesCollection
    Private ReadOnly m_BoldedDateCategoryCollection As BoldedDateCategoryCollection

    Public Sub New()
        MyBase.New()
        m_BoldedDateCategoryCollection = New BoldedDateCategoryCollection(Me)
    End Sub

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property BoldedDatesCollection As BoldedDatesCollection
        Get
            Return m_BoldedDatesCollection
        End Get
    End Property

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property BoldedDateCategoryCollection As BoldedDateCategoryCollection
        Get
            Return m_BoldedDateCategoryCollection
        End Get
    End Property

    ''' <summary>
    ''' Before a paint, the dates of the collection replace BoldedDates when they differ, so a
    ''' change shows on the next repaint. Setting them invalidates once more, and that paint finds
    ''' them equal.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_PAINT Then
            Dim vDates() As Date = m_BoldedDatesCollection.Select(Function(d) d.Value.Date).ToArray()
            If Not vDates.SequenceEqual(Me.BoldedDates) Then
                Me.BoldedDates = vDates
                Me.UpdateBoldedDates()
            End If
        End If
        MyBase.WndProc(m)
    End Sub
End Class
End Namespace
