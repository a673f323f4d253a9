Imports App.ListViewSupport
Imports System.Windows.Forms
Imports Brarevia.NetListView


Namespace App.ColumnOrder
Friend Class ColumnOrderForm

    Friend SourceListView As NetListView
    Friend SourceColumnIndex As Integer = -1
    Friend ColumnIndexMap() As Integer = {}
    Friend DisplayIndexMap() As Integer = {}
    Private childFound As Boolean = False
    Friend ListHeight As Integer = 0
    Friend ListWidth As Integer = 0

    Private Declare Function EnumChildWindows Lib "user32" Alias "EnumChildWindows" (ByVal hWndParent As IntPtr, ByVal lpEnumFunc As ChildWindowCallback, ByVal lParam As Integer) As Integer
    Private Declare Function WindowFromPoint Lib "user32.dll" Alias "WindowFromPoint" (ByVal point As System.Drawing.Point) As IntPtr
    Private Declare Function GetAsyncKeyState Lib "user32" Alias "GetAsyncKeyState" (ByVal vKey As Integer) As Integer
    Private Declare Function GetCursorPos Lib "User32" Alias "GetCursorPos" (ByRef point As System.Drawing.Point) As Boolean

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub ColumnOrderForm_Closed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Me.TimerMouse.Enabled = False
        If Me.SourceListView IsNot Nothing Then
            SourceListView = Nothing
        End If

    End Sub
    Friend Function LoadColumns() As Boolean
        Dim i As Integer = 0
        Dim ItemIndex As Integer = 0
        Dim SortString As String = ""
        Dim PopupWidth As Integer = 0
        Me.LstColumns.IntegralHeight = True
        ' set the sort order array to be the same size as the items to be sorted
        ReDim DisplayIndexMap(Me.SourceListView.Columns.Count - 1)
        ReDim ColumnIndexMap(Me.SourceListView.Columns.Count - 1)
        ' store the width of the column that is clicked on for checking against later
        Me.ListWidth = Me.SourceListView.GetHeadedRect(Me.SourceColumnIndex).Width
        Dim isRightToLeft As Boolean
        ' load all the columns
        For i = 0 To Me.SourceListView.Columns.Count - 1
            ' skip the column that was clicked on
            If i <> Me.SourceColumnIndex Then
                ' get the display name from the column text
                SortString = StrConv(Me.SourceListView.Columns(i).Text.Replace(StringDecoder.Decode("XwA="), StringDecoder.Decode("IAA=")), VbStrConv.ProperCase)
                ' add the display name and store the index
                ItemIndex = Me.LstColumns.Items.Add(SortString)
                Me.ColumnIndexMap(ItemIndex) = Me.SourceListView.Columns(i).Index
                ' get the DisplayIndex so we can set the column to it
                Me.DisplayIndexMap(ItemIndex) = Me.SourceListView.Columns(i).DisplayIndex
                isRightToLeft = False
                If Me.LstColumns.RightToLeft = RightToLeft.Inherit Then
                    isRightToLeft = Me.SourceListView.RightToLeft = RightToLeft.Yes
                Else
                    isRightToLeft = (Me.LstColumns.RightToLeft = RightToLeft.Yes)
                End If
                PopupWidth = Me.MeasureTextWidth(Me.LstColumns, SortString, isRightToLeft) + SystemInformation.BorderSize.Width * 2 + 4
                ' check for the maximum width
                If PopupWidth > Me.ListWidth Then Me.ListWidth = PopupWidth
            End If
        Next
        ' set the popup height to the number of items * the item height + edges
        Me.ListHeight = Me.LstColumns.Items.Count * Me.LstColumns.ItemHeight + SystemInformation.BorderSize.Height * 2
        ' if the popup is greater than the window, make it the size of the window
        If Me.ListHeight > Me.Height Then Me.ListHeight = Me.Height
        If Me.LstColumns.Items.Count > 0 Then
            ' select the first item
            Me.LstColumns.SelectedIndex = 0
            LoadColumns = True
        Else
            LoadColumns = False
        End If
    End Function

    Private Sub LstColumns_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LstColumns.DoubleClick
        ' if selected index greater than -1 then OK
        If Me.LstColumns.SelectedIndex > -1 Then Me.ApplyColumnOrder(Me.LstColumns.SelectedIndex)
    End Sub

    Private Sub LstColumns_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles LstColumns.KeyDown
        ' trap the keys
        If Not e.Alt And Not e.Shift And Not e.Control Then
            If e.KeyCode = Keys.Enter Then
                ' return is OK
                Me.ApplyColumnOrder(Me.LstColumns.SelectedIndex)
            ElseIf e.KeyCode = Keys.Escape Then
                ' ESC is CANCEL
                Me.Close()
            End If
        End If
    End Sub

    Private Sub ApplyColumnOrder(ByVal ItmIdx As Integer)
        Dim tmpColSelectOld As Integer
        ' make sure the item is selected
        If ItmIdx > -1 Then
            ' store the original DisplayIndex
            tmpColSelectOld = Me.SourceListView.Columns(Me.SourceColumnIndex).DisplayIndex
            ' move the selected column to that index
            Me.SourceListView.Columns(Me.SourceColumnIndex).DisplayIndex = Me.DisplayIndexMap(ItmIdx)
            ' and move the index column to the original's DisplayIndex
            Me.SourceListView.Columns(Me.ColumnIndexMap(ItmIdx)).DisplayIndex = tmpColSelectOld
            ' close the popup
            Me.Close()
        End If
    End Sub

    Private Sub ColumnOrderForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' set the height and width
        Me.Height = Me.ListHeight
        ' ADD A BIT IF NECESSARY
        If Me.LstColumns.Items.Count * Me.LstColumns.ItemHeight > Me.LstColumns.Height Then
            Me.ListWidth = Me.ListWidth + SystemInformation.VerticalScrollBarWidth
        End If

        Me.Width = Me.ListWidth
        ' set up the interval timer
        Me.TimerMouse.Interval = 50
        Me.TimerMouse.Enabled = True


    End Sub

    Private Sub TimerMouse_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerMouse.Tick

        If Me.IsMouseButtonDown = True Then

            Dim ptMousePos As Point = Me.GetMousePosition
            Dim win As IntPtr = Me.GetWindowUnderMouse

            If Not Me.IsChildWindow(Me.LstColumns.Handle, win) Then Me.Close()

        End If

    End Sub

    Private Function MeasureTextWidth(ByVal ctrl As Control, ByVal text As String) As Integer
        Return MeasureTextWidth(ctrl, text, False)
    End Function
    Private Function MeasureTextWidth(ByVal ctrl As Control, ByVal text As String, ByVal rightToLeftText As Boolean) As Integer
        Dim g As Graphics = Nothing
        Dim format As StringFormat = Nothing
        Try
            format = StringFormat.GenericTypographic.Clone
            If rightToLeftText Then
                format.FormatFlags = format.FormatFlags Or StringFormatFlags.DirectionRightToLeft
            End If

            g = ctrl.CreateGraphics
            g.PageUnit = GraphicsUnit.Pixel

            Return CType(g.MeasureString(text, ctrl.Font, Integer.MaxValue, format).Width, Integer)
        Catch ex As Exception
            Throw ex
        Finally
            If format IsNot Nothing Then format.Dispose() : format = Nothing
            If g IsNot Nothing Then g.Dispose() : g = Nothing
        End Try
    End Function
#Region "Mouse Functions"
    Private Function IsMouseButtonDown() As Boolean
        ' return true if any mouse button pressed
        If (GetAsyncKeyState(1) And 1 << 15) Or (GetAsyncKeyState(4) And 1 << 15) Or (GetAsyncKeyState(2) And 1 << 15) Then
            IsMouseButtonDown = True
        Else
            IsMouseButtonDown = False
        End If
    End Function

    Private Function GetMousePosition() As Point
        ' get the current mouse position
        Dim tmpPoint As Point
        GetCursorPos(tmpPoint)
        GetMousePosition = tmpPoint
    End Function

    Private Function GetWindowUnderMouse() As IntPtr
        ' get the window under the mouse pixel
        Dim pt As Point
        GetCursorPos(pt)
        GetWindowUnderMouse = WindowFromPoint(pt)
    End Function

    Private Function IsChildWindow(ByVal parentHandle As IntPtr, ByVal targetHandle As IntPtr) As Boolean

        If parentHandle.ToInt32() = 0 Or targetHandle.ToInt32() = 0 Then Return False 'makes no sense either 
        If parentHandle.ToInt32() = targetHandle.ToInt32() Then Return True 'target is the parent window itself 
        childFound = False


        EnumChildWindows(parentHandle, New ChildWindowCallback(AddressOf EnumChildProc), targetHandle.ToInt32)

        Return childFound

    End Function

    Private Function EnumChildProc(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Integer
        If hWnd.ToInt32() = lParam Then childFound = True : Return 0 ' end immediately if we found the target 
        Return 1 ' enum continues if you return non-zero 
    End Function

    ' the signature is always the same for enum functions 
    Private Delegate Function ChildWindowCallback(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Integer
#End Region

End Class
End Namespace
