''' <summary>
''' Drags column dividers with messages delivered to the header. It checks that sizing locks, header
''' style and visual style changes leave widths, geometry, filter count and sort arrows as expected.
''' </summary>
Public Class HeaderTests
    Inherits ListFixture

    Private Const WM_MOUSEMOVE As Integer = &H200

    Public Sub New()
        AddRows()
    End Sub

    ''' <summary>Drags the divider at the right of a column by some pixels.</summary>
    Private Sub DragDivider(ByVal iColumn As Integer, ByVal iBy As Integer)
        ' This is one pixel left of the column's right edge; for column 0 it is 60 + 60 - 1 = 119.
        Dim iX As Integer = HeaderPoint(iColumn).X + List.Columns(iColumn).Width \ 2 - 1
        Dim iY As Integer = Header.Height \ 2
        ' lParam packs y in the high word and x in the low word, and wParam 1 marks the left
        ' button held during the drag.
        Deliver(Header, WM_MOUSEMOVE, IntPtr.Zero, New IntPtr(iY << 16 Or iX))
        Deliver(Header, WM_LBUTTONDOWN, New IntPtr(1), New IntPtr(iY << 16 Or iX))
        Deliver(Header, WM_MOUSEMOVE, New IntPtr(1), New IntPtr(iY << 16 Or (iX + iBy)))
        Deliver(Header, WM_LBUTTONUP, IntPtr.Zero, New IntPtr(iY << 16 Or (iX + iBy)))
    End Sub

    <Fact>
    Public Sub LockedSizingKeepsWidths()
        List.AllowColumnSizing = False
        DragDivider(0, 30)
        Assert.Equal(120, List.Columns(0).Width)
        List.Columns(1).Width = 90
        Assert.Equal(90, List.Columns(1).Width)
        List.AllowColumnSizing = True
        ' With sizing allowed, a 30-pixel drag takes the width from 120 to past 140.
        DragDivider(0, 30)
        Assert.True(List.Columns(0).Width > 140)
    End Sub

    <Fact>
    Public Sub HeadStyleRestylesTheHeaderThatStillAnswers()
        ' Clicking Number gives it an up sort arrow, which must survive the style change.
        Click(Header, HeaderPoint(1))
        List.HeadVisualStyles = True
        Assert.Equal(Application.RenderWithVisualStyles, List.HeadVisualStyles)
        List.HeadStyle = ColumnHeaderStyle.Nonclickable
        Assert.Equal(ColumnHeaderStyle.Nonclickable, CType(List, ListView).HeaderStyle)
        ' Column 1 starts after Name's 120 pixels and is 80 wide.
        Assert.Equal(New Rectangle(120, 0, 80, Header.Height), List.GetHeadedRect(1))
        Assert.Equal(3, List.FilterCount)
        Assert.Equal(SortArrow.Up, SortFlags(1))
    End Sub

End Class
