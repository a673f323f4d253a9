' Declares User32 and uxtheme functions and the structures they pass, for code that paints,
' hit-tests and themes a list view and its header directly. Painting pairs BeginPaint and EndPaint
' around one shared PaintStruct. Messages go through SendMessage overloads that differ only in
' parameter types, so the argument types a caller passes decide which overload binds. Hit-testing
' needs GetCursorPos, then ScreenToClient, before the point goes into MouseHitInfo.
Imports System.Runtime.InteropServices

Namespace WindowInterop
	''' <summary>
	''' 一些Win32 API函数和结构体的集合。
	''' </summary>
	''' <remarks></remarks>
	Friend Class NativeMethods
	#Region "API"
		''' <summary>
		''' BeginPaint fills lpPaint, and EndPaint must later get that same structure back so the
		''' device context it handed out is released.
		''' </summary>
		<DllImport("User32.dll", EntryPoint:="BeginPaint", CharSet:=CharSet.Auto)> _
		Public Shared Function BeginPaint(ByVal hWnd As IntPtr, ByRef lpPaint As PaintStruct) As IntPtr
		End Function
		<DllImport("User32.dll", EntryPoint:="EndPaint", CharSet:=CharSet.Auto)> _
		Public Shared Function EndPaint(ByVal hWnd As IntPtr, ByRef lpPaint As PaintStruct) As Boolean
		End Function
		''' <summary>
		''' Returns nonzero only when the window has a pending update region; lpRect then holds its
		''' bounds.
		''' </summary>
		<DllImport("User32.dll", EntryPoint:="GetUpdateRect", CharSet:=CharSet.Auto)> _
		Public Shared Function GetUpdateRect(ByVal hWnd As IntPtr, ByRef lpRect As NativeRect, ByVal bErase As Boolean) As Integer
		End Function
		''' <summary>
		''' These overloads differ in whether wParam is Integer or IntPtr and in the structure
		''' passed by reference. Two of them return Integer instead of IntPtr, so callers get
		''' whichever type matches the overload their arguments bind to.
		''' </summary>
		Public Declare Auto Function SendMessage Lib "User32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
		Public Declare Auto Function SendMessage Lib "User32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
		Public Declare Auto Function SendMessage Lib "User32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As ListItemInfo) As IntPtr
		Public Declare Auto Function SendMessage Lib "User32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As Point) As IntPtr
		Public Declare Auto Function SendMessage Lib "User32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As NativeRect) As Integer
		Public Declare Auto Function SendMessage Lib "User32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByRef lParam As ListItemInfo) As Integer
		''' <summary>
		''' ExactSpelling with CharSet.Unicode binds the exact export name and marshals strings as
		''' UTF-16.
		''' </summary>
		<DllImport("uxtheme", EntryPoint:="GetWindowTheme", ExactSpelling:=True, CharSet:=CharSet.Unicode)> _
		Public Shared Function GetWindowTheme(ByVal hWnd As IntPtr) As IntPtr
		End Function
		<DllImport("uxtheme", EntryPoint:="SetWindowTheme", ExactSpelling:=True, CharSet:=CharSet.Unicode)> _
		Public Shared Function SetWindowTheme(ByVal hWnd As IntPtr, ByVal themeName As String, ByVal otherParameters As String) As Integer
		End Function
		''' <summary>
		''' iCmd takes a standard ShowWindow command value.
		''' </summary>
		<DllImport("user32", EntryPoint:="ShowWindow")> _
		Public Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal iCmd As Integer) As Integer
		End Function
		''' <summary>
		''' 获取鼠标位置
		''' </summary>
		''' <param name="lpPoint"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Declare Auto Function GetCursorPos Lib "User32.dll" Alias "GetCursorPos" (ByRef lpPoint As Point) As Boolean
		''' <summary>
		''' 从屏幕到客户端的坐标变换
		''' </summary>
		''' <param name="hWnd"></param>
		''' <param name="lpPoint"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Declare Auto Function ScreenToClient Lib "User32.dll" Alias "ScreenToClient" (ByVal hWnd As IntPtr, ByRef lpPoint As Point) As Integer
		''' <summary>
		''' Fills MouseHitInfo for a hit-test message. Location must already be in client
		''' coordinates.
		''' </summary>
		Public Declare Auto Function SendMessage Lib "User32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As MouseHitInfo) As Integer
		''' <summary>
		''' 更新指定窗口客户区的某个区域
		''' </summary>
		''' <param name="hWnd"></param>
		''' <param name="lpRect"></param>
		''' <param name="bErase"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Declare Auto Function InvalidateRect Lib "User32.dll" Alias "InvalidateRect" (ByVal hWnd As IntPtr, ByVal lpRect As Integer, ByVal bErase As Boolean) As Integer
		''' <summary>
		''' 检测窗口是否可见
		''' </summary>
		''' <param name="hWnd"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		<DllImport("user32.dll", EntryPoint:="IsWindowVisible")> _
		Public Shared Function IsWindowVisible(ByVal hWnd As IntPtr) As Boolean
		End Function
		''' <summary>
		''' Both use a 32-bit Integer for the value, and nIndex selects which window slot is read or
		''' written.
		''' </summary>
		Public Declare Auto Function GetWindowLong Lib "user32.dll" Alias "GetWindowLong" (ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
		Public Declare Auto Function SetWindowLong Lib "user32.dll" Alias "SetWindowLong" (ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
		''' <summary>
		''' Passing 0 for both lprcUpdate and hrgnUpdate targets the whole window. fuRedraw combines
		''' redraw flags.
		''' </summary>
		Public Declare Function RedrawWindow Lib "user32" Alias "RedrawWindow" (ByVal hwnd As IntPtr, ByVal lprcUpdate As Integer, ByVal hrgnUpdate As Integer, ByVal fuRedraw As Integer) As Integer
	#End Region
	#Region "结构体"
		''' <summary>
		''' Fields are Friend and carry one column filter as a column index, a comparison kind, a
		''' data type and the filter text.
		''' </summary>
		Public Structure ListViewFilterInfo
			Friend ColumnIndex As Integer
			Friend CompareType As Brarevia.NetListView.ListViewFilterCompareType
			Friend DataType As Brarevia.NetListView.ListViewFilterDataType
			Friend Text As String
		End Structure
		''' <summary>
		''' Pairs a string with a length kept alongside it.
		''' </summary>
		Public Structure TextEntry
			Public Text As String
			Public Length As Integer
		End Structure
		''' <summary>
		''' Field order mirrors the native PAINTSTRUCT. The eight trailing Integers fill its 32
		''' reserved bytes, so removing or reordering them breaks BeginPaint and EndPaint.
		''' </summary>
		Public Structure PaintStruct
			Public Hdc As IntPtr
			Public EraseBackground As Integer
			Public PaintRect As NativeRect
			Public Restore As Integer
			Public IncludeUpdate As Integer
			Public ReservedOne As Integer
			Public ReservedTwo As Integer
			Public ReservedThree As Integer
			Public ReservedFour As Integer
			Public ReservedFive As Integer
			Public ReservedSix As Integer
			Public ReservedSeven As Integer
			Public ReservedEight As Integer
		End Structure
		''' <summary>
		''' Mirrors NMHDR. IdFrom is pointer-sized to match native layout on both 32- and 64-bit
		''' processes.
		''' </summary>
		Public Structure NotifyHeader
			Public HwndFrom As IntPtr
			Public IdFrom As IntPtr
			Public Code As Integer
		End Structure
		''' <summary>
		''' RECT
		''' </summary>
		''' <remarks></remarks>
		Public Structure NativeRect
			Public Left As Integer
			Public Top As Integer
			Public Right As Integer
			Public Bottom As Integer
			''' <summary>
			''' Converts exclusive right and bottom edges into width and height. For example, Left
			''' 10, Top 20, Right 110, Bottom 70 gives a Rectangle at (10, 20) sized 100 by 50.
			''' </summary>
			Public Function ToRectangle() As Rectangle
				Return New Rectangle(Left, Top, Right - Left, Bottom - Top)
			End Function
		End Structure
		''' <summary>
		''' Starts with NotifyHeader, so a notification can be read as a header first and then as
		''' this structure once Code is known.
		''' </summary>
		Public Structure NotifyItemInfo
			Public Header As NotifyHeader
			Public ItemIndex As Integer
			Public SubItemIndex As Integer
			Public ItemParam As IntPtr
		End Structure
		''' <summary>
		''' 命中测试用的结构体
		''' </summary>
		''' <remarks></remarks>
		Public Structure MouseHitInfo
			Public Location As Point
			Public Flags As UInteger
			Public Item As Integer
		End Structure
		''' <summary>
		''' Laid out like the header control's HDITEM. Mask selects which fields are valid, and
		''' TextMax sizes the text buffer when text is retrieved.
		''' </summary>
		<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
		Public Structure ListItemInfo
			Public Mask As Integer
			Public Width As Integer
			Public Text As String
			Public Bitmap As IntPtr
			Public TextMax As Integer
			Public Format As Integer
			Public Param As IntPtr
			Public Image As Integer
			Public Order As Integer
			Public FilterType As UInteger
			Public Filter As IntPtr
		End Structure
	#End Region
	End Class
End Namespace
