' Makes items sortable by a property chosen at run time and read through reflection, with the sort
' direction stored on each item.
Imports System.Reflection

Public Class UtilityBusinessBase
    Implements IComparable

    Private msortOrder As SortOrder
    Private mcompareProperty As String

    Public Property SortOrder() As SortOrder
        Get
            Return msortOrder
        End Get
        Set(ByVal value As SortOrder)
            msortOrder = value
        End Set
    End Property

    Public Property CompareProperty() As String
        Get
            Return mcompareProperty
        End Get
        Set(ByVal value As String)
            mcompareProperty = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing sorts after any value when ascending and before it when descending; two Nothing
    ''' values compare equal.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim prop As PropertyInfo = Me.GetType().GetProperty(CompareProperty)
        If prop Is Nothing Then Throw New Exception("Invalid compare property: " & CompareProperty)

        Dim o1 = prop.GetValue(Me, Nothing)
        Dim o2 = prop.GetValue(obj, Nothing)
        If o1 Is Nothing Then
            If o2 Is Nothing Then Return 0
            Return IIf(SortOrder <> SortOrder.Ascending, -1, 1)
        ElseIf o2 Is Nothing Then
            Return IIf(SortOrder = SortOrder.Ascending, -1, 1)
        End If

        ' Both values must implement IComparable or the cast throws; descending just negates the
        ' result, so 1 becomes -1.
        Dim ret = CType(o1, IComparable).CompareTo(o2)
        Return IIf(SortOrder = SortOrder.Ascending, ret, -ret)
    End Function

End Class
