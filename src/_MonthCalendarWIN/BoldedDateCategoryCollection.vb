Namespace _MonthCalendarWIN
Public Class BoldedDateCategoryCollection
    Inherits List(Of BoldedDateCategory)

    ''' <summary>
    ''' This is the owner whose BoldedDatesCollection is pruned when categories leave.
    ''' </summary>
    Private ReadOnly parent As CMonthCalendar

    Public Sub New(ByVal parent As CMonthCalendar)
        Me.parent = parent
    End Sub

    Public Overloads Sub Add(ByVal category As BoldedDateCategory)
        If Not Me.CanAddItem(category) Then
            Return
        End If

        MyBase.Add(category)
    End Sub

    Public Overloads Sub AddRange(ByVal types As IEnumerable(Of BoldedDateCategory))
        If types Is Nothing Then
            Return
        End If

        ' Each item goes through Add, so refused items are skipped one by one and the rest still
        ' go in, unlike InsertRange.
        For i = 0 To types.Count - 1
            Me.Add(types(i))
        Next
    End Sub

    Public Overloads Function Remove(ByVal item As BoldedDateCategory) As Boolean
        ' Dates are pruned only when the category was actually in the list.
        If MyBase.Remove(item) Then
            Me.parent.BoldedDatesCollection.RemoveAll(
                Function(d)
                    Return d.Category.Equals(item)
                End Function)
            Return True
        End If

        Return False
    End Function

    Public Overloads Sub RemoveAt(ByVal index As Integer)
        ' An out-of-range index is ignored rather than throwing.
        If index < 0 OrElse index >= Me.Count Then
            Return
        End If

        Me.Remove(Me.Item(index))
    End Sub

    Public Overloads Function RemoveAll(ByVal match As Predicate(Of BoldedDateCategory)) As Integer
        If match Is Nothing Then
            Return 0
        End If

        ' The matches are snapshotted first so the list is not changed while it is being searched.
        ' The count returned is the number matched.
        Dim itemsToRemove = Me.FindAll(match)
        If itemsToRemove.Count <> 0 Then
            itemsToRemove.ForEach(Function(t) Me.Remove(t))
        End If

        Return itemsToRemove.Count
    End Function

    Public Overloads Sub RemoveRange(ByVal index As Integer, ByVal count As Integer)
        ' An out-of-range span is ignored. For example, with 5 items, index 3 and count 3 gives 6,
        ' which is more than 5, so nothing is removed.
        If index < 0 OrElse index + count > Me.Count Then
            Return
        End If

        ' The span is copied so each item goes through Remove and its dates are pruned.
        Dim itemsToRemove = Me.GetRange(index, count)
        itemsToRemove.ForEach(Function(t) Me.Remove(t))
    End Sub

    Public Overloads Sub Clear()
        ' The dates are emptied too, since no category will remain to own them.
        Me.parent.BoldedDatesCollection.Clear()
        MyBase.Clear()
    End Sub

    Public Overloads Sub Insert(ByVal index As Integer, ByVal item As BoldedDateCategory)
        If Not Me.CanAddItem(item) Then
            Return
        End If

        MyBase.Insert(index, item)
    End Sub

    Public Overloads Sub InsertRange(ByVal index As Integer, ByVal items As IEnumerable(Of BoldedDateCategory))
        If items Is Nothing Then
            Return
        End If

        Dim l = items.ToList()

        ' All or nothing: if any item is refused, or two items share a name, none is inserted.
        If l.Any(Function(d) Not Me.CanAddItem(d)) OrElse l.Distinct().Count() < l.Count Then
            Return
        End If

        MyBase.InsertRange(index, l)
    End Sub

    ''' <summary>
    ''' For example, with "Holiday" present, "HOLIDAY" is refused.
    ''' </summary>
    Private Function CanAddItem(ByVal category As BoldedDateCategory) As Boolean
        Return Not category.IsEmpty AndAlso
            Not Me.Exists(Function(t) String.Compare(category.Name, t.Name, StringComparison.OrdinalIgnoreCase) = 0)
    End Function
End Class
End Namespace
