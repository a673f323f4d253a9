''' <summary>
''' Drives cell editing on the four fixture rows by delivering clicks and keys straight to the
''' list's row window and edit control. The EditStart, EditEnd and ButtonClick handlers record or
''' cancel what the list reports. The constructor puts the list in TextBox mode, and tests that need
''' another mode switch it first. Each outcome is checked by reading the item's sub-item text after
''' Enter, Escape, focus loss or EndEdit.
''' </summary>
Public Class EditTests
    Inherits ListFixture

    Public Sub New()
        AddRows()
        List.EditMode = EditModeEnum.TextBox
    End Sub

    ''' <summary>Mono's ListView takes the mouse over its rows in a child window.</summary>
    Private ReadOnly Property Rows() As Control
        Get
            ' The row window is read from a private field through reflection, so this depends on
            ' that field name existing in the ListView in use.
            Return CType(GetType(ListView).GetField("item_control", _
                Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(List), Control)
        End Get
    End Property

    ''' <summary>Clicks the middle of a cell.</summary>
    Private Sub ClickCell(ByVal iRow As Integer, ByVal iColumn As Integer)
        ' Sub-item bounds are in list coordinates, and subtracting the row window's offset turns
        ' the cell's middle into that window's coordinates. For example, row 1 column 1 spans x
        ' 120 to 200, so x becomes 160 minus Rows.Left.
        Dim rCell As Rectangle = List.Items(iRow).SubItems(iColumn).Bounds
        Click(Rows, New Point(rCell.X + rCell.Width \ 2 - Rows.Left, rCell.Y + rCell.Height \ 2 - Rows.Top))
    End Sub

    Private Sub Key(ByVal eKey As Keys)
        ' The key code goes in wParam with a zero lParam, and the message reaches only the edit
        ' control's WndProc, whatever window has focus.
        Deliver(List.EditControl, WM_KEYDOWN, New IntPtr(eKey), IntPtr.Zero)
    End Sub

    <Fact>
    Public Sub ClickEditsCellAndEnterSaves()
        Dim oStart As EditEventArgs = Nothing
        AddHandler List.EditStart, Sub(s, e) oStart = e
        ClickCell(1, 1)
        Assert.Equal(1, oStart.SubItemIndex)
        Assert.Same(List.Items(1), oStart.Item)
        Assert.True(List.EditControl.Visible)
        ' Row 1 is Bruno, so the editor opens with his "3" and must sit inside that cell.
        Assert.Equal("3", List.EditControl.Text)
        Assert.True(List.Items(1).SubItems(1).Bounds.Contains(List.EditControl.Location))
        List.EditControl.Text = "30"
        ' Enter commits the text to the sub-item and hides the editor.
        Key(Keys.Enter)
        Assert.False(List.EditControl.Visible)
        Assert.Equal("30", List.Items(1).SubItems(1).Text)
    End Sub

    <Fact>
    Public Sub EditStartAndEditEndHandlersCanCancel()
        ' Cancelling in EditStart for column 2 means a click on row 0's date cell opens no editor
        ' at all.
        AddHandler List.EditStart, Sub(s, e) e.CancelEdit = (e.SubItemIndex = 2)
        ' OrElse keeps any cancel already set and adds one only for the text "no", so row 0 column
        ' 1 stays "12".
        AddHandler List.EditEnd, Sub(s, e) e.CancelEdit = e.CancelEdit OrElse e.Text = "no"
        ClickCell(0, 2)
        Assert.False(List.EditControl.Visible)
        ClickCell(0, 1)
        List.EditControl.Text = "no"
        Key(Keys.Enter)
        Assert.Equal("12", List.Items(0).SubItems(1).Text)
        Assert.False(List.EditControl.Visible)
    End Sub

    <Fact>
    Public Sub EscapeCancelsAndLeavingSaves()
        Dim bCancelled As Boolean = False
        AddHandler List.EditEnd, Sub(s, e) bCancelled = e.CancelEdit
        ClickCell(2, 0)
        List.EditControl.Text = "Carlo"
        ' Escape ends the edit with CancelEdit set and leaves Carla unchanged. Moving focus back
        ' to the list ends the next edit with CancelEdit clear and saves "Carlo".
        Key(Keys.Escape)
        Assert.True(bCancelled)
        Assert.Equal("Carla", List.Items(2).Text)
        ClickCell(2, 0)
        List.EditControl.Text = "Carlo"
        List.Focus()
        Assert.False(bCancelled)
        Assert.Equal("Carlo", List.Items(2).Text)
    End Sub

    <Fact>
    Public Sub TextButtonRaisesButtonClick()
        Dim oClicked As EditEventArgs = Nothing
        AddHandler List.ButtonClick, Sub(s, e) oClicked = e
        ' TextButton mode adds exactly one Button to the list beside the edited cell.
        List.EditMode = EditModeEnum.TextButton
        ClickCell(3, 2)
        Dim oButton As Button = List.Controls.OfType(Of Button)().Single()
        Assert.True(oButton.Visible)
        ' The button is pressed with the real pointer through the X server, after waiting until
        ' the pointer is over it, rather than by a delivered message.
        Cursor.Position = oButton.PointToScreen(New Point(oButton.Width \ 2, oButton.Height \ 2))
        WaitFor(Function() oButton.RectangleToScreen(oButton.ClientRectangle).Contains(Control.MousePosition))
        MouseButton(True)
        MouseButton(False)
        Assert.True(WaitFor(Function() oClicked IsNot Nothing))
        Assert.Equal(2, oClicked.SubItemIndex)
        ' Row 3 is Dario, so the event carries his date from column 2, and the editor stays open
        ' after the click.
        Assert.Equal("2022-07-09", oClicked.Text)
        Assert.True(List.EditControl.Visible)
    End Sub

    <Fact>
    Public Sub StandardModeEditsOnlyTheFirstColumnWithTheNativeEdit()
        ' Standard mode has no EditControl. Only a first-column click turns on the ListView's own
        ' LabelEdit, and the native TextBox it opens in the row window commits on Enter and turns
        ' LabelEdit off again.
        List.EditMode = EditModeEnum.Standard
        Assert.Null(List.EditControl)
        ClickCell(1, 1)
        Assert.False(CType(List, ListView).LabelEdit)
        ClickCell(1, 0)
        Assert.True(CType(List, ListView).LabelEdit)
        Dim oNative As TextBox = Rows.Controls.OfType(Of TextBox)().Single()
        oNative.Text = "Bruna"
        Deliver(oNative, WM_KEYDOWN, New IntPtr(Keys.Enter), IntPtr.Zero)
        Assert.Equal("Bruna", List.Items(1).Text)
        Assert.False(CType(List, ListView).LabelEdit)
    End Sub

    <Fact>
    Public Sub BeginEditAndEndEditFromCode()
        List.BeginEdit(List.Items(0), 2)
        Assert.Equal("2024-03-01", List.EditControl.Text)
        List.EditControl.Text = "2024-03-02"
        ' EndEdit(False) discards the typed text, while EndEdit() with no argument saves it.
        List.EndEdit(False)
        Assert.Equal("2024-03-01", List.Items(0).SubItems(2).Text)
        List.BeginEdit(List.Items(0), 2)
        List.EditControl.Text = "2024-03-02"
        List.EndEdit()
        Assert.Equal("2024-03-02", List.Items(0).SubItems(2).Text)
        ' With three columns, index 3 is past the last one, so the editor stays hidden.
        List.BeginEdit(List.Items(0), 3)
        Assert.False(List.EditControl.Visible)
    End Sub

End Class
