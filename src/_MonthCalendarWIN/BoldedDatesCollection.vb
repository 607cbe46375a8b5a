' Holds the bolded dates, at most one per calendar day, and refuses any date whose category is
' empty. Add and Insert skip a refused item silently. AddRange keeps the accepted items, while
' InsertRange inserts all or nothing.
Namespace _MonthCalendarWIN
Public Class BoldedDatesCollection
    Inherits List(Of BoldedDate)

    Public Overloads Sub Add(ByVal [date] As BoldedDate)
        If Not Me.CanAddItem([date]) Then
            Return
        End If

        MyBase.Add([date])
    End Sub

    Public Overloads Sub AddRange(ByVal dates As IEnumerable(Of BoldedDate))
        If dates Is Nothing Then
            Return
        End If

        For i = 0 To dates.Count - 1
            Me.Add(dates(i))
        Next
    End Sub

    Public Overloads Sub Insert(ByVal index As Integer, ByVal item As BoldedDate)
        If Not Me.CanAddItem(item) Then
            Return
        End If

        MyBase.Insert(index, item)
    End Sub

    Public Overloads Sub InsertRange(ByVal index As Integer, ByVal items As IEnumerable(Of BoldedDate))
        If items Is Nothing Then
            Return
        End If

        Dim l = items.ToList()

        ' If any date is refused, or two dates fall on one day, the whole range is skipped.
        If l.Any(Function(d) Not Me.CanAddItem(d)) OrElse l.Select(Function(d) d.Value.Date).Distinct().Count() < l.Count Then
            Return
        End If

        MyBase.InsertRange(index, l)
    End Sub

    ''' <summary>
    ''' Only the Date part is compared. For example, with 5 March 09:00 present, 5 March 17:30 is
    ''' refused.
    ''' </summary>
    Private Function CanAddItem(ByVal [date] As BoldedDate) As Boolean
        Return Not [date].Category.IsEmpty AndAlso
            Not Me.Exists(Function(d) d.Value.Date = [date].Value.Date)
    End Function
End Class
End Namespace
