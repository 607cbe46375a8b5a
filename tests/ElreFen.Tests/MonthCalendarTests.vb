Imports ElreFen._MonthCalendarWIN

Public Class MonthCalendarTests
    ''' <summary>
    ''' Builds a bolded date whose category is a new instance. The collections accept it, so
    ''' categories are matched by name rather than by instance.
    ''' </summary>
    Private Function Dated(sCategory As String, dDate As Date) As BoldedDate
        Return New BoldedDate With {.Category = New BoldedDateCategory(sCategory), .Value = dDate}
    End Function

    <Fact>
    Public Sub CategoriesAndDates_ShowInBold_RemovingCategoryRemovesItsDates()
        Dim oCal As New CMonthCalendar
        Dim d As New Date(2024, 5, 1)
        oCal.SetDate(d)
        oCal.BoldedDateCategoryCollection.Add(New BoldedDateCategory("Work"))
        oCal.BoldedDateCategoryCollection.Add(New BoldedDateCategory("Home"))
        oCal.BoldedDatesCollection.Add(Dated("Work", d.AddDays(2).AddHours(9)))
        oCal.BoldedDatesCollection.Add(Dated("Home", d.AddDays(2).AddHours(17)))
        oCal.BoldedDatesCollection.Add(Dated("Home", d.AddDays(5)))
        Using oForm = Host(oCal)
            ' Two entries on the same day at different hours give one bold day with the time
            ' dropped, so three entries give two days.
            Assert.Equal({d.AddDays(2), d.AddDays(5)}, oCal.BoldedDates)

            ' A new instance named HOME removes Home, so matching ignores case and instance.
            ' Home's dates go with it, while the Work entry keeps the shared day bold.
            Assert.True(oCal.BoldedDateCategoryCollection.Remove(New BoldedDateCategory("HOME")))
            oCal.Refresh()
            Pump()
            Assert.Equal({d.AddDays(2)}, oCal.BoldedDates)
            Assert.Equal({"Work"}, oCal.BoldedDateCategoryCollection.Select(Function(c) c.Name))
        End Using
    End Sub

    <Fact>
    Public Sub Collections_RefuseEmptyAndDuplicates()
        Dim oCal As New CMonthCalendar
        With oCal.BoldedDateCategoryCollection
            .Add(New BoldedDateCategory("Work"))
            ' "work", the empty name and the unnamed category are all refused. Neither Home nor
            ' HOME from the batch is added, which leaves only Work.
            .Add(New BoldedDateCategory("work"))
            .Add(New BoldedDateCategory(""))
            .Add(New BoldedDateCategory())
            .InsertRange(0, {New BoldedDateCategory("Home"), New BoldedDateCategory("HOME")})
            Assert.Single(oCal.BoldedDateCategoryCollection)
        End With
        With oCal.BoldedDatesCollection
            .Add(Dated("Work", #5/3/2024 9:00#))
            ' A second Work entry on the same day is refused. So are an entry without a category
            ' and the batch that holds an empty-category entry.
            .Add(Dated("Work", #5/3/2024 18:00#))
            .Add(New BoldedDate With {.Value = #5/4/2024#})
            .InsertRange(0, {Dated("Work", #5/6/2024#), Dated("", #5/7/2024#)})
            Assert.Single(oCal.BoldedDatesCollection)
        End With
        oCal.BoldedDateCategoryCollection.Clear()
        ' Clearing the categories also empties the dates, since every accepted date has a
        ' category.
        Assert.Empty(oCal.BoldedDatesCollection)
    End Sub
End Class
