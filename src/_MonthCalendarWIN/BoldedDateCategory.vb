Namespace _MonthCalendarWIN
''' <summary>
''' A named kind of bolded date. Two categories are equal when their names match ordinally,
''' ignoring case, the same rule BoldedDateCategoryCollection uses to refuse duplicates.
''' </summary>
Public Structure BoldedDateCategory
    Implements IEquatable(Of BoldedDateCategory)

    Private m_Name As String
    Public Property Name As String
        Get
            Return Me.m_Name
        End Get
        Set(ByVal value As String)
            Me.m_Name = value
        End Set
    End Property

    Public Sub New(ByVal name As String)
        Me.m_Name = name
    End Sub

    ''' <summary>
    ''' A category without a name, such as the default of the structure, is empty.
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return String.IsNullOrEmpty(Me.Name)
        End Get
    End Property

    Public Overloads Function Equals(ByVal other As BoldedDateCategory) As Boolean Implements IEquatable(Of BoldedDateCategory).Equals
        Return String.Equals(Me.Name, other.Name, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return TypeOf obj Is BoldedDateCategory AndAlso Me.Equals(DirectCast(obj, BoldedDateCategory))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(Me.Name Is Nothing, 0, StringComparer.OrdinalIgnoreCase.GetHashCode(Me.Name))
    End Function
End Structure
End Namespace
