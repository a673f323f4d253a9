' Attaches to the column-header window of a NetListView and either paints it with a built-in
' renderer driven by the list view's header colours, font style, gradient and sort settings, or
' leaves painting to the native header. The constructor asks the list view for its header handle
' and subclasses it. WndProc then intercepts paint, erase, cursor and mouse messages, but only
' while the list view is in Details view; every other message goes to the default procedure.
' During WM_PAINT each column is hit-tested against the cursor to decide whether it is pressed,
' and the resulting event args go to the list view's draw handler or to DrawDefaultHeader.
' RefreshHeader syncs the filter-bar style, native sort arrows and font, then forces a relayout;
' the mouseDown flag links the button handlers to painting.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Brarevia.NetListView
Imports SortIcons
Imports WindowInterop.NativeMethods
Namespace OwnerDrawListViewHeader
''' <summary>
''' Borrows the header's handle rather than creating a window. Dispose hands the handle back and
''' clears the list view reference, after which this class receives no more header messages.
''' </summary>
Friend Class OwnerDrawHeaderWindow
    Inherits NativeWindow
    Implements IDisposable
    ''' <summary>
    ''' Win32 window-message, header-message, hit-test, item-mask, format, style and redraw values,
    ''' named as in the Windows SDK headers; SendMessage, GetWindowLong and RedrawWindow rely on
    ''' these exact values.
    ''' </summary>
    Private Const WM_PAINT As Integer = &HF
    Private Const WM_ERASEBKGND As Integer = &H14
    Private Const WM_SETCURSOR As Integer = &H20
    Private Const WM_SETFONT As Integer = &H30
    Private Const WM_MOUSEMOVE As Integer = &H200
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_LBUTTONUP As Integer = &H202
    Private Const LVM_GETHEADER As Integer = &H101F
    Private Const HDM_HITTEST As Integer = &H1206
    Private Const HDM_GETITEMRECT As Integer = &H1207
    Private Const HDM_GETITEM As Integer = &H120B
    Private Const HDM_SETITEM As Integer = &H120C
    Private Const HDM_SETFILTERCHANGETIMEOUT As Integer = &H1216
    Private Const HDM_CLEARFILTER As Integer = &H1218
    ''' <summary>
    ''' Compared by equality with the hit-test flags, so a hit that sets other bits as well is not
    ''' treated as a divider hit.
    ''' </summary>
    Private Const HHT_ONDIVIDER As Integer = 4
    Private Const HDI_WIDTH As Integer = 1
    Private Const HDI_FORMAT As Integer = 4
    Private Const HDF_SORTDOWN As Integer = &H200
    Private Const HDF_SORTUP As Integer = &H400
    Private Const HDS_FILTERBAR As Integer = &H100
    Private Const GWL_STYLE As Integer = -16
    Private Const RDW_INVALIDATE As Integer = &H1
    Private Const RDW_ERASE As Integer = &H4
    Private Const RDW_ALLCHILDREN As Integer = &H80
    ''' <summary>
    ''' Set only when a header handle was found. While it is Nothing, IsHandleValid is False and
    ''' WndProc passes every message straight through.
    ''' </summary>
    Private ownerListView As NetListView
    ''' <summary>
    ''' True between a left-button down and up on the header; WM_PAINT uses it to draw the column
    ''' under the cursor as pressed.
    ''' </summary>
    Private mouseDown As Boolean = False
    Public Sub New(ByVal oListView As NetListView)
        Dim headerHandle As IntPtr = GetHeaderHandle(oListView)
        If Not headerHandle.Equals(IntPtr.Zero) Then
            ' AssignHandle raises OnHandleChange before ownerListView is set on the next line, so
            ' IsHandleValid is still False there and RefreshHeader does not run during
            ' construction.
            AssignHandle(headerHandle)
            ownerListView = oListView
        End If
    End Sub
    ''' <summary>
    ''' Also runs when ReleaseHandle zeroes the handle, and then IsHandleValid is False, so no
    ''' refresh is attempted.
    ''' </summary>
    Protected Overrides Sub OnHandleChange()
        MyBase.OnHandleChange()
        If IsHandleValid() Then RefreshHeader()
    End Sub
    ''' <summary>
    ''' Returns a new bitmap that the caller must dispose. A pure black fore colour keeps the icon
    ''' unchanged; otherwise black pixels are remapped to a darker shade of the fore colour by
    ''' drawing the bitmap onto itself through an ImageAttributes colour map. The test uses Color
    ''' equality, so black built from ARGB values rather than Color.Black still takes the remap
    ''' path.
    ''' </summary>
    Private Function RecolorSortIcon(ByVal oIcon As Icon) As Bitmap
        Dim bmp As Bitmap = oIcon.ToBitmap
        If Not ownerListView.HeadForeColor = Color.Black Then
            Using oAttr As New ImageAttributes
                Dim bmpColor As New ColorMap
                bmpColor.OldColor = Color.Black
                bmpColor.NewColor = ControlPaint.Dark(ownerListView.HeadForeColor)
                oAttr.SetRemapTable(New ColorMap() {bmpColor})
                Using oG As Graphics = Graphics.FromImage(bmp)
                    oG.DrawImage(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, oAttr)
                End Using
            End Using
        End If
        Return bmp
    End Function
    ''' <summary>
    ''' Finds the column with the largest DisplayIndex, which is drawn rightmost, and returns its
    ''' Index; with no columns it returns -1. Example: columns 0, 1, 2 with display indexes 1, 2, 0
    ''' give 1.
    ''' </summary>
    Private Function GetLastVisibleColumnIndex() As Integer
        Dim maxValue As Integer = -1
        Dim index As Integer = -1
        For i As Integer = 0 To ownerListView.Columns.Count - 1
            If ownerListView.Columns(i).DisplayIndex > maxValue Then
                maxValue = ownerListView.Columns(i).DisplayIndex
                index = ownerListView.Columns(i).Index
            End If
        Next
        Return index
    End Function
    ''' <summary>
    ''' LVM_GETHEADER returns the header control handle; a missing list view yields IntPtr.Zero,
    ''' which the constructor treats as "do not attach".
    ''' </summary>
    Public Function GetHeaderHandle(ByVal ListView As ListView) As IntPtr
        If ListView IsNot Nothing Then
            Return SendMessage(ListView.Handle, LVM_GETHEADER, IntPtr.Zero, IntPtr.Zero)
        End If
        Return IntPtr.Zero
    End Function
    ''' <summary>
    ''' HDM_GETITEMRECT fills the column's rectangle in header client coordinates; when detached the
    ''' result is Rectangle.Empty.
    ''' </summary>
    Public Function GetItemRectangle(ByVal index As Integer) As Rectangle
        If IsHandleValid() Then
            Dim oRect As New NativeRect
            SendMessage(Handle, HDM_GETITEMRECT, New IntPtr(index), oRect)
            Return oRect.ToRectangle()
        End If
        Return Rectangle.Empty
    End Function
    ''' <summary>
    ''' Acts only while attached, so a second Dispose, or a Dispose on an instance that never
    ''' attached, does nothing.
    ''' </summary>
    Private Sub ReleaseListView()
        If ownerListView IsNot Nothing Then
            ReleaseHandle()
            ownerListView = Nothing
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ReleaseListView()
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Built-in renderer for one column: pick the font and colours, load the images, lay them out
    ''' by available width, then fill the background, border, image, text and sort icon. After that
    ''' it fills the strip right of the last visible column and disposes everything it created.
    ''' </summary>
    Private Sub DrawDefaultHeader(ByVal e As DrawListViewColumnHeaderEventArgs)
        Dim oLGB As LinearGradientBrush
        ' Computed before the size check, so the strip beyond the last column is still filled when
        ' that column has zero width.
        Dim lastVisibleColumnIndex As Integer = GetLastVisibleColumnIndex()
        Dim fontChanged As Boolean
        Dim oC As Color = ownerListView.HeadBackColor
        Dim oBrushHeadBackColor As SolidBrush = New SolidBrush(oC)
        Dim headForeColor As SolidBrush = Nothing
        Dim oG As Graphics = e.Graphics
        Dim TextWidth As Integer = CInt(oG.MeasureString(e.Header.Text, e.Font).Width)
        Dim oIcon As Bitmap = Nothing
        Dim oSortIcon As Bitmap = Nothing
        Dim imageRect As Rectangle = Rectangle.Empty
        Dim sortRect As Rectangle = Rectangle.Empty
        Dim textRect As Rectangle = Rectangle.Empty
        Dim lastVisibleColumnBounds As Rectangle = Rectangle.Empty
        ' e.Font belongs to the caller; fontChanged records whether a new Font replaced it, so
        ' only that new one is disposed at the end.
        Dim oHeaderFont As Font = e.Font
        fontChanged = False
        e.Graphics.CompositingQuality = CompositingQuality.HighQuality
        e.Graphics.SmoothingMode = SmoothingMode.Default
        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        ' Zero or negative bounds skip the column's own drawing but not the trailing strip fill
        ' below.
        If Not (e.Bounds.Width <= 0 OrElse e.Bounds.Height <= 0) Then
            If Not oHeaderFont.Style = ownerListView.HeadFontStyle Then
                oHeaderFont = New Font(oHeaderFont.FontFamily, oHeaderFont.Size, ownerListView.HeadFontStyle, oHeaderFont.Unit)
                TextWidth = CInt(oG.MeasureString(e.Header.Text, oHeaderFont).Width)
                fontChanged = True
            End If
            If ownerListView.Enabled Then
                headForeColor = New SolidBrush(ownerListView.HeadForeColor)
            Else
                headForeColor = New SolidBrush(SystemColors.GrayText)
            End If
            ' The header image is copied and scaled into a new 16x16 bitmap; an index outside the
            ' ImageList gives no image instead of an exception.
            If Not e.Header.ImageList Is Nothing Then
                If (e.Header.ImageIndex >= 0) And (e.Header.ImageIndex <= e.Header.ImageList.Images.Count - 1) Then
                    oIcon = New Bitmap(e.Header.ImageList.Images(e.Header.ImageIndex), 16, 16)
                Else
                    oIcon = Nothing
                End If
            End If
            ' Only the sorted column gets an icon, and only for Ascending or Descending;
            ' SortOrder.None draws none.
            If e.ColumnIndex = ownerListView.SortedColumn Then
                Select Case ownerListView.SortedOrder
                    Case SortOrder.Ascending
                        oSortIcon = RecolorSortIcon(ButtonIconProvider.GetAscendingIcon())
                    Case SortOrder.Descending
                        oSortIcon = RecolorSortIcon(ButtonIconProvider.GetDescendingIcon())
                    Case Else
                        oSortIcon = Nothing
                End Select
            Else
                oSortIcon = Nothing
            End If
            ' Single-line text with ellipsis trimming, vertically centred, and horizontally
            ' aligned to match the column's TextAlign.
            Using oFormat As New StringFormat
                oFormat.FormatFlags = StringFormatFlags.NoWrap
                oFormat.Trimming = StringTrimming.EllipsisCharacter
                Select Case e.Header.TextAlign
                    Case HorizontalAlignment.Left
                        oFormat.Alignment = StringAlignment.Near
                    Case HorizontalAlignment.Center
                        oFormat.Alignment = StringAlignment.Center
                    Case HorizontalAlignment.Right
                        oFormat.Alignment = StringAlignment.Far
                End Select
                oFormat.LineAlignment = StringAlignment.Center
                ' The sort icon needs text width plus 20 pixels, and the header image needs text
                ' width plus 40. Example with text 50 wide: bounds 100 show both (image at left+2,
                ' text at left+20 with width 60); bounds 80 keep the sort icon but drop the image
                ' (text at left+2 with width 60); bounds 60 show neither.
                If Not oSortIcon Is Nothing AndAlso e.Bounds.Width > (TextWidth + 16 + 4) Then
                    If Not oIcon Is Nothing AndAlso e.Bounds.Width > (TextWidth + 40) Then
                        ' Integer division centres the 16-pixel icon within the height: a 24-pixel
                        ' header puts it at y = 4.
                        imageRect = New Rectangle(e.Bounds.Left + 2, (e.Bounds.Height - 16) \ 2, 16, 16)
                        textRect = New Rectangle(imageRect.Right + 2, e.Bounds.Top, e.Bounds.Width - 40, e.Bounds.Height)
                    Else
                        If Not oIcon Is Nothing Then
                            oIcon.Dispose()
                            oIcon = Nothing
                        End If
                        ' With no image, the text is 20 narrower than the column, leaving the
                        ' right side free for the sort icon.
                        textRect = New Rectangle(e.Bounds.Left + 2, e.Bounds.Top, e.Bounds.Width - 20, e.Bounds.Height)
                    End If
                    ' The sort icon sits 2 pixels in from the column's right edge.
                    sortRect = New Rectangle(e.Bounds.Right - 2 - 16, (e.Bounds.Height - 16) \ 2, 16, 16)
                Else
                    ' A sort icon that does not fit is disposed at once, because it will not be
                    ' drawn.
                    If Not oSortIcon Is Nothing Then
                        oSortIcon.Dispose()
                        oSortIcon = Nothing
                    End If
                    If Not oIcon Is Nothing AndAlso e.Bounds.Width > (TextWidth + 16 + 4) Then
                        imageRect = New Rectangle(e.Bounds.Left + 2, (e.Bounds.Height - 16) \ 2, 16, 16)
                        textRect = New Rectangle(imageRect.Right + 2, e.Bounds.Top, e.Bounds.Width - 40, e.Bounds.Height)
                    Else
                        If Not oIcon Is Nothing Then
                            oIcon.Dispose()
                            oIcon = Nothing
                        End If
                        ' With width 8 or less, textRect stays Empty, so the text drawing below is
                        ' skipped.
                        If e.Bounds.Width > 8 Then
                            textRect = New Rectangle(e.Bounds.Left + 2, e.Bounds.Top, e.Bounds.Width - 8, e.Bounds.Height)
                        End If
                    End If
                End If
                ' A pressed column lightens both gradient ends by 50 percent. Without a gradient,
                ' the column gets a flat fill in the header back colour.
                If ownerListView.HeadGradientEnabled Then
                    If (e.State And ListViewItemStates.Selected) <> 0 Then
                        oLGB = CreateGradientBrush(e.Bounds, LightenColor(ownerListView.HeadGradientColor, 50), LightenColor(oC, 50))
                    Else
                        oLGB = CreateGradientBrush(e.Bounds, ownerListView.HeadGradientColor, oC)
                    End If
                    oG.FillRectangle(oLGB, e.Bounds)
                    oLGB.Dispose()
                    oLGB = Nothing
                Else
                    oG.FillRectangle(oBrushHeadBackColor, e.Bounds)
                End If
                ' Pressed columns get an inset 3D border, or lightened lines when the gradient is
                ' on. Normal columns get an outset border, or lines in the back colour.
                If (e.State And ListViewItemStates.Selected) <> 0 Then
                    If ownerListView.HeadGradientEnabled Then
                        Using oPen As New Pen(LightenColor(oC, 50))
                            oG.DrawLine(oPen, e.Bounds.Left, e.Bounds.Top, e.Bounds.Left, e.Bounds.Height)
                            oG.DrawLine(oPen, e.Bounds.Left, e.Bounds.Height - 1, e.Bounds.Right, e.Bounds.Height - 1)
                            oG.DrawLine(oPen, e.Bounds.Right - 1, e.Bounds.Bottom, e.Bounds.Right - 1, e.Bounds.Top)
                            oG.DrawLine(oPen, e.Bounds.Left, e.Bounds.Top, e.Bounds.Right, e.Bounds.Top)
                        End Using
                    Else
                        ControlPaint.DrawBorder(oG, e.Bounds, oC, 2, ButtonBorderStyle.Inset, oC, 2, ButtonBorderStyle.Inset, oC, 2, ButtonBorderStyle.Inset, oC, 2, ButtonBorderStyle.Inset)
                    End If
                Else
                    If ownerListView.HeadGradientEnabled Then
                        Using oPen As New Pen(oC)
                            oG.DrawLine(oPen, e.Bounds.Left, e.Bounds.Top, e.Bounds.Left, e.Bounds.Height)
                            oG.DrawLine(oPen, e.Bounds.Left, e.Bounds.Height - 1, e.Bounds.Right, e.Bounds.Height - 1)
                            oG.DrawLine(oPen, e.Bounds.Right, e.Bounds.Bottom, e.Bounds.Right, e.Bounds.Top)
                            oG.DrawLine(oPen, e.Bounds.Left, e.Bounds.Top, e.Bounds.Right, e.Bounds.Top)
                        End Using
                    Else
                        ControlPaint.DrawBorder(oG, e.Bounds, oC, 2, ButtonBorderStyle.Outset, oC, 2, ButtonBorderStyle.Outset, oC, 2, ButtonBorderStyle.Outset, oC, 2, ButtonBorderStyle.Outset)
                    End If
                End If
                ' Each element is offset one pixel down and right, drawn, then shifted back so the
                ' layout rectangle is unchanged. A disabled list view draws images greyed against
                ' the back colour.
                If Not oIcon Is Nothing Then
                    If Not imageRect = Rectangle.Empty Then
                        imageRect.Offset(1, 1)
                        If ownerListView.Enabled Then
                            oG.DrawImage(oIcon, imageRect)
                        Else
                            ControlPaint.DrawImageDisabled(oG, oIcon, imageRect.Left, imageRect.Top, oC)
                        End If
                        imageRect.Offset(-1, -1)
                    End If
                End If
                If Not textRect = Rectangle.Empty Then
                    textRect.Offset(1, 1)
                    oG.DrawString(e.Header.Text, oHeaderFont, headForeColor, textRect, oFormat)
                    textRect.Offset(-1, -1)
                End If
                If Not oSortIcon Is Nothing Then
                    If Not sortRect = Rectangle.Empty Then
                        sortRect.Offset(1, 1)
                        If ownerListView.Enabled Then
                            oG.DrawImage(oSortIcon, sortRect)
                        Else
                            ControlPaint.DrawImageDisabled(oG, oSortIcon, sortRect.Left, sortRect.Top, oC)
                        End If
                        sortRect.Offset(-1, -1)
                    End If
                End If
            End Using
        End If
        If e.ColumnIndex = lastVisibleColumnIndex Then 'the column with the largest display index is rendered furthest to the right; fill the space beyond it
            ' Strip width is client width minus the column's right edge; a client 500 wide and a
            ' right edge at 420 give 80. When the columns fill or overflow the client, the width
            ' is zero or negative and nothing is drawn.
            lastVisibleColumnBounds = New Rectangle(e.Bounds.Right, e.Bounds.Top, ownerListView.ClientSize.Width - e.Bounds.Right, e.Bounds.Height)
            If lastVisibleColumnBounds.Width > 0 AndAlso lastVisibleColumnBounds.Height > 0 Then
                If ownerListView.HeadGradientEnabled Then
                    oLGB = CreateGradientBrush(lastVisibleColumnBounds, ownerListView.HeadGradientColor, oC)
                    oG.FillRectangle(oLGB, lastVisibleColumnBounds)
                    oLGB.Dispose()
                    oLGB = Nothing
                    Using oPen As New Pen(oC)
                        oG.DrawLine(oPen, lastVisibleColumnBounds.Left, lastVisibleColumnBounds.Top, lastVisibleColumnBounds.Left, lastVisibleColumnBounds.Height)
                        oG.DrawLine(oPen, lastVisibleColumnBounds.Left, lastVisibleColumnBounds.Height - 1, lastVisibleColumnBounds.Right, lastVisibleColumnBounds.Height - 1)
                        oG.DrawLine(oPen, lastVisibleColumnBounds.Left, lastVisibleColumnBounds.Top, lastVisibleColumnBounds.Right, lastVisibleColumnBounds.Top)
                    End Using
                Else
                    oG.FillRectangle(oBrushHeadBackColor, lastVisibleColumnBounds)
                    ' The right side gets no border, and the left, top and bottom are outset to
                    ' match the columns.
                    ControlPaint.DrawBorder(oG, lastVisibleColumnBounds, oC, 2, ButtonBorderStyle.Outset, oC, 2, ButtonBorderStyle.Outset, oC, 0, ButtonBorderStyle.None, oC, 2, ButtonBorderStyle.Outset)
                End If
            End If
        End If
        ' Only objects created here are disposed; e.Graphics and the original e.Font stay with the
        ' caller.
        If Not oIcon Is Nothing Then
            oIcon.Dispose()
            oIcon = Nothing
        End If
        If Not oSortIcon Is Nothing Then
            oSortIcon.Dispose()
            oSortIcon = Nothing
        End If
        If fontChanged Then
            oHeaderFont.Dispose()
            oHeaderFont = Nothing
        End If
        If Not headForeColor Is Nothing Then
            headForeColor.Dispose()
            headForeColor = Nothing
        End If
        If Not oBrushHeadBackColor Is Nothing Then
            oBrushHeadBackColor.Dispose()
            oBrushHeadBackColor = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Custom handling applies only while attached and in Details view; other views and a detached
    ''' instance get default header behaviour.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If ownerListView IsNot Nothing AndAlso ownerListView.View = View.Details Then
            Dim hDC As IntPtr
            Dim oPaint As PaintStruct
            Dim aRect As NativeRect
            Dim iGraphics As Graphics
            Dim iIndex As Integer
            Dim e As DrawListViewColumnHeaderEventArgs
            Dim rtState As ListViewItemStates
            Dim hitInfo As MouseHitInfo
            Dim mouseIndex As Integer
            Dim isMouseDown As Boolean
            Select Case m.Msg
                Case WM_PAINT
                    If ownerListView.HeadOwnerDraw Then
                        aRect = New NativeRect
                        ' A zero return means there is no update region, so the default procedure
                        ' handles the message. Otherwise BeginPaint and EndPaint bracket the
                        ' custom drawing and validate the region.
                        If GetUpdateRect(m.HWnd, aRect, False) = 0 Then
                            MyBase.WndProc(m)
                        Else
                            oPaint = New PaintStruct
                            hDC = BeginPaint(m.HWnd, oPaint)
                            iGraphics = Graphics.FromHdc(hDC)
                            Using iGraphics
                                For iIndex = 0 To ownerListView.Columns.Count - 1
                                    hitInfo = New MouseHitInfo
                                    ' The cursor is read in list view client coordinates and used
                                    ' for the header hit test, which gives the column index and
                                    ' flags.
                                    hitInfo.Location.X = ownerListView.PointToClient(Control.MousePosition).X
                                    hitInfo.Location.Y = ownerListView.PointToClient(Control.MousePosition).Y
                                    mouseIndex = SendMessage(m.HWnd, HDM_HITTEST, IntPtr.Zero, hitInfo)
                                    ' A column counts as under the mouse only when the hit test
                                    ' returns that same column and the hit is not on a divider, so
                                    ' at most one column per paint can be pressed.
                                    If (hitInfo.Flags = HHT_ONDIVIDER) OrElse _
                                            (mouseIndex <> iIndex) Then
                                        mouseIndex = -1
                                    End If
                                    rtState = ListViewItemStates.Default
                                    ' The pressed look also needs the button held, the list view
                                    ' enabled and the list view not in design mode.
                                    If mouseIndex <> -1 AndAlso mouseDown AndAlso ownerListView.Enabled AndAlso _
                                            Not ownerListView.IsInDesignMode() Then
                                        rtState = rtState Or _
                                            ListViewItemStates.Selected
                                    End If
                                    ' aRect is reused here and overwritten with the current
                                    ' column's rectangle.
                                    SendMessage(m.HWnd, HDM_GETITEMRECT, _
                                        New IntPtr(iIndex), aRect)
                                    e = New DrawListViewColumnHeaderEventArgs( _
                                        iGraphics, aRect.ToRectangle(), _
                                        iIndex, ownerListView.Columns(iIndex), _
                                        rtState, ownerListView.HeadForeColor, _
                                        ownerListView.HeadBackColor, ownerListView.Font)
                                    ' In full owner-draw mode the list view's handler decides
                                    ' through e.DrawDefault whether the built-in renderer also
                                    ' runs.
                                    If ownerListView.OwnerDraw Then
                                        ownerListView.DrawColumnHeaderIfVisible(e)
                                    Else
                                        ' DrawDefault starts True, so the built-in renderer runs
                                        ' unless the handler clears it.
                                        e.DrawDefault = True
                                        If ownerListView.HeadOwnerDraw Then ownerListView.DrawColumnHeaderIfVisible(e)
                                    End If
                                    If e.DrawDefault Then DrawDefaultHeader(e)
                                Next
                            End Using
                            EndPaint(m.HWnd, oPaint)
                        End If
                    Else
                        MyBase.WndProc(m)
                    End If
                Case WM_ERASEBKGND
                    ' With owner drawing, every column and the trailing strip are filled during
                    ' paint, so the erase is skipped and m.Result stays zero.
                    If ownerListView.HeadOwnerDraw Then Return
                    MyBase.WndProc(m)
                Case WM_SETCURSOR
                    ' Returning 1 without calling the default procedure keeps the header from
                    ' setting its resize cursor over dividers when column sizing is disallowed.
                    If Not ownerListView.AllowColumnSizing Then
                        m.Result = New IntPtr(1)
                    Else
                        MyBase.WndProc(m)
                    End If
                    ' With the native filter bar, each cursor message invalidates and erases the
                    ' header together with its child windows.
                    If Not ownerListView.HeadOwnerDraw AndAlso ownerListView.HeadFilterBar Then _
                        RedrawWindow(Handle, 0, 0, RDW_INVALIDATE Or RDW_ERASE Or RDW_ALLCHILDREN)
                Case WM_MOUSEMOVE
                    ' Also resets any cursor the header set on movement while sizing is
                    ' disallowed.
                    If Not ownerListView.AllowColumnSizing AndAlso Cursor.Current IsNot Cursors.Default Then
                        Cursor.Current = Cursors.Default
                    End If
                    MyBase.WndProc(m)
                Case WM_LBUTTONDOWN
                    ' Any label edit ends before the header handles the click.
                    ownerListView.EndEdit()
                    mouseDown = True
                    MyBase.WndProc(m)
                Case WM_LBUTTONUP
                    ' The flag is cleared before the default procedure runs, so any repaint during
                    ' it draws the column released. The list view is invalidated only if a press
                    ' had started on the header.
                    isMouseDown = mouseDown
                    mouseDown = False
                    MyBase.WndProc(m)
                    If isMouseDown Then ownerListView.Invalidate()
                Case Else
                    MyBase.WndProc(m)
            End Select
        Else
            MyBase.WndProc(m)
        End If
    End Sub
    ''' <summary>
    ''' Builds a vertical three-stop blend: startColor lightened 25 percent at top and bottom,
    ''' endColor in the middle, all forced opaque. InterpolationColors replaces the two colours
    ''' passed to the constructor, and the caller disposes the brush.
    ''' </summary>
    Private Function CreateGradientBrush(ByVal bounds As Rectangle, startColor As Color, endColor As Color) As LinearGradientBrush
        Dim aC(3) As Color
        Dim aBrush As LinearGradientBrush
        Dim cb As ColorBlend
        Dim i As Integer
        aC(0) = LightenColor(startColor, 25)
        aC(1) = endColor
        aC(2) = LightenColor(startColor, 25)
        aBrush = New LinearGradientBrush(bounds, startColor, endColor, LinearGradientMode.Vertical)
        With aBrush
            cb = New ColorBlend(3)
            For i = 0 To 2
                ' With three positions the stops fall at 0, 0.5 and 1.
                cb.Positions(i) = (1.0F / (cb.Positions.Length - 1)) * i
                cb.Colors(i) = Color.FromArgb(255, aC(i).R, aC(i).G, aC(i).B)
            Next
            .InterpolationColors = cb
        End With
        Return aBrush
    End Function
    ''' <summary>
    ''' Scales each channel by (100 - percent) / 100 after clamping percent to 1..100, keeping
    ''' alpha; R 200 at 25 percent gives 150.
    ''' </summary>
    Private Function DarkenColor(ByVal color As Color, percent As Integer) As Color
        Dim nRed As Integer
        Dim nGreen As Integer
        Dim nBlue As Integer
        If percent < 1 Then percent = 1 Else If percent > 100 Then percent = 100
        nRed = CInt(Math.Max(color.R * (100 - percent) / 100, 0))
        nGreen = CInt(Math.Max(color.G * (100 - percent) / 100, 0))
        nBlue = CInt(Math.Max(color.B * (100 - percent) / 100, 0))
        Return Drawing.Color.FromArgb(color.A, nRed, nGreen, nBlue)
    End Function
    ''' <summary>
    ''' Moves each channel toward 255 by percent of the remaining gap, with percent clamped to
    ''' 1..100, so 0 still lightens slightly. R 100 at 50 percent gives 100 + 77.5 = 177.5, which
    ''' CInt rounds to 178.
    ''' </summary>
    Private Function LightenColor(ByVal color As Color, percent As Integer) As Color
        Dim nRed As Integer
        Dim nGreen As Integer
        Dim nBlue As Integer
        If percent < 1 Then percent = 1 Else If percent > 100 Then percent = 100
        nRed = CInt(Math.Min(color.R + ((255 - color.R) * percent / 100), 255))
        nGreen = CInt(Math.Min(color.G + ((255 - color.G) * percent / 100), 255))
        nBlue = CInt(Math.Min(color.B + ((255 - color.B) * percent / 100), 255))
        Return Drawing.Color.FromArgb(color.A, nRed, nGreen, nBlue)
    End Function
    ''' <summary>
    ''' Native sort arrows are set only when the native header paints; owner drawing draws its own
    ''' sort icon. Widening the first non-zero-width column by one and shrinking it back forces a
    ''' layout pass before Invalidate(True) repaints the list view and its children.
    ''' </summary>
    Public Sub RefreshHeader()
        If IsHandleValid() Then
            Dim iColumn As Integer = 0
            UpdateFilterBar()
            If Not ownerListView.HeadOwnerDraw Then
                For iColumn = 0 To ownerListView.Columns.Count - 1
                    If iColumn = ownerListView.SortedColumn Then
                        SetSortIcon(iColumn, ownerListView.SortedOrder)
                    Else
                        SetSortIcon(iColumn, SortOrder.None)
                    End If
                Next
            End If
            ' Font.ToHfont creates a GDI font handle for the header, and an lParam of 1 asks the
            ' header to redraw with it.
            SendMessage(Handle, WM_SETFONT, _
                ownerListView.Font.ToHfont, New IntPtr(1))
            For iColumn = 0 To ownerListView.Columns.Count - 1
                If ownerListView.Columns(iColumn).Width > 0 Then
                    ownerListView.Columns(iColumn).Width += 1
                    ownerListView.Columns(iColumn).Width -= 1
                    Exit For
                End If
            Next
            ownerListView.Invalidate(True)
        End If
    End Sub
    ''' <summary>
    ''' True only when a handle is attached and the list view is set; Return Nothing in a Boolean
    ''' function yields False.
    ''' </summary>
    Public Function IsHandleValid() As Boolean
        If Not Handle.Equals(IntPtr.Zero) Then
            Return Not IsNothing(ownerListView)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' The filter bar is wanted only when the native header paints and HeadFilterBar is set. The
    ''' style is changed only when it differs, and then column 0's width is nudged by one and
    ''' restored so the header recomputes its height.
    ''' </summary>
    Private Sub UpdateFilterBar()
        If IsHandleValid() Then
            Dim enabled As Boolean = (Not ownerListView.HeadOwnerDraw) _
                AndAlso ownerListView.HeadFilterBar
            Dim iStyle As Integer = GetWindowLong(Handle, GWL_STYLE)
            If ((iStyle And HDS_FILTERBAR) <> 0) <> enabled Then
                If enabled Then
                    iStyle = iStyle Or HDS_FILTERBAR
                Else
                    iStyle = iStyle And Not HDS_FILTERBAR
                End If
                SetWindowLong(Handle, GWL_STYLE, iStyle)
                Dim oItem As New ListItemInfo
                oItem.Mask = HDI_WIDTH
                ' Only the width of column 0 is read, since the mask is HDI_WIDTH.
                SendMessage(Handle, HDM_GETITEM, IntPtr.Zero, oItem)
                If enabled Then
                    oItem.Width += 1
                Else
                    oItem.Width += -1
                End If
                oItem.Mask = HDI_WIDTH
                SendMessage(Handle, HDM_SETITEM, IntPtr.Zero, oItem)
                If enabled Then
                    oItem.Width += -1
                Else
                    oItem.Width += 1
                End If
                oItem.Mask = HDI_WIDTH
                SendMessage(Handle, HDM_SETITEM, IntPtr.Zero, oItem)
            End If
            ' These two messages run on every refresh, even when the style was unchanged, so an
            ' index of -1 clears filter text in all columns each time RefreshHeader runs.
            SendMessage(Handle, HDM_SETFILTERCHANGETIMEOUT, 0, _
                ownerListView.FilterChangeTimeOut)
            SendMessage(Handle, HDM_CLEARFILTER, -1, 0)
        End If
    End Sub
    ''' <summary>
    ''' Reads only the column's format bits, then leaves exactly one of HDF_SORTUP or HDF_SORTDOWN
    ''' set, or neither for None. It writes back with the same HDI_FORMAT mask, so the other format
    ''' bits and fields are untouched.
    ''' </summary>
    Public Sub SetSortIcon(ByVal column As Integer, order As SortOrder)
        Dim oItem As New ListItemInfo
        oItem.Mask = HDI_FORMAT
        SendMessage(Handle, HDM_GETITEM, _
            New IntPtr(column), oItem)
        Select Case order
            Case SortOrder.Ascending
                If (oItem.Format And HDF_SORTDOWN) > 0 Then oItem.Format = oItem.Format And Not HDF_SORTDOWN
                If (oItem.Format And HDF_SORTUP) = 0 Then oItem.Format = oItem.Format Or HDF_SORTUP
            Case SortOrder.Descending
                If (oItem.Format And HDF_SORTUP) > 0 Then oItem.Format = oItem.Format And Not HDF_SORTUP
                If (oItem.Format And HDF_SORTDOWN) = 0 Then oItem.Format = oItem.Format Or HDF_SORTDOWN
            Case SortOrder.None
                If (oItem.Format And HDF_SORTDOWN) > 0 Then oItem.Format = oItem.Format And Not HDF_SORTDOWN
                If (oItem.Format And HDF_SORTUP) > 0 Then oItem.Format = oItem.Format And Not HDF_SORTUP
        End Select
        SendMessage(Handle, HDM_SETITEM, _
            New IntPtr(column), oItem)
    End Sub
End Class
End Namespace
