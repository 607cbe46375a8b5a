' Pairs a date with a category. IsEmpty is true when the category is empty or the date was never
' set, so a default structure counts as empty.
Namespace _MonthCalendarWIN
Public Structure BoldedDate
    Private m_Category As BoldedDateCategory
    Public Property Category As BoldedDateCategory
        Get
            Return Me.m_Category
        End Get
        Set(ByVal value As BoldedDateCategory)
            Me.m_Category = value
        End Set
    End Property

    Private m_Value As Date
    Public Property Value As Date
        Get
            Return Me.m_Value
        End Get
        Set(ByVal value As Date)
            Me.m_Value = value
        End Set
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return Me.Category.IsEmpty OrElse Me.Value = Date.MinValue
        End Get
    End Property
End Structure
End Namespace
