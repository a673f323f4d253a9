''' <summary>
''' Fills the list with 30 rows and checks each query helper against what the ListView itself
''' reports. Calling EnsureVisible(29) when iVisible rows fit on screen must put row 30 - iVisible
''' at the top. Moving column 2 to the front shifts column 1 right by column 2's width, from 120 to
''' 220. The selection queries answer -1 and Nothing until row 3 is selected.
''' </summary>
Public Class QueryTests
    Inherits ListFixture

    <Fact>
    Public Sub QueriesAnswerFromTheList()
        For iRow As Integer = 1 To 30
            List.Add(Row("Row " & iRow, iRow.ToString()))
        Next
        Assert.Equal(0, List.GetFirstVisibleItem())
        Dim iVisible As Integer = List.GetVisibleItems()
        Assert.True(List.Items(iVisible - 1).Bounds.Bottom <= List.ClientSize.Height)
        Assert.True(List.Items(iVisible).Bounds.Bottom > List.ClientSize.Height)
        List.EnsureVisible(29)
        Application.DoEvents()
        Assert.Equal(30 - iVisible, List.GetFirstVisibleItem())
        Assert.Equal(List.Items(5).Position, List.GetItemPosition(5))
        Assert.Equal(New Rectangle(120, 0, 80, Header.Height), List.GetHeadedRect(1))
        List.Columns(2).DisplayIndex = 0
        Assert.Equal(220, List.GetHeadedRect(1).X)
        Assert.Equal(-1, List.SelectedIndex)
        Assert.Null(List.SelectedItem)
        List.Items(3).Selected = True
        Assert.Equal(3, List.SelectedIndex)
        Assert.Same(List.Items(3), List.SelectedItem)
    End Sub

End Class
