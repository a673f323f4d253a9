''' <summary>
''' Right-clicks a header to open a popup that lists the other columns, then drives that popup and
''' checks the resulting column display order. RightClick arms WhenOpen before sending the
''' right-button message, so the callback records the listed captions, runs the test's action and
''' closes the popup if it is still open. A chosen entry swaps display places with the clicked
''' column, while Escape or a click outside leaves the order alone.
''' </summary>
Public Class SwapTests
    Inherits ListFixture

    Private ReadOnly m_RightClicked As New List(Of Integer)
    ''' <summary>
    ''' Stays Nothing unless a popup actually opened, which the last test relies on.
    ''' </summary>
    Private m_Listed As String()

    Public Sub New()
        AddRows()
        AddHandler List.ColumnRightClick, Sub(s, iColumn) m_RightClicked.Add(iColumn)
    End Sub

    ''' <summary>Right-clicks a column's header; once the popup is open, records its list and acts on it.</summary>
    Private Sub RightClick(ByVal iColumn As Integer, ByVal oAction As Action(Of ListBox))
        Dim oTimer As Timer = WhenOpen("ColumnOrderForm", _
            Sub(oPopup As Form)
                Dim oBox As ListBox = oPopup.Controls.OfType(Of ListBox)().Single()
                m_Listed = oBox.Items.Cast(Of String)().ToArray()
                Try
                    oAction(oBox)
                Finally
                    If oPopup.Visible Then oPopup.Close()
                End Try
            End Sub)
        Click(Header, HeaderPoint(iColumn), WM_RBUTTONDOWN)
        oTimer.Dispose()
    End Sub

    Private Function DisplayOrder() As Integer()
        Return List.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.DisplayIndex).ToArray()
    End Function

    <Fact>
    Public Sub RightClickOpensPopupAndEnterSwapsColumns()
        RightClick(0, Sub(oBox)
                          ' Index 1 is Date, so Enter swaps columns 0 and 2 and gives display
                          ' order 2, 1, 0.
                          oBox.SelectedIndex = 1
                          Deliver(oBox, WM_KEYDOWN, New IntPtr(Keys.Enter), IntPtr.Zero)
                      End Sub)
        Assert.Equal({0}, m_RightClicked)
        Assert.Equal({"Number", "Date"}, m_Listed)
        Assert.Equal({2, 1, 0}, DisplayOrder())
    End Sub

    <Fact>
    Public Sub DoubleClickSwapsAndEscapeCloses()
        RightClick(2, Sub(oBox) Deliver(oBox, WM_KEYDOWN, New IntPtr(Keys.Escape), IntPtr.Zero))
        Assert.Equal({0, 1, 2}, DisplayOrder())
        RightClick(2, Sub(oBox)
                          ' The point lies 2 pixels inside item 1, which is Number, and the lParam
                          ' below packs it as Y in the high word and X in the low word.
                          Dim pItem As Point = oBox.GetItemRectangle(1).Location + New Size(2, 2)
                          Click(oBox, pItem)
                          Deliver(oBox, &H203, New IntPtr(1), New IntPtr(pItem.Y << 16 Or pItem.X))
                          Deliver(oBox, WM_LBUTTONUP, IntPtr.Zero, New IntPtr(pItem.Y << 16 Or pItem.X))
                      End Sub)
        Assert.Equal({"Name", "Number"}, m_Listed)
        ' Picking Number for column 2 swaps their places, giving 0, 2, 1, after the Escape attempt
        ' had left 0, 1, 2.
        Assert.Equal({0, 2, 1}, DisplayOrder())
        Assert.Equal({2, 2}, m_RightClicked)
    End Sub

    <Fact>
    Public Sub ClickOutsideClosesThePopup()
        Dim bClosed As Boolean = False
        RightClick(1, Sub(oBox)
                          ' The cursor is put on the list outside the popup, and the physical
                          ' button is pressed while WaitFor polls until the popup hides.
                          Cursor.Position = List.PointToScreen(New Point(350, 150))
                          MouseButton(True)
                          bClosed = WaitFor(Function() Not oBox.FindForm().Visible)
                          MouseButton(False)
                      End Sub)
        Assert.True(bClosed)
        Assert.Equal({0, 1, 2}, DisplayOrder())
    End Sub

    <Fact>
    Public Sub PopupListsColumnsByTheirNewPlaces()
        ' With column 1 moved to the front, entry 0 offered for column 0 is column 1, and swapping
        ' the two restores 0, 1, 2.
        List.Columns(1).DisplayIndex = 0
        RightClick(0, Sub(oBox)
                          oBox.SelectedIndex = 0
                          Deliver(oBox, WM_KEYDOWN, New IntPtr(Keys.Enter), IntPtr.Zero)
                      End Sub)
        Assert.Equal({0}, m_RightClicked)
        Assert.Equal({0, 1, 2}, DisplayOrder())
    End Sub

    <Fact>
    Public Sub WithoutSwappingOnlyTheEventIsRaised()
        List.AllowColumnSwapping = False
        ' The action throws if it ever runs; since no popup opens, it never does, and only the
        ' event is recorded.
        RightClick(1, Sub(oBox) Throw New InvalidOperationException())
        Assert.Equal({1}, m_RightClicked)
        Assert.Null(m_Listed)
    End Sub

End Class
