''' <summary>
''' Sorts the four fixture rows by header clicks and by SortColumn, and reads the result through
''' Column, the header arrows from SortFlags, and the ColumnSorted and ColumnSorting events. A
''' repeated click on one column flips its order. A new column starts ascending and clears the other
''' arrows. ColumnSorting handlers can change the data type, order and column before the sort runs,
''' and SortOrder.None or AllowColumnSorting = False leaves new rows unsorted.
''' </summary>
Public Class SortTests
    Inherits ListFixture

    Public Sub New()
        AddRows()
    End Sub

    <Fact>
    Public Sub HeaderClickSortsAscendingThenDescending()
        Dim oSorted As New List(Of String)
        AddHandler List.ColumnSorted, Sub(s, e) oSorted.Add(e.ColumnIndex & " " & e.SortOrder.ToString())
        Click(Header, HeaderPoint(0))
        Assert.Equal({"Anna", "Bruno", "Carla", "Dario"}, Column(0))
        ' The second click on the same column flips it to descending, and the alternate colors are
        ' reapplied by the new positions.
        Click(Header, HeaderPoint(0))
        Assert.Equal({"Dario", "Carla", "Bruno", "Anna"}, Column(0))
        Assert.Equal(SortArrow.Down, SortFlags(0))
        Assert.Equal({"0 Ascending", "0 Descending"}, oSorted)
        Assert.Equal(SortOrder.Descending, List.SortedOrder)
        Assert.Equal(List.AlternateBackColor, List.Items(1).BackColor)
    End Sub

    <Fact>
    Public Sub NewColumnStartsAscending()
        Click(Header, HeaderPoint(0))
        Click(Header, HeaderPoint(0))
        ' Sorting the date column orders rows by their dates, which puts Dario first and Anna
        ' last.
        Click(Header, HeaderPoint(2))
        Assert.Equal({SortArrow.None, SortArrow.None, SortArrow.Up}, {SortFlags(0), SortFlags(1), SortFlags(2)})
        Assert.Equal(2, List.SortedColumn)
        Assert.Equal(SortOrder.Ascending, List.SortedOrder)
        Assert.Equal({"Dario", "Bruno", "Carla", "Anna"}, Column(0))
        Click(Header, HeaderPoint(1))
        Assert.Equal(SortOrder.Ascending, List.SortedOrder)
        ' Without a handler the numbers compare as text, so "3" and "8" come after "12" and "27".
        Assert.Equal({"12", "27", "3", "8"}, Column(1))
    End Sub

    <Fact>
    Public Sub ColumnSortingHandlerChoosesDataTypeOrderAndColumn()
        Dim eType As ListViewFilterDataType = ListViewFilterDataType.Number
        ' The handler reads eType when the event fires, so changing the variable later changes the
        ' type used by the next sort.
        AddHandler List.ColumnSorting, Sub(s, e) e.DataType = eType
        Click(Header, HeaderPoint(1))
        Assert.Equal({"3", "8", "12", "27"}, Column(1))
        eType = ListViewFilterDataType.Date
        List.Columns(2).DisplayIndex = 2
        Click(Header, HeaderPoint(2))
        Assert.Equal({"2022-07-09", "2023-11-20", "2024-01-15", "2024-03-01"}, Column(2))
        ' This second handler runs after the first and redirects SortColumn(0) to column 1
        ' descending, which the Number type sorts as 27, 12, 8, 3.
        AddHandler List.ColumnSorting, Sub(s, e)
                                           e.ColumnIndex = 1
                                           e.SortOrder = SortOrder.Descending
                                       End Sub
        eType = ListViewFilterDataType.Number
        List.SortColumn(0)
        Assert.Equal({"27", "12", "8", "3"}, Column(1))
    End Sub

    <Fact>
    Public Sub NoneOrderRemovesTheSorter()
        Click(Header, HeaderPoint(0))
        AddHandler List.ColumnSorting, Sub(s, e) e.SortOrder = SortOrder.None
        List.SortColumn(0)
        List.Add(Row("Aaron"))
        ' With the sorter removed, the new row is appended at index 4 instead of sorted to the
        ' front.
        Assert.Equal("Aaron", List.Items(4).Text)
    End Sub

    <Fact>
    Public Sub AllowColumnSortingFalseStopsSorting()
        Click(Header, HeaderPoint(1))
        ' Turning sorting off clears the arrow and the sort state, and the later click sorts
        ' nothing, so Aaron stays last.
        List.AllowColumnSorting = False
        Assert.Equal(SortArrow.None, SortFlags(1))
        Assert.Equal(-1, List.SortedColumn)
        Assert.Equal(SortOrder.None, List.SortedOrder)
        Click(Header, HeaderPoint(0))
        Assert.Equal(-1, List.SortedColumn)
        List.Add(Row("Aaron"))
        Assert.Equal("Aaron", List.Items(4).Text)
    End Sub

End Class
