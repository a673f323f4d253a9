''' <summary>
''' Checks FilterCompare and FilterContains on the fixture's empty list. Comparison follows the data
''' type, unparsable numbers and dates sort after parsable ones, and substring matching follows
''' FilterIgnoreCase.
''' </summary>
Public Class CompareTests
    Inherits ListFixture

    <Fact>
    Public Sub FilterCompareGoesByDataType()
        Assert.True(List.FilterCompare("12", "3", ListViewFilterDataType.String) < 0)
        ' As text "12" sorts before "3" on its first character, while as numbers 12 is greater
        ' than 3.
        Assert.True(List.FilterCompare("12", "3", ListViewFilterDataType.Number) > 0)
        Assert.True(List.FilterCompare("2024-01-15", "2023-11-20", ListViewFilterDataType.Date) > 0)
        Assert.Equal(0, List.FilterCompare("3.0", "3", ListViewFilterDataType.Number))
        ' A data type cast from 7 is expected to make every pair compare equal.
        Assert.Equal(0, List.FilterCompare("a", "b", CType(7, ListViewFilterDataType)))
    End Sub

    <Fact>
    Public Sub UnparsableValuesCountAsLargest()
        Assert.True(List.FilterCompare("abc", "5", ListViewFilterDataType.Number) > 0)
        Assert.Equal(0, List.FilterCompare("abc", "xyz", ListViewFilterDataType.Number))
        Assert.True(List.FilterCompare("2024-01-15", "never", ListViewFilterDataType.Date) < 0)
    End Sub

    <Fact>
    Public Sub FilterContainsFollowsIgnoreCase()
        Assert.True(List.FilterContains("Carla", "arl"))
        Assert.False(List.FilterContains("Carla", "CAR"))
        List.FilterIgnoreCase = True
        Assert.True(List.FilterContains("Carla", "CAR"))
    End Sub

End Class
