Imports System.Runtime.InteropServices

Public Class NotificationTests
    Inherits ListFixture

    ''' <summary>
    ''' Every event the list raises is logged here in arrival order, and the tests compare the whole
    ''' sequence, so only the handlers attached below write to it.
    ''' </summary>
    Private ReadOnly m_Events As New List(Of String)

    Public Sub New()
        ' Rows are added before the handlers attach, so nothing AddRows triggers ends up in the
        ' log.
        AddRows()
        AddHandler List.ItemAdded, Sub(s, iIndex) m_Events.Add("added " & iIndex)
        AddHandler List.ItemDeleted, Sub(s, iIndex) m_Events.Add("deleted " & iIndex)
        AddHandler List.ItemsDeleteAll, Sub(s) m_Events.Add("all")
    End Sub

    ''' <summary>Delivers a list-view notification reflected back to the list, as Windows does.</summary>
    Private Sub Reflect(ByVal iCode As Integer, ByVal iIndex As Integer)
        ' Native layout: the window handle and the pointer-sized sender ID, then the code, then
        ' the item index after the header's padding.
        Dim pNotify As IntPtr = Marshal.AllocHGlobal(8 * IntPtr.Size)
        ' The existing layout comment in numbers: with 8-byte pointers the code lands at offset 16
        ' and the index at 24, and with 4-byte pointers at 8 and 12, all within the 8 *
        ' IntPtr.Size bytes allocated.
        Marshal.WriteIntPtr(pNotify, 0, List.Handle)
        Marshal.WriteIntPtr(pNotify, IntPtr.Size, New IntPtr(7))
        Marshal.WriteInt32(pNotify, 2 * IntPtr.Size, iCode)
        Marshal.WriteInt32(pNotify, 3 * IntPtr.Size, iIndex)
        ' The buffer is freed as soon as Deliver returns, so the list may read the header only
        ' while it handles this message.
        Deliver(List, &H204E, IntPtr.Zero, pNotify)
        Marshal.FreeHGlobal(pNotify)
    End Sub

    <Fact>
    Public Sub NotificationsRaiseEventsAndKeepAllItems()
        List.HeadFilterBar = True
        Dim oItem As ListViewItem = List.Items.Add("Emil")
        ' The four fixture rows occupy indices 0 to 3, so Emil sits at index 4 and the log records
        ' "added 4".
        Reflect(-102, oItem.Index)
        Assert.Contains(oItem, List.AllItems)
        ' The notification is reflected before the row is actually removed, so the list sees index
        ' 0 while Anna still occupies it and drops her from AllItems.
        Reflect(-103, 0)
        List.Items.RemoveAt(0)
        Assert.Equal({"Bruno", "Carla", "Dario", "Emil"}, List.AllItems.Select(Function(i) i.Text))
        ' Index -1 goes with the third code; per the asserted log, this code raises
        ' ItemsDeleteAll, and here it empties AllItems.
        Reflect(-104, -1)
        List.Items.Clear()
        Assert.Empty(List.AllItems)
        Assert.Equal({"added 4", "deleted 0", "all"}, m_Events)
    End Sub

    <Fact>
    Public Sub InsertedRowFailingTheFilterIsHiddenButKept()
        List.FilterChangeTimeOut = 10
        List.HeadFilterBar = True
        ' With the short timeout the filter soon leaves two rows, and WaitFor polls until it does.
        Header.Controls.OfType(Of TextBox)()(0).Text = "C"
        Assert.True(WaitFor(Function() List.Items.Count = 2))
        Dim oItem As ListViewItem = List.Items.Add("Anton")
        ' Anton fails the active filter, so he drops out of the visible rows but stays among the
        ' five kept in AllItems.
        Reflect(-102, oItem.Index)
        Assert.Equal({"Carla", "Dario"}, Column(0))
        Assert.Equal(5, List.AllItems.Count)
    End Sub

    <Fact>
    Public Sub WithoutFilterBarOnlyEventsAreRaised()
        ' Without the filter bar, AllItems is never filled, yet every notification still raises
        ' its event with the index exactly as passed.
        Reflect(-102, 3)
        Reflect(-103, 3)
        Reflect(-104, -1)
        Assert.Empty(List.AllItems)
        Assert.Equal({"added 3", "deleted 3", "all"}, m_Events)
    End Sub

End Class
