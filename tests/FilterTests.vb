''' <summary>
''' Exercises the header filter bar on the four fixture rows, with column 1 compared as numbers and
''' column 2 as dates. The Type helper writes into a column's header box and waits until
''' FilterChanged names that column. That way each assertion sees rows only after the list has
''' reapplied its filters. Filters on different columns stay in force together until cleared, and
''' AllItems keeps the full set while Items shows the rows that pass.
''' </summary>
Public Class FilterTests
    Inherits ListFixture

    ''' <summary>
    ''' Columns named by FilterChanged, in the order the events arrive.
    ''' </summary>
    Private ReadOnly m_Changed As New List(Of Integer)

    Public Sub New()
        AddRows()
        List.FilterChangeTimeOut = 10
        List.HeadFilterBar = True
        List.FilterDataType(1) = ListViewFilterDataType.Number
        List.FilterDataType(2) = ListViewFilterDataType.Date
        AddHandler List.FilterChanged, Sub(s, iColumn) m_Changed.Add(iColumn)
    End Sub

    ''' <summary>Types a filter into a column's box and waits for FilterChanged.</summary>
    Private Sub Type(ByVal iColumn As Integer, ByVal sText As String)
        ' Clearing first stops an earlier event for the same column from satisfying the wait.
        m_Changed.Clear()
        Header.Controls.OfType(Of TextBox)()(iColumn).Text = sText
        Assert.True(WaitFor(Function() m_Changed.Contains(iColumn)))
    End Sub

    <Fact>
    Public Sub TypingFiltersRowsAndClearingBringsThemBack()
        Assert.Equal(3, Header.Controls.OfType(Of TextBox)().Count())
        Assert.Equal(3, List.FilterCount)
        Type(1, ">8")
        ' On the number column, ">8" keeps 12 and 27; Dario's 8 fails because the comparison is
        ' strict.
        Assert.Equal({"Anna", "Carla"}, Column(0))
        Assert.Equal(">8", List.FilterText(1))
        ' AllItems still holds all four rows while Items shows two.
        Assert.Equal(4, List.AllItems.Count)
        Type(1, "")
        Assert.Equal({"Anna", "Bruno", "Carla", "Dario"}, Column(0))
    End Sub

    <Fact>
    Public Sub OperatorsFollowTheDataType()
        ' "!" means not equal, and "*2" keeps values containing 2 (12 and 27). A bare "12" is
        ' expected to keep the same rows as ">=12".
        Dim oCases As New Dictionary(Of String, String()) From {
            {"=8", {"Dario"}}, {"!8", {"Anna", "Bruno", "Carla"}}, {">=12", {"Anna", "Carla"}},
            {"<8", {"Bruno"}}, {"<=8", {"Bruno", "Dario"}}, {"*2", {"Anna", "Carla"}}, {"12", {"Anna", "Carla"}}}
        For Each oCase In oCases
            Type(1, oCase.Key)
            Assert.Equal(oCase.Value, Column(0))
        Next
        Type(1, "")
        Type(2, "<2024-01-01")
        Assert.Equal({"Bruno", "Dario"}, Column(0))
        ' The date filter is still on, so only Bruno and Dario are in play, and the default
        ' compare with "c" keeps Dario.
        Type(0, "c")
        Assert.Equal({"Dario"}, Column(0))
        List.FilterDefaultCompare = ListViewFilterCompareType.Contains
        ' With Contains and case kept, "d" matches neither name.
        Type(0, "d")
        Assert.Empty(Column(0))
        ' Turning on FilterIgnoreCase refilters at once, without a FilterChanged wait, and Dario's
        ' capital D now matches.
        List.FilterIgnoreCase = True
        Assert.Equal({"Dario"}, Column(0))
    End Sub

    <Fact>
    Public Sub FiltersOnTwoColumnsMustBothPassAndKeepTheSort()
        ' Two clicks leave Name sorted descending. The filters keep Anna and Carla (number above
        ' 3, date after 2023-01-01) in that order.
        Click(Header, HeaderPoint(0))
        Click(Header, HeaderPoint(0))
        Type(1, ">3")
        Type(2, ">2023-01-01")
        Assert.Equal({"Carla", "Anna"}, Column(0))
    End Sub

    <Fact>
    Public Sub FilterTextAndFilterEditReachTheBoxes()
        List.FilterText(0) = "*a"
        Assert.Equal("*a", Header.Controls.OfType(Of TextBox)()(0).Text)
        ' Setting FilterText fills the box at once, but filtering follows FilterChanged. "*a"
        ' keeps every name containing a lower-case a.
        Assert.True(WaitFor(Function() m_Changed.Contains(0)))
        Assert.Equal({"Anna", "Carla", "Dario"}, Column(0))
        List.FilterEdit(2)
        Assert.True(Header.Controls.OfType(Of TextBox)()(2).Focused)
    End Sub

    <Fact>
    Public Sub FilterButtonClearsTheFilterUnlessTheHandlerKeepsIt()
        Dim bKeep As Boolean = True
        Dim oClicked As New List(Of Integer)
        ' Setting bContinue to False keeps the filter. Left True, the click clears the text and
        ' all rows come back.
        AddHandler List.FilterButtonClick, Sub(s As Object, iColumn As Integer, ByRef bContinue As Boolean)
                                               oClicked.Add(iColumn)
                                               If bKeep Then bContinue = False
                                           End Sub
        Type(1, ">8")
        Header.Controls.OfType(Of Button)()(1).PerformClick()
        Assert.Equal({1}, oClicked)
        Assert.Equal(">8", List.FilterText(1))
        bKeep = False
        Header.Controls.OfType(Of Button)()(1).PerformClick()
        Assert.Equal("", List.FilterText(1))
        Assert.True(WaitFor(Function() List.Items.Count = 4))
    End Sub

    <Fact>
    Public Sub TurningTheBarOffHidesTheBoxes()
        Type(1, ">8")
        ' Switching the bar off removes the boxes, empties AllItems and shows every row in its
        ' original order.
        List.HeadFilterBar = False
        Assert.Empty(Header.Controls.OfType(Of TextBox)())
        Assert.Empty(List.AllItems)
        Assert.Equal({"Anna", "Bruno", "Carla", "Dario"}, Column(0))
    End Sub

End Class
