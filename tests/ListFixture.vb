Imports System.Reflection

''' <summary>
''' A NetListView in Details view with Name, Number and Date columns. Its form is shown before it
''' holds the list, so that the list is on screen and the form's Shown event, with its licence
''' box, is over before the list is added. Each test gets a new one and disposes it.
''' </summary>
Public MustInherit Class ListFixture
    Implements IDisposable

    Protected Const WM_KEYDOWN As Integer = &H100
    Protected Const WM_LBUTTONDOWN As Integer = &H201
    Protected Const WM_LBUTTONUP As Integer = &H202
    Protected Const WM_RBUTTONDOWN As Integer = &H204

    Protected ReadOnly Form As New Form With {.ClientSize = New Size(420, 220)}
    Protected ReadOnly List As New NetListView

    Protected Sub New()
        Form.StartPosition = FormStartPosition.Manual
        Form.Location = New Point(0, 0)
        Form.Show()
        Application.DoEvents()
        List.View = View.Details
        List.Bounds = New Rectangle(0, 0, 400, 200)
        List.Columns.Add("Name", 120)
        List.Columns.Add("Number", 80)
        List.Columns.Add("Date", 100)
        Form.Controls.Add(List)
        Application.DoEvents()
    End Sub

    ''' <summary>Adds Anna 12, Bruno 3, Carla 27 and Dario 8, with their dates.</summary>
    Protected Sub AddRows()
        List.AddRange(New NewRow() {Row("Anna", "12", "2024-03-01"), Row("Bruno", "3", "2023-11-20"), _
                                    Row("Carla", "27", "2024-01-15"), Row("Dario", "8", "2022-07-09")})
    End Sub

    Protected Shared Function Row(ByVal ParamArray sValues() As String) As NewRow
        Return New NewRow With {.Values = New List(Of String)(sValues)}
    End Function

    ''' <summary>The texts of one column, row by row.</summary>
    Protected Function Column(ByVal iColumn As Integer) As String()
        Dim sTexts As New List(Of String)
        For Each oItem As ListViewItem In List.Items
            sTexts.Add(oItem.SubItems(iColumn).Text)
        Next
        Return sTexts.ToArray()
    End Function

    ''' <summary>Hands a message to a control's own WndProc, as Windows would deliver it.</summary>
    Protected Shared Sub Deliver(ByVal oControl As Control, ByVal iMsg As Integer, _
                                 ByVal wParam As IntPtr, ByVal lParam As IntPtr)
        GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic) _
            .Invoke(oControl, {Message.Create(oControl.Handle, iMsg, wParam, lParam)})
    End Sub

    ''' <summary>The list's header window.</summary>
    Protected ReadOnly Property Header() As Control
        Get
            Return CType(GetType(ListView).GetField("header_control", _
                BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(List), Control)
        End Get
    End Property

    ''' <summary>The sort arrow flags of a header item.</summary>
    Protected Enum SortArrow
        None = 0
        Down = &H200
        Up = &H400
    End Enum

    ''' <summary>Reads a column's sort arrow flags off the header (HDM_GETITEMW with HDI_FORMAT).</summary>
    Protected Function SortFlags(ByVal iColumn As Integer) As SortArrow
        Dim pItem As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(56)
        Runtime.InteropServices.Marshal.WriteInt32(pItem, 0, 4)
        User32.SendMessage(Header.Handle, &H120B, iColumn, pItem)
        Dim iFormat As Integer = Runtime.InteropServices.Marshal.ReadInt32(pItem, 28)
        Runtime.InteropServices.Marshal.FreeHGlobal(pItem)
        Return CType(iFormat And &H600, SortArrow)
    End Function

    ''' <summary>The middle of a column's header cell, in header coordinates.</summary>
    Protected Function HeaderPoint(ByVal iColumn As Integer) As Point
        Dim iX As Integer = 0
        For Each oCol As ColumnHeader In List.Columns
            If oCol.DisplayIndex < List.Columns(iColumn).DisplayIndex Then iX += oCol.Width
        Next
        Return New Point(iX + List.Columns(iColumn).Width \ 2, Header.Height \ 2)
    End Function

    ''' <summary>Moves the mouse to a point of a control, then presses and releases a button.</summary>
    Protected Shared Sub Click(ByVal oControl As Control, ByVal pAt As Point, _
                               Optional ByVal iDown As Integer = WM_LBUTTONDOWN)
        Cursor.Position = oControl.PointToScreen(pAt)
        WaitFor(Function() Control.MousePosition = oControl.PointToScreen(pAt))
        Dim lParam As New IntPtr(pAt.Y << 16 Or pAt.X)
        Deliver(oControl, iDown, New IntPtr(If(iDown = WM_LBUTTONDOWN, 1, 2)), lParam)
        Deliver(oControl, iDown + 1, IntPtr.Zero, lParam)
    End Sub

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal sName As IntPtr) As IntPtr
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal hDisplay As IntPtr) As Integer
    Private Declare Function XTestFakeButtonEvent Lib "libXtst.so.6" (ByVal hDisplay As IntPtr, _
        ByVal iButton As Integer, ByVal bPress As Boolean, ByVal iDelay As IntPtr) As Integer

    ''' <summary>Presses or releases the real left mouse button on the X server.</summary>
    Protected Shared Sub MouseButton(ByVal bPress As Boolean)
        Dim hDisplay As IntPtr = XOpenDisplay(IntPtr.Zero)
        XTestFakeButtonEvent(hDisplay, 1, bPress, IntPtr.Zero)
        XCloseDisplay(hDisplay)
    End Sub

    ''' <summary>
    ''' Acts once on the first visible form of a type, from a timer that also runs inside the modal
    ''' loop of a dialog or message box. The caller disposes the timer.
    ''' </summary>
    Public Shared Function WhenOpen(ByVal sTypeName As String, ByVal oAction As Action(Of Form)) As Timer
        Dim oTimer As New Timer With {.Interval = 20}
        AddHandler oTimer.Tick, _
            Sub(s As Object, e As EventArgs)
                Dim oOpen As Form = Application.OpenForms.Cast(Of Form)() _
                    .FirstOrDefault(Function(f) f.GetType().Name = sTypeName AndAlso f.Visible)
                If oOpen Is Nothing Then Exit Sub
                oTimer.Stop()
                oAction(oOpen)
            End Sub
        oTimer.Start()
        Return oTimer
    End Function

    ''' <summary>Pumps messages until the condition holds, for two seconds at most.</summary>
    Protected Shared Function WaitFor(ByVal bCondition As Func(Of Boolean)) As Boolean
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        While Not bCondition() AndAlso oWatch.ElapsedMilliseconds < 2000
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
        Return bCondition()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
    End Sub

End Class
