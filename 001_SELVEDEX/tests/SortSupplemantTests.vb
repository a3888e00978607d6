''' <summary>
''' Checks that the logical comparer ranks digit runs by numeric value and ignores case, so a02b
''' lands between A2 and a10.
''' </summary>
Public Class SortSupplemantTests
    <Fact>
    Public Sub LogicalStringComparerSortsNumbersByValueAndIgnoresCase()
        Dim names As New List(Of String) From {"a10", "B1", "A2", "a1", "a02b"}
        names.Sort(New SortSupplemant.LogicalStringComparer())
        Assert.Equal({"a1", "A2", "a02b", "a10", "B1"}, names)
    End Sub
End Class
