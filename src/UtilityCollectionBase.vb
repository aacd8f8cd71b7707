''' <summary>
''' Sort stamps the property name and direction on every item, which must be a UtilityBusinessBase,
''' then sorts through each item's CompareTo; ToEnumerate pairs each item with its zero-based index
''' as key.
''' </summary>
Public Class UtilityCollectionBase
    Inherits Collections.CollectionBase

    Public Sub Sort(ByVal prop As String, Optional ByVal ord As Windows.Forms.SortOrder = Windows.Forms.SortOrder.Ascending)
        For Each bus As UtilityBusinessBase In Me
            bus.CompareProperty = prop
            bus.SortOrder = ord
        Next
        InnerList.Sort()
    End Sub

    Public Function ToEnumerate() As ArrayList
        Dim a As New ArrayList
        Dim de As DictionaryEntry
        Dim i As Integer
        For i = 0 To Count() - 1
            de = New DictionaryEntry
            de.Key = i
            de.Value = List(i)
            a.Add(de)
        Next
        Return a
    End Function

End Class
