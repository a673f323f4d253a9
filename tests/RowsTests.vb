''' <summary>
''' Checks how rows get their cells and colors when added singly, in a range or into a sorted list.
''' Alternate colors follow position: odd indices take AlternateBackColor and AlternateForeColor,
''' and even indices take the list's own colors. Colors given on a NewRow are kept, missing
''' sub-items are filled with empty text, and the setters and AlternateColorsRefresh recolor the
''' existing rows.
''' </summary>
Public Class RowsTests
    Inherits ListFixture

    <Fact>
    Public Sub AddRangeFillsCellsAndAlternatesColors()
        AddRows()
        Assert.Equal({"Anna", "Bruno", "Carla", "Dario"}, Column(0))
        Assert.Equal({"12", "3", "27", "8"}, Column(1))
        Assert.Equal(List.BackColor, List.Items(0).BackColor)
        Assert.Equal(List.AlternateBackColor, List.Items(1).BackColor)
        Assert.Equal(List.AlternateForeColor, List.Items(3).ForeColor)
        Assert.Equal(List.ForeColor, List.Items(2).ForeColor)
    End Sub

    <Fact>
    Public Sub AddKeepsGivenColorsImageAndTooltipAndFillsMissingCells()
        ' A row with one value still gets all three cells; the two missing ones become empty
        ' strings.
        List.Add(Row("Anna"))
        List.Add(New NewRow With {.Values = New List(Of String) From {"Bruno", "3"}, _
                                  .BackColor = Color.Red, .ForeColor = Color.White, .ImageIndex = 2, _
                                  .ToolTipText = "tip"})
        ' A NewRow without Values yields an item with empty text and, lying at even index 2, the
        ' list's own BackColor.
        List.Add(New NewRow With {.ImageKey = "key"})
        Dim oItem As ListViewItem = List.Items(1)
        ' Row 1 is odd, yet it keeps Red because an explicitly given color wins over alternation.
        Assert.Equal(Color.Red, oItem.BackColor)
        Assert.Equal(Color.White, oItem.ForeColor)
        Assert.Equal(2, oItem.ImageIndex)
        Assert.Equal("tip", oItem.ToolTipText)
        Assert.Equal({"Anna", "", ""}, {List.Items(0).SubItems(0).Text, List.Items(0).SubItems(1).Text, _
                                         List.Items(0).SubItems(2).Text})
        Assert.Equal("", List.Items(2).Text)
        Assert.Equal("key", List.Items(2).ImageKey)
        Assert.Equal(List.BackColor, List.Items(2).BackColor)
    End Sub

    <Fact>
    Public Sub AddToSortedListKeepsOrderAndColors()
        AddRows()
        Click(Header, HeaderPoint(0))
        ' Aaron is sorted in at index 0, which pushes Anna to index 1, where she now takes the
        ' alternate color.
        List.Add(Row("Aaron", "1", "2020-01-01"))
        Assert.Equal({"Aaron", "Anna", "Bruno", "Carla", "Dario"}, Column(0))
        Assert.Equal(List.AlternateBackColor, List.Items(1).BackColor)
        Assert.Equal(List.BackColor, List.Items(2).BackColor)
    End Sub

    <Fact>
    Public Sub SettersRecolorRows()
        AddRows()
        List.AlternateBackColor = Color.Yellow
        List.AlternateForeColor = Color.Blue
        Assert.Equal(Color.Yellow, List.Items(1).BackColor)
        Assert.Equal(Color.Blue, List.Items(3).ForeColor)
        ' Switching alternation off hands every row back the list's base colors.
        List.UseAlternateColors = False
        Assert.Equal(List.BackColor, List.Items(1).BackColor)
        Assert.Equal(List.ForeColor, List.Items(3).ForeColor)
    End Sub

    <Fact>
    Public Sub RefreshReplacesRowColorsAndColorsSubItemsOfTheirOwnStyle()
        AddRows()
        List.Items(0).BackColor = Color.Red
        List.Items(1).UseItemStyleForSubItems = False
        List.Items(1).SubItems(2).BackColor = Color.Green
        ' The refresh overwrites the manual Red on row 0, and it also colors a sub-item directly
        ' when its row does not use the item style.
        List.AlternateColorsRefresh()
        Assert.Equal(List.BackColor, List.Items(0).BackColor)
        Assert.Equal(List.AlternateBackColor, List.Items(1).SubItems(2).BackColor)
    End Sub

End Class
