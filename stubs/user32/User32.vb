Imports System.Reflection

''' <summary>
''' Stand-in for Windows' user32 and uxtheme under Mono. libuser32stub.so hands each call of the
''' project to the Shared function of the same name here. Answers are computed from Mono's ListView
''' and its header control, and the header's notifications are sent to the list as WM_NOTIFY.
''' The structures mirror the project's own in WindowInterop.NativeMethods.
''' </summary>
Public NotInheritable Class User32

    Private Const WM_NOTIFY As Integer = &H4E
    Private Const LVM_GETITEMPOSITION As Integer = &H1010
    Private Const LVM_GETHEADER As Integer = &H101F
    Private Const LVM_GETTOPINDEX As Integer = &H1027
    Private Const LVM_GETCOUNTPERPAGE As Integer = &H1028
    Private Const LVM_GETCOLUMNORDERARRAY As Integer = &H103B
    Private Const HDM_GETITEMCOUNT As Integer = &H1200
    Private Const HDM_GETITEMA As Integer = &H1203
    Private Const HDM_SETITEMA As Integer = &H1204
    Private Const HDM_HITTEST As Integer = &H1206
    Private Const HDM_GETITEMRECT As Integer = &H1207
    Private Const HDM_GETITEMW As Integer = &H120B
    Private Const HDM_SETITEMW As Integer = &H120C
    Private Const HDM_SETFILTERCHANGETIMEOUT As Integer = &H1216
    Private Const HDM_EDITFILTER As Integer = &H1217
    Private Const HDM_CLEARFILTER As Integer = &H1218
    Private Const HDI_WIDTH As Integer = 1
    Private Const HDI_FORMAT As Integer = 4
    Private Const HDI_LPARAM As Integer = 8
    Private Const HDI_FILTER As Integer = &H100
    Private Const HDS_FILTERBAR As Integer = &H100
    Private Const HHT_NOWHERE As Integer = 1
    Private Const HHT_ONHEADER As Integer = 2
    Private Const HHT_ONDIVIDER As Integer = 4
    Private Const NM_RCLICK As Integer = -5
    Private Const HDN_FILTERCHANGE As Integer = -312
    Private Const HDN_FILTERBTNCLICK As Integer = -313
    Private Const HDN_BEGINTRACKW As Integer = -326

    ''' <summary>The project's ListItemInfo, read as a header item.</summary>
    Private Structure HeaderItem
        Public Mask As Integer
        Public Width As Integer
        Public Text As IntPtr
        Public Bitmap As IntPtr
        Public TextMax As Integer
        Public Format As Integer
        Public Param As IntPtr
        Public Image As Integer
        Public Order As Integer
        Public FilterType As UInteger
        Public Filter As IntPtr
    End Structure

    ''' <summary>The project's TextEntry: an ANSI buffer and its length.</summary>
    Private Structure TextFilter
        Public Text As IntPtr
        Public Length As Integer
    End Structure

    ''' <summary>The project's MouseHitInfo.</summary>
    Private Structure HitTestInfo
        Public Location As Point
        Public Flags As Integer
        Public Item As Integer
    End Structure

    ''' <summary>The project's NativeRect.</summary>
    Private Structure NativeRect
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>The project's NotifyHeader: Windows' NMHDR, whose IdFrom is pointer-sized.</summary>
    Private Structure NotifyHeader
        Public HwndFrom As IntPtr
        Public IdFrom As IntPtr
        Public Code As Integer
    End Structure

    ''' <summary>The project's NotifyItemInfo.</summary>
    Private Structure NotifyItemInfo
        Public Header As NotifyHeader
        Public ItemIndex As Integer
        Public SubItemIndex As Integer
        Public ItemParam As IntPtr
    End Structure

    ''' <summary>The start of the project's PaintStruct.</summary>
    Private Structure PaintStart
        Public Hdc As IntPtr
        Public EraseBackground As Integer
        Public PaintRect As NativeRect
    End Structure

    ''' <summary>What the stand-in keeps for one list's header.</summary>
    Private Class HeaderState
        Public List As ListView
        Public Header As Control
        Public Formats As New Dictionary(Of Integer, Integer)
        Public Params As New Dictionary(Of Integer, Integer)
        Public Filters As New Dictionary(Of Integer, String)
        Public Boxes As New List(Of TextBox)
        Public Timer As New Timer With {.Interval = 1000}
        Public Pending As New List(Of Integer)
        Public Silent As Boolean
    End Class

    Private Delegate Function EnumCallback(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Integer

    Private Shared ReadOnly m_Headers As New Dictionary(Of Control, HeaderState)
    Private Shared ReadOnly m_Styles As New Dictionary(Of IntPtr, Integer)
    Private Shared ReadOnly m_Paints As New Dictionary(Of IntPtr, Graphics)
    Private Shared ReadOnly m_WndProc As MethodInfo = _
        GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic)
    Private Shared ReadOnly m_SetZOrder As MethodInfo = GetType(Control).Assembly _
        .GetType("System.Windows.Forms.XplatUI").GetMethod("SetZOrder", BindingFlags.Static Or BindingFlags.NonPublic)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Only a ListView, or a header already hooked through LVM_GETHEADER, answers. Any other
    ''' window, and any message not handled below, gets zero in this stub, while Windows passes
    ''' every message to the window's procedure.
    ''' </summary>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, _
                                       ByVal wParam As Integer, ByVal lParam As IntPtr) As IntPtr
        Dim oWindow As Control = Control.FromHandle(hWnd)
        Dim oList As ListView = TryCast(oWindow, ListView)
        If oList IsNot Nothing Then Return New IntPtr(ListMessage(oList, msg, wParam, lParam))
        If oWindow IsNot Nothing AndAlso m_Headers.ContainsKey(oWindow) Then
            Return New IntPtr(HeaderMessage(m_Headers(oWindow), msg, wParam, lParam))
        End If
        Return IntPtr.Zero
    End Function

    Private Shared Function ListMessage(ByVal oList As ListView, ByVal msg As Integer, _
                                        ByVal wParam As Integer, ByVal lParam As IntPtr) As Long
        Select Case msg
            Case LVM_GETHEADER
                Return Hook(oList).Header.Handle.ToInt64()
            Case LVM_GETCOLUMNORDERARRAY
                Dim aOrder() As Integer = DisplayOrder(oList)
                Marshal.Copy(aOrder, 0, lParam, Math.Min(wParam, aOrder.Length))
                Return 1
            Case LVM_GETTOPINDEX
                If oList.TopItem Is Nothing Then Return 0
                Return oList.TopItem.Index
            Case LVM_GETCOUNTPERPAGE
                Dim oHeader As Control = HeaderOf(oList)
                Dim iRows As Integer = oList.ClientSize.Height
                If oHeader.Visible Then iRows -= oHeader.Height
                Return iRows \ CInt(GetType(ListView).GetMethod("GetDetailsItemHeight", _
                    BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oList, Nothing))
            Case LVM_GETITEMPOSITION
                Marshal.StructureToPtr(oList.Items(wParam).Position, lParam, False)
                Return 1
        End Select
        Return 0
    End Function

    Private Shared Function HeaderMessage(ByVal oState As HeaderState, ByVal msg As Integer, _
                                          ByVal wParam As Integer, ByVal lParam As IntPtr) As Long
        Select Case msg
            Case HDM_GETITEMCOUNT
                Return oState.List.Columns.Count
            Case HDM_GETITEMRECT
                Dim rCell As Rectangle = CellBounds(oState, wParam)
                Marshal.StructureToPtr(New NativeRect With {.Left = rCell.Left, .Top = rCell.Top, _
                    .Right = rCell.Right, .Bottom = rCell.Bottom}, lParam, False)
                Return 1
            Case HDM_HITTEST
                Dim eHit As HitTestInfo = CType(Marshal.PtrToStructure(lParam, GetType(HitTestInfo)), HitTestInfo)
                eHit.Item = ColumnAt(oState, eHit.Location) : eHit.Flags = HHT_NOWHERE
                If eHit.Item >= 0 Then
                    eHit.Flags = If(CellBounds(oState, eHit.Item).Right - eHit.Location.X <= 3, HHT_ONDIVIDER, HHT_ONHEADER)
                End If
                Marshal.StructureToPtr(eHit, lParam, False)
                Return eHit.Item
            ' Only the width, format, lParam and filter bits are filled, so text, image and order
            ' stay as the caller passed them, unlike Windows. Format and lParam read 0 until they
            ' are set through HDM_SETITEM here. Both the A and W forms write UTF-8 filter bytes,
            ' where Windows writes wide text for W.
            Case HDM_GETITEMA, HDM_GETITEMW
                Dim eItem As HeaderItem = CType(Marshal.PtrToStructure(lParam, GetType(HeaderItem)), HeaderItem)
                If (eItem.Mask And HDI_WIDTH) <> 0 Then eItem.Width = oState.List.Columns(wParam).Width
                If (eItem.Mask And HDI_FORMAT) <> 0 Then eItem.Format = Kept(oState.Formats, wParam)
                If (eItem.Mask And HDI_LPARAM) <> 0 Then eItem.Param = New IntPtr(Kept(oState.Params, wParam))
                If (eItem.Mask And HDI_FILTER) <> 0 Then
                    Dim eText As TextFilter = CType(Marshal.PtrToStructure(eItem.Filter, GetType(TextFilter)), TextFilter)
                    Dim aBytes() As Byte = Text.Encoding.UTF8.GetBytes(FilterOf(oState, wParam))
                    Dim iLength As Integer = Math.Min(aBytes.Length, eText.Length - 1)
                    Marshal.Copy(aBytes, 0, eText.Text, iLength)
                    Marshal.WriteByte(eText.Text, iLength, 0)
                End If
                Marshal.StructureToPtr(eItem, lParam, False)
                Return 1
            Case HDM_SETITEMA, HDM_SETITEMW
                Dim eItem As HeaderItem = CType(Marshal.PtrToStructure(lParam, GetType(HeaderItem)), HeaderItem)
                If (eItem.Mask And HDI_WIDTH) <> 0 Then oState.List.Columns(wParam).Width = eItem.Width
                If (eItem.Mask And HDI_FORMAT) <> 0 Then oState.Formats(wParam) = eItem.Format
                If (eItem.Mask And HDI_LPARAM) <> 0 Then oState.Params(wParam) = eItem.Param.ToInt32()
                If (eItem.Mask And HDI_FILTER) <> 0 Then
                    Dim eText As TextFilter = CType(Marshal.PtrToStructure(eItem.Filter, GetType(TextFilter)), TextFilter)
                    SetFilter(oState, wParam, Marshal.PtrToStringAnsi(eText.Text))
                End If
                oState.Header.Invalidate()
                Return 1
            Case HDM_SETFILTERCHANGETIMEOUT
                Dim iOld As Integer = oState.Timer.Interval
                oState.Timer.Interval = Math.Max(1, CInt(lParam.ToInt64() And &H7FFFFFFF))
                Return iOld
            Case HDM_CLEARFILTER
                oState.Silent = True
                For iColumn As Integer = 0 To oState.List.Columns.Count - 1
                    If wParam < 0 OrElse wParam = iColumn Then
                        SetFilter(oState, iColumn, "")
                        oState.Pending.Remove(iColumn)
                    End If
                Next
                oState.Silent = False
                Notify(oState, HDN_FILTERCHANGE, wParam)
                Return 1
            ' lParam is ignored here; on Windows it says whether pending changes are discarded.
            Case HDM_EDITFILTER
                If wParam >= oState.Boxes.Count Then Return 0
                Return If(oState.Boxes(wParam).Focus(), 1, 0)
        End Select
        Return 0
    End Function

    ''' <summary>Hooks a list once: its header's right clicks, width changes and filter row, and its edit box and button.</summary>
    Private Shared Function Hook(ByVal oList As ListView) As HeaderState
        Dim oHeader As Control = HeaderOf(oList)
        If m_Headers.ContainsKey(oHeader) Then Return m_Headers(oHeader)
        Dim oState As New HeaderState With {.List = oList, .Header = oHeader}
        m_Headers(oHeader) = oState
        AddHandler oHeader.MouseUp, _
            Sub(sender As Object, e As MouseEventArgs)
                If e.Button = MouseButtons.Right Then Notify(oState, NM_RCLICK, ColumnAt(oState, e.Location))
            End Sub
        AddHandler oList.ColumnWidthChanging, _
            Sub(sender As Object, e As ColumnWidthChangingEventArgs)
                ' Only a width the user drags on the header starts a track, as on Windows.
                If CBool(oHeader.GetType().GetField("column_resize_active", _
                        BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oHeader)) AndAlso _
                   Notify(oState, HDN_BEGINTRACKW, e.ColumnIndex) = 1 Then e.Cancel = True
            End Sub
        ' Mono keeps the list's own row and header windows above the children that the list adds,
        ' so when the inline edit box takes the focus those children are raised over them. The
        ' edit button takes no focus, so that its click leaves the box in edit, as on Windows.
        For Each oChild As Control In oList.Controls
            If TypeOf oChild Is TextBox Then AddHandler oChild.GotFocus, Sub(sender As Object, e As EventArgs) RaiseChildren(oList)
            If TypeOf oChild Is Button Then GetType(Control).GetMethod("SetStyle", _
                BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oChild, {ControlStyles.Selectable, False})
        Next
        AddHandler oHeader.HandleDestroyed, Sub(sender As Object, e As EventArgs) m_Styles.Remove(oHeader.Handle)
        AddHandler oHeader.Disposed, Sub(sender As Object, e As EventArgs) m_Headers.Remove(oHeader)
        AddHandler oList.ColumnWidthChanged, Sub(sender As Object, e As EventArgs) LayoutFilterRow(oState)
        AddHandler oList.ColumnReordered, Sub(sender As Object, e As EventArgs) LayoutFilterRow(oState)
        AddHandler oState.Timer.Tick, _
            Sub(sender As Object, e As EventArgs)
                oState.Timer.Stop()
                Dim aColumns() As Integer = oState.Pending.ToArray()
                oState.Pending.Clear()
                For Each iColumn As Integer In aColumns
                    Notify(oState, HDN_FILTERCHANGE, iColumn)
                Next
            End Sub
        Return oState
    End Function

    Private Shared Sub RaiseChildren(ByVal oList As ListView)
        For Each oChild As Control In oList.Controls
            If oChild.Visible Then m_SetZOrder.Invoke(Nothing, {oChild.Handle, IntPtr.Zero, True, False})
        Next
    End Sub

    Private Shared Function HeaderOf(ByVal oList As ListView) As Control
        Return CType(GetType(ListView).GetField("header_control", _
            BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oList), Control)
    End Function

    Private Shared Function DisplayOrder(ByVal oList As ListView) As Integer()
        Return oList.Columns.Cast(Of ColumnHeader)().OrderBy(Function(c) c.DisplayIndex) _
            .Select(Function(c) c.Index).ToArray()
    End Function

    ''' <summary>A column's cell in header coordinates: display order and widths.</summary>
    Private Shared Function CellBounds(ByVal oState As HeaderState, ByVal iColumn As Integer) As Rectangle
        Dim iLeft As Integer = 0
        For Each iOther As Integer In DisplayOrder(oState.List)
            If iOther = iColumn Then Exit For
            iLeft += oState.List.Columns(iOther).Width
        Next
        Return New Rectangle(iLeft, 0, oState.List.Columns(iColumn).Width, oState.Header.Height)
    End Function

    Private Shared Function ColumnAt(ByVal oState As HeaderState, ByVal pAt As Point) As Integer
        For iColumn As Integer = 0 To oState.List.Columns.Count - 1
            If CellBounds(oState, iColumn).Contains(pAt) Then Return iColumn
        Next
        Return -1
    End Function

    Private Shared Function Kept(ByVal oValues As Dictionary(Of Integer, Integer), ByVal iColumn As Integer) As Integer
        If oValues.ContainsKey(iColumn) Then Return oValues(iColumn)
        Return 0
    End Function

    Private Shared Function FilterOf(ByVal oState As HeaderState, ByVal iColumn As Integer) As String
        If oState.Filters.ContainsKey(iColumn) Then Return oState.Filters(iColumn)
        Return ""
    End Function

    ''' <summary>Sets a column's filter text, in its box when the filter row is shown.</summary>
    Private Shared Sub SetFilter(ByVal oState As HeaderState, ByVal iColumn As Integer, ByVal sText As String)
        oState.Filters(iColumn) = sText
        If iColumn < oState.Boxes.Count Then oState.Boxes(iColumn).Text = sText
    End Sub

    ''' <summary>Sends a header notification to the list's own WndProc, as Windows' header does.</summary>
    Private Shared Function Notify(ByVal oState As HeaderState, ByVal iCode As Integer, ByVal iColumn As Integer) As Integer
        Dim pNotify As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(NotifyItemInfo)))
        Try
            ' IdFrom stays zero, whereas Windows puts the header's control ID there.
            Marshal.StructureToPtr(New NotifyItemInfo With {.Header = New NotifyHeader With { _
                .HwndFrom = oState.Header.Handle, .Code = iCode}, .ItemIndex = iColumn}, pNotify, False)
            Dim oArgs() As Object = {Message.Create(oState.List.Handle, WM_NOTIFY, IntPtr.Zero, pNotify)}
            m_WndProc.Invoke(oState.List, oArgs)
            Return CType(oArgs(0), Message).Result.ToInt32()
        Finally
            Marshal.FreeHGlobal(pNotify)
        End Try
    End Function

    ''' <summary>Shows the filter row: an edit box with a button over each header cell.</summary>
    Private Shared Sub ShowFilterRow(ByVal oState As HeaderState)
        If oState.Boxes.Count > 0 Then Exit Sub
        For iColumn As Integer = 0 To oState.List.Columns.Count - 1
            Dim iIndex As Integer = iColumn
            Dim oBox As New TextBox With {.AutoSize = False, .BorderStyle = BorderStyle.FixedSingle, _
                                          .Text = FilterOf(oState, iColumn)}
            Dim oButton As New Button With {.Text = "v", .FlatStyle = FlatStyle.Flat}
            AddHandler oBox.TextChanged, _
                Sub(sender As Object, e As EventArgs)
                    oState.Filters(iIndex) = oBox.Text
                    If oState.Silent Then Exit Sub
                    If Not oState.Pending.Contains(iIndex) Then oState.Pending.Add(iIndex)
                    oState.Timer.Stop() : oState.Timer.Start()
                End Sub
            AddHandler oButton.Click, Sub(sender As Object, e As EventArgs) Notify(oState, HDN_FILTERBTNCLICK, iIndex)
            oBox.Tag = oButton
            oState.Boxes.Add(oBox)
            oState.Header.Controls.Add(oBox)
            oState.Header.Controls.Add(oButton)
        Next
        LayoutFilterRow(oState)
    End Sub

    Private Shared Sub HideFilterRow(ByVal oState As HeaderState)
        For Each oBox As TextBox In oState.Boxes
            CType(oBox.Tag, Button).Dispose()
            oBox.Dispose()
        Next
        oState.Boxes.Clear()
    End Sub

    Private Shared Sub LayoutFilterRow(ByVal oState As HeaderState)
        For iColumn As Integer = 0 To oState.Boxes.Count - 1
            Dim rCell As Rectangle = CellBounds(oState, iColumn)
            Dim iButton As Integer = Math.Min(16, rCell.Width \ 2)
            oState.Boxes(iColumn).Bounds = New Rectangle(rCell.Left + 1, 1, rCell.Width - iButton - 2, rCell.Height - 2)
            CType(oState.Boxes(iColumn).Tag, Button).Bounds = _
                New Rectangle(rCell.Right - iButton - 1, 1, iButton, rCell.Height - 2)
        Next
    End Sub

    ''' <summary>
    ''' index is ignored, so every index shares one stored value. A window never passed to
    ''' SetWindowLong reads 0, unlike Windows, which returns the window's real value for that index.
    ''' </summary>
    Public Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal index As Integer) As Integer
        Dim iStyle As Integer = 0
        m_Styles.TryGetValue(hWnd, iStyle)
        Return iStyle
    End Function

    ''' <summary>
    ''' The value is stored whatever the index. Beyond that, only a hooked header reacts, showing or
    ''' hiding its filter row by the HDS_FILTERBAR bit.
    ''' </summary>
    Public Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal index As Integer, ByVal value As Integer) As Integer
        Dim iOld As Integer = GetWindowLong(hWnd, index)
        m_Styles(hWnd) = value
        Dim oWindow As Control = Control.FromHandle(hWnd)
        If oWindow IsNot Nothing AndAlso m_Headers.ContainsKey(oWindow) Then
            If (value And HDS_FILTERBAR) <> 0 Then
                ShowFilterRow(m_Headers(oWindow))
            Else
                HideFilterRow(m_Headers(oWindow))
            End If
        End If
        Return iOld
    End Function

    Public Shared Function IsWindowVisible(ByVal hWnd As IntPtr) As Integer
        Dim oWindow As Control = Control.FromHandle(hWnd)
        Return If(oWindow IsNot Nothing AndAlso oWindow.Visible, 1, 0)
    End Function

    ''' <summary>
    ''' Any nonzero cmd just makes the window visible, so a command such as SW_MINIMIZE shows it
    ''' here, while Windows minimizes it.
    ''' </summary>
    Public Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal cmd As Integer) As Integer
        Dim iWasVisible As Integer = IsWindowVisible(hWnd)
        Dim oWindow As Control = Control.FromHandle(hWnd)
        If oWindow IsNot Nothing Then oWindow.Visible = (cmd <> 0)
        Return iWasVisible
    End Function

    ''' <summary>
    ''' rect, region and flags are ignored: the whole window and its children are invalidated,
    ''' whatever Windows would repaint or validate.
    ''' </summary>
    Public Shared Function RedrawWindow(ByVal hWnd As IntPtr, ByVal rect As Integer, _
                                        ByVal region As Integer, ByVal flags As Integer) As Integer
        Dim oWindow As Control = Control.FromHandle(hWnd)
        If oWindow IsNot Nothing Then oWindow.Invalidate(True)
        Return 1
    End Function

    ''' <summary>
    ''' Does nothing and returns 0, where Windows applies the named visual style.
    ''' </summary>
    Public Shared Function SetWindowTheme(ByVal hWnd As IntPtr, ByVal name As IntPtr, ByVal list As IntPtr) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Always reports the whole client area and returns 1, even when nothing needs painting, and
    ''' bErase is ignored. Windows gives the real update region and returns 0 when that region is
    ''' empty.
    ''' </summary>
    Public Shared Function GetUpdateRect(ByVal hWnd As IntPtr, ByVal rect As IntPtr, ByVal bErase As Integer) As Integer
        Dim rClient As Rectangle = Control.FromHandle(hWnd).ClientRectangle
        Marshal.StructureToPtr(New NativeRect With {.Right = rClient.Width, .Bottom = rClient.Height}, rect, False)
        Return 1
    End Function

    ''' <summary>
    ''' The paint rectangle is always the whole client area and EraseBackground is 0. No update
    ''' region is validated, unlike Windows.
    ''' </summary>
    Public Shared Function BeginPaint(ByVal hWnd As IntPtr, ByVal paint As IntPtr) As IntPtr
        Dim oGraphics As Graphics = Graphics.FromHwnd(hWnd)
        Dim hDC As IntPtr = oGraphics.GetHdc()
        m_Paints(hDC) = oGraphics
        Dim rClient As Rectangle = Control.FromHandle(hWnd).ClientRectangle
        Marshal.StructureToPtr(New PaintStart With {.Hdc = hDC, .PaintRect = New NativeRect With { _
            .Right = rClient.Width, .Bottom = rClient.Height}}, paint, False)
        Return hDC
    End Function

    Public Shared Function EndPaint(ByVal hWnd As IntPtr, ByVal paint As IntPtr) As Integer
        Dim hDC As IntPtr = Marshal.ReadIntPtr(paint)
        If Not m_Paints.ContainsKey(hDC) Then Return 0
        m_Paints(hDC).ReleaseHdc(hDC)
        m_Paints(hDC).Dispose()
        m_Paints.Remove(hDC)
        Return 1
    End Function

    Public Shared Function GetCursorPos(ByVal point As IntPtr) As Integer
        Marshal.StructureToPtr(Control.MousePosition, point, False)
        Return 1
    End Function

    Public Shared Function ScreenToClient(ByVal hWnd As IntPtr, ByVal point As IntPtr) As Integer
        Dim pScreen As Point = CType(Marshal.PtrToStructure(point, GetType(Point)), Point)
        Marshal.StructureToPtr(Control.FromHandle(hWnd).PointToClient(pScreen), point, False)
        Return 1
    End Function

    ''' <summary>
    ''' Only VK_LBUTTON (1), VK_RBUTTON (2) and VK_MBUTTON (4) are answered; every other key reads
    ''' as up. The low bit, for a press since the last call, is never set, unlike Windows.
    ''' </summary>
    Public Shared Function GetAsyncKeyState(ByVal key As Integer) As Integer
        Dim eButton As MouseButtons = MouseButtons.None
        Select Case key
            Case 1 : eButton = MouseButtons.Left
            Case 2 : eButton = MouseButtons.Right
            Case 4 : eButton = MouseButtons.Middle
        End Select
        If eButton <> MouseButtons.None AndAlso (Control.MouseButtons And eButton) = eButton Then Return &H8000
        Return 0
    End Function

    ''' <summary>
    ''' Only this application's open forms are searched, last opened first rather than by screen Z
    ''' order, and invisible forms are skipped. A point outside them gives zero, while Windows
    ''' returns whatever window of any process lies there.
    ''' </summary>
    Public Shared Function WindowFromPoint(ByVal point As Point) As IntPtr
        For iForm As Integer = Application.OpenForms.Count - 1 To 0 Step -1
            Dim oWindow As Control = Application.OpenForms(iForm)
            If oWindow.Visible AndAlso oWindow.Bounds.Contains(point) Then
                Do
                    Dim oChild As Control = oWindow.GetChildAtPoint(oWindow.PointToClient(point), _
                                                                    GetChildAtPointSkip.Invisible)
                    If oChild Is Nothing Then Return oWindow.Handle
                    oWindow = oChild
                Loop
            End If
        Next
        Return IntPtr.Zero
    End Function

    Public Shared Function EnumChildWindows(ByVal parent As IntPtr, ByVal callback As IntPtr, ByVal lParam As Integer) As Integer
        Dim oCallback As [Delegate] = Marshal.GetDelegateForFunctionPointer(callback, GetType(EnumCallback))
        Dim oPending As New Stack(Of Control)(Control.FromHandle(parent).Controls.Cast(Of Control)())
        While oPending.Count > 0
            Dim oChild As Control = oPending.Pop()
            If CInt(oCallback.DynamicInvoke(oChild.Handle, lParam)) = 0 Then Return 1
            For Each oGrandChild As Control In oChild.Controls
                oPending.Push(oGrandChild)
            Next
        End While
        Return 1
    End Function

End Class
