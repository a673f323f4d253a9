Imports System.Reflection

''' <summary>
''' A NetListView in Details view with Name, Number and Date columns, on a form whose handles are
''' created but that is never shown. Each test gets a new one and disposes it.
''' </summary>
Public MustInherit Class ListFixture
    Implements IDisposable

    Protected Const WM_KEYDOWN As Integer = &H100
    Protected Const WM_LBUTTONDOWN As Integer = &H201
    Protected Const WM_LBUTTONUP As Integer = &H202
    Protected Const WM_RBUTTONDOWN As Integer = &H204
    Protected Const WM_RBUTTONUP As Integer = &H205

    Protected ReadOnly Form As New Form With {.ClientSize = New Size(420, 220)}
    Protected ReadOnly List As New NetListView

    Protected Sub New()
        List.View = View.Details
        List.Bounds = New Rectangle(0, 0, 400, 200)
        List.Columns.Add("Name", 120)
        List.Columns.Add("Number", 80)
        List.Columns.Add("Date", 100)
        Form.Controls.Add(List)
        List.CreateControl()
        Dim hList As IntPtr = List.Handle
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
    Protected Shared Function Deliver(ByVal oControl As Control, ByVal iMsg As Integer, _
                                      ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        Dim oArgs() As Object = {Message.Create(oControl.Handle, iMsg, wParam, lParam)}
        GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic) _
            .Invoke(oControl, oArgs)
        Return CType(oArgs(0), Message).Result
    End Function

    ''' <summary>The list's header window.</summary>
    Protected ReadOnly Property Header() As Control
        Get
            Return CType(GetType(ListView).GetField("header_control", _
                BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(List), Control)
        End Get
    End Property

    ''' <summary>The middle of a column's header cell, in header coordinates.</summary>
    Protected Function HeaderPoint(ByVal iColumn As Integer) As Point
        Dim iX As Integer = 0
        For Each oCol As ColumnHeader In List.Columns
            If oCol.DisplayIndex < List.Columns(iColumn).DisplayIndex Then iX += oCol.Width
        Next
        Return New Point(iX + List.Columns(iColumn).Width \ 2, Header.Height \ 2)
    End Function

    ''' <summary>Presses and releases a mouse button over a control, at a point of its own.</summary>
    Protected Shared Sub Click(ByVal oControl As Control, ByVal pAt As Point, _
                               Optional ByVal iDown As Integer = WM_LBUTTONDOWN)
        Dim lParam As New IntPtr(pAt.Y << 16 Or pAt.X)
        Deliver(oControl, iDown, New IntPtr(If(iDown = WM_LBUTTONDOWN, 1, 2)), lParam)
        Deliver(oControl, iDown + 1, IntPtr.Zero, lParam)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
    End Sub

End Class
