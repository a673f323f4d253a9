Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports WindowInterop
Imports OwnerDrawListViewHeader

Namespace Brarevia.NetListView

#Region " NetListView Class "

    <ToolboxBitmap(GetType(NetListView), "NetListView.bmp")> _
    Partial Public Class NetListView

#Region " Events "

        ''' <summary>
        ''' This event occurs when the user clicks the ellipsis button while EditMode is sets to TextButton.
        ''' </summary>
        ''' <param name="sender">Object that sent this event.</param>
        ''' <param name="e">Contains informations about event.</param>
        <Description("This event occurs when the user finish to edit an element and EditMode is sets to TextBox or TextButton.")> _
        Public Event ButtonClick(ByVal sender As Object, ByVal e As EditEventArgs)

        ''' <summary>
        ''' This event occurs when the user presses the right mouse button on a column header.
        ''' </summary>
        ''' <param name="sender">Object that sent this event.</param>
        ''' <param name="iColumn">Index of column under the mouse.</param>
        <Description("This event will be generated every time a column need be sorted. You can specify sort order and column data type.")> _
        Public Event ColumnRightClick(ByVal sender As Object, ByVal iColumn As Integer)

        ''' <summary> 
        ''' This event will be generated every time a column has been sorted.
        ''' </summary>
        ''' <param name="sender">Object that sent this event.</param>
        ''' <param name="e">Contains informations about event.</param>
        <Description("This event will be generated every time a column need be sorted. You can specify sort order and column data type.")> _
        Public Event ColumnSorted(ByVal sender As Object, ByVal e As ColumnSortEventArgs)

        ''' <summary> 
        ''' This event will be generated every time a column need be sorted. You can specify sort order and column data type. 
        ''' </summary>
        ''' <param name="sender">Object that sent this event.</param>
        ''' <param name="e">Contains informations about event.</param>
        <Description("This event will be generated every time a column need be sorted. You can specify sort order and column data type.")> _
        Public Event ColumnSorting(ByVal sender As Object, ByVal e As ColumnSortEventArgs)

        ''' <summary>
        ''' This event occurs when the user finish to edit an element and EditMode is sets to TextBox or TextButton.
        ''' </summary>
        ''' <param name="sender">Object that sent this event.</param>
        ''' <param name="e">Contains informations about event.</param>
        <Description("This event occurs when the user finish to edit an element and EditMode is sets to TextBox or TextButton.")> _
        Public Event EditEnd(ByVal sender As Object, ByVal e As EditEventArgs)

        ''' <summary>
        ''' This event occurs when the user starts to edit an element and EditMode is sets to TextBox or TextButton.
        ''' </summary>
        ''' <param name="sender">Object that sent this event.</param>
        ''' <param name="e">Contains informations about event.</param>
        <Description("This event occurs when the user starts to edit an element and EditMode is sets to TextBox or TextButton.")> _
        Public Event EditStart(ByVal sender As Object, ByVal e As EditEventArgs)

        ''' <summary>
        ''' This event occurs when HeadFilterBar is sets to True and user click on a button filter column.
        ''' </summary>
        ''' <param name="sender">Object that sent this event.</param>
        ''' <param name="iColumn">Index of column that filter button are clicked.</param>
        ''' <param name="bContinue">Specify if user can continue filter editing.</param>
        <Description("This event occurs when HeadFilterBar is sets to True and user click on a button filter column.")> _
        Public Event FilterButtonClick(ByVal sender As Object, ByVal iColumn As Integer, _
                                         ByRef bContinue As Boolean)

        ''' <summary>
        ''' This event occurs when a Column Filter will be changed (use FilterText property to retrive text).
        ''' </summary>
        ''' <param name="sender">Object that sent this event.</param>
        ''' <param name="iColumn">Index of column that filter text is changed.</param>
        <Description("This event occurs when a Column Filter will be changed (use FilterText property to retrive text).")> _
        Public Event FilterChanged(ByVal sender As Object, ByVal iColumn As Integer)

        ''' <summary>This event occurs when a new Item will be added to Items collection.</summary>
        <Description("This event occurs when a new Item will be added to Items collection.")> _
        Public Event ItemAdded(ByVal sender As Object, ByVal iIndex As Integer)

        ''' <summary>This event occurs when an Item will be deleted from Items collection.</summary>
        <Description("This event occurs when an Item will be deleted from Items collection.")> _
        Public Event ItemDeleted(ByVal sender As Object, ByVal iIndex As Integer)

        ''' <summary>This event occurs when all Items will be deleted from collection.</summary>
        <Description("This event occurs when all Items will be deleted from collection.")> _
        Public Event ItemsDeleteAll(ByVal sender As Object)

        ''' <summary>Creates a new NetListView control</summary>
        <DebuggerNonUserCode()> _
        Public Sub New(ByVal container As System.ComponentModel.IContainer)
            ' MyClass.New runs the full initialisation before the control is added to the
            ' container.
            MyClass.New()
            'The control is added to the container.
            If container IsNot Nothing Then
                ' The container then disposes the control along with itself.
                container.Add(Me)
            End If
        End Sub

        ''' <summary>Creates a new NetListView control</summary>
        <DebuggerNonUserCode()> _
        Public Sub New()

            'This call is required by the Component Designer.
            InitializeComponent()

            'Set UseVisualStyles default value
            m_HeadVisualStyles = Application.RenderWithVisualStyles

            'Set default control setting
            MyBase.DoubleBuffered = True
            ' Sorting and label editing are driven by this control. The shadowed properties below
            ' ignore any value set from outside.
            MyBase.LabelEdit = False
            MyBase.Sorting = SortOrder.None
            MyBase.HeaderStyle = ColumnHeaderStyle.Clickable

            ' Creates a new edit TextBox
            m_TextBox = New TextBox()
            m_TextBox.BorderStyle = BorderStyle.None
            ' Multiline lets the box take the row height through Bounds.
            m_TextBox.Multiline = True
            m_TextBox.ScrollBars = ScrollBars.None
            m_TextBox.WordWrap = False
            m_TextBox.Visible = False
            Controls.Add(m_TextBox)

            ' Creates a new ellipsis Button
            m_Button = New Button
            m_Button.Image = SortIcons.ButtonIconProvider.GetEllipsisIcon().ToBitmap()
            m_Button.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
            m_Button.Size = New Size(22, 22)
            m_Button.Visible = False
            Controls.Add(m_Button)

        End Sub

#End Region

        ' Win32 messages used by the control.
        Private Const WM_SETFOCUS As Int32 = &H7
        Private Const WM_NOTIFY As Int32 = &H4E
        Private Const WM_HSCROLL As Int32 = &H114
        Private Const WM_VSCROLL As Int32 = &H115
        Private Const OCM_NOTIFY As Int32 = &H204E
        Private Const LVM_GETITEMPOSITION As Int32 = &H1000 + 16
        Private Const LVM_GETTOPINDEX As Int32 = &H1000 + 39
        Private Const LVM_GETCOUNTPERPAGE As Int32 = (&H1000 + 40)
        Private Const LVM_GETCOLUMNORDERARRAY As Int32 = &H1000 + 59
        Private Const HDM_GETITEMCOUNT As Int32 = &H1200
        Private Const HDM_GETITEMA As Int32 = &H1200 + 3
        Private Const HDM_SETITEMA As Int32 = &H1200 + 4
        Private Const HDM_HITTEST As Int32 = &H1200 + 6
        Private Const HDM_GETITEMW As Int32 = &H1200 + 11
        Private Const HDM_SETITEMW As Int32 = &H1200 + 12
        Private Const HDM_EDITFILTER As Int32 = &H1200 + 23

#Region " Private Members "

#Region " Member Variables "

        ' Member variables contains default values
        <DoNotObfuscate()> Private m_AllowColumnSizing As Boolean = True
        <DoNotObfuscate()> Private m_AllowColumnSorting As Boolean = True
        <DoNotObfuscate()> Private m_AllowColumnSwapping As Boolean = True
        <DoNotObfuscate()> Private m_AlternateBackColor As Color = _
            Color.FromKnownColor(KnownColor.Info)
        <DoNotObfuscate()> Private m_AlternateForeColor As Color = _
            Color.FromKnownColor(KnownColor.InfoText)
        <DoNotObfuscate()> Private m_EditMode As EditModeEnum = EditModeEnum.Disabled
        <DoNotObfuscate()> Private m_FilterDefaultCompare As ListViewFilterCompareType = _
            ListViewFilterCompareType.GreaterEqual
        <DoNotObfuscate()> Private m_FilterIgnoreCase As Boolean = False
        <DoNotObfuscate()> Private m_FilterChangeTimeOut As Int32 = 500
        <DoNotObfuscate()> Private m_HeadBackColor As Color = _
            Color.FromKnownColor(KnownColor.Control)
        <DoNotObfuscate()> Private m_HeadFilterBar As Boolean = False
        <DoNotObfuscate()> Private m_HeadFontStyle As FontStyle = FontStyle.Regular
        <DoNotObfuscate()> Private m_HeadForeColor As Color = _
            Color.FromKnownColor(KnownColor.ControlText)
        <DoNotObfuscate()> Private m_HeadGradientColor As Color = _
            Color.FromKnownColor(KnownColor.ControlLightLight)
        <DoNotObfuscate()> Private m_HeadGradientEnabled As Boolean = False
        <DoNotObfuscate()> Private m_HeadOwnerDraw As Boolean = False
        <DoNotObfuscate()> Private m_HeadVisualStyles As Boolean = True
        <DoNotObfuscate()> Private m_SortedColumn As Int32 = -1
        <DoNotObfuscate()> Private m_SortedOrder As SortOrder = SortOrder.None
        <DoNotObfuscate()> Private m_UseAlternateColors As Boolean = True

        ' Internal control used to show ellipsis button when in EditMode.TextButton
        Private WithEvents m_Button As Button = Nothing

        ' Internal control cached for calculate colors
        Private WithEvents m_ParentForm As Form = Nothing

        ' Internal control used to edit items when EditMode is not Disable
        Private WithEvents m_TextBox As TextBox = Nothing

        'Variable used to prevent reentrancy in function RefreshItemAlternateColor
        Private m_Updating As Boolean = False

        ' Internal variable to keep track of the column number being edited
        Private m_EditColumn As EditEventArgs = Nothing

        'Variable used to prevent reentrancy in function EndEdit
        Private m_EditInProgress As Boolean = False

        ' Filters collection
        Private m_Filters As List(Of NativeMethods.ListViewFilterInfo) = _
            New List(Of NativeMethods.ListViewFilterInfo)

        ' This IList contains all real Items added to control.
        '   If a filter is applied to the control, some items might be hidden.
        '   This list allow to show/hide these items
        '   without having to add or remove from control.
        Private m_AllItems As List(Of ListViewItem) = New List(Of ListViewItem)

        ' Variable used to block Items event raise during filtering.
        Private m_FiltersRefreshing As Boolean = False

        Private m_RecreateHandleStyle As Boolean = False

        ' Variable used to force RecreateHandle operation.
        Private m_RecreateHandle As Boolean = False

        ' Internal class that manages header addons
        Private m_AddOnManager As OwnerDrawHeaderWindow = Nothing

#End Region

        ''' <summary>Returs true if EditMode is enabled.</summary>
        Private Function IsEditEnabled() As Boolean

            ' Condition for edit NetListView items and subitems.
            If View <> View.Details OrElse _
               (m_EditMode <> EditModeEnum.TextBox AndAlso _
                m_EditMode <> EditModeEnum.TextButton) Then
                Return False
            End If
            Return True

        End Function

        ''' <summary>Returs true if EditMode is Standard.</summary>
        Private Function IsEditModeStandard() As Boolean

            ' Condition for edit Standard NetListView items only.
            Return m_EditMode = EditModeEnum.Standard

        End Function

        ''' <summary>Compare filter item with specified filter classifier.</summary>
        Private Function IsFilterCompareTo(ByVal eItem As ListViewItem, _
                                           ByVal eFilter As NativeMethods.ListViewFilterInfo) As Boolean

            ' Contains skips typed comparison and always matches text.
            If eFilter.CompareType = ListViewFilterCompareType.Contains Then
                Return FilterContains(GetSubItemTextValue(eItem, eFilter.ColumnIndex), eFilter.Text)
            End If

            ' Compare values
            Dim iResult As Int32
            ' Both sides are lowercased for every data type, not only String.
            If m_FilterIgnoreCase Then
                iResult = FilterCompare(GetSubItemTextValue(eItem, eFilter.ColumnIndex).ToLower(), _
                                         eFilter.Text.ToLower(), eFilter.DataType)
            Else
                iResult = FilterCompare(GetSubItemTextValue(eItem, eFilter.ColumnIndex), eFilter.Text, _
                                        eFilter.DataType)
            End If

            Select Case eFilter.CompareType
                Case ListViewFilterCompareType.Equal
                    ' iResult compares the cell value with the filter text, so a filter of ">5"
                    ' keeps rows whose value is greater than 5.
                    Return iResult = 0
                Case ListViewFilterCompareType.NotEqual
                    Return iResult <> 0
                Case ListViewFilterCompareType.Greater
                    Return iResult > 0
                Case ListViewFilterCompareType.GreaterEqual
                    Return iResult >= 0
                Case ListViewFilterCompareType.Less
                    Return iResult < 0
                Case ListViewFilterCompareType.LessEqual
                    Return iResult <= 0
                ' An unrecognised compare type falls back to equality.
                Case Else
                    Return iResult = 0
            End Select

        End Function

        ''' <summary>Returns true if s1 contains s2.</summary>
        <Browsable(False)> _
        <Description("Compare two strings and return a -/=/+ result.")> _
        <Category("NetListView")> _
        Public Function FilterContains(ByVal s1 As String, ByVal s2 As String) As Boolean
            ' When case is ignored, both strings are lowercased before the search.
            If m_FilterIgnoreCase Then
                Return s1.ToLower().Contains(s2.ToLower())
            End If
            Return s1.Contains(s2)
        End Function

        ''' <summary>Compares two values using the specified data type.</summary>
        <Category("NetListView")> _
        <Browsable(False)> _
        <Description("Compare two strings and return a -/=/+ result.")> _
        Public Function FilterCompare(ByVal s1 As String, ByVal s2 As String, _
                                        ByVal eType As ListViewFilterDataType) As Int32

            Dim d1, d2 As DateTime
            Dim f1 As Single = Single.MaxValue
            Dim f2 As Single = Single.MaxValue

            d1 = DateTime.MaxValue : d2 = DateTime.MaxValue

            ' Compare values
            Select Case eType
                Case ListViewFilterDataType.String
                    Return s1.CompareTo(s2)
                Case ListViewFilterDataType.Number
                    Try
                        ' Text that does not parse becomes Single.MaxValue, so it counts as larger
                        ' than any number. Two unparsable values compare equal, so "abc" against
                        ' "5" gives a positive result.
                        f1 = Single.Parse(s1)
                    Catch
                        f1 = Single.MaxValue
                    End Try
                    Try
                        f2 = Single.Parse(s2)
                    Catch
                        f2 = Single.MaxValue
                    End Try
                    Return f1.CompareTo(f2)
                Case ListViewFilterDataType.Date
                    Try
                        ' Unparsable dates become DateTime.MaxValue, in the same way as numbers
                        ' above.
                        d1 = DateTime.Parse(s1)
                    Catch
                        d1 = DateTime.MaxValue
                    End Try
                    Try
                        d2 = DateTime.Parse(s2)
                    Catch
                        d2 = DateTime.MaxValue
                    End Try
                    Return DateTime.Compare(d1, d2)
                ' Returning 0 means an unknown type passes Equal, GreaterEqual and LessEqual
                ' filters and fails NotEqual, Greater and Less.
                Case Else ' Unknown or undefined column data type
                    Return 0
            End Select

        End Function

        ''' <summary>Gets the column display order of the NetListView Control.</summary>
        Private Function GetColumnOrder() As Int32()

            ' Allocates memory necessary to return column Order.
            Dim pnIntArray As IntPtr = Marshal.AllocHGlobal( _
                Marshal.SizeOf(GetType(Int32)) * Me.Columns.Count)

            ' Gets columns order information.
            Dim nIsOk As IntPtr = _
                NativeMethods.SendMessage(Handle, LVM_GETCOLUMNORDERARRAY, New IntPtr(Me.Columns.Count), _
                            pnIntArray)

            ' If nIsOk is non zero then we can proceed with reading
            ' of column display order information returned by ListView.
            If nIsOk.ToInt32() = 0 Then  ' For some reasons (rarely encountered) LVM_GETCOLUMNORDERARRAY did not go through.
                ' A failed call returns Nothing, and the unmanaged buffer is freed on both paths.
                Marshal.FreeHGlobal(pnIntArray) ' Free memory.
                Return Nothing
            End If

            Dim Cols(Me.Columns.Count - 1) As Int32

            ' Copy the order information to the array.
            Marshal.Copy(pnIntArray, Cols, 0, Me.Columns.Count)

            Marshal.FreeHGlobal(pnIntArray) ' Free memory.

            Return Cols

        End Function

        ''' <summary>Gets the index of the topmost visible item.</summary>
        <Description("Gets the index of the topmost visible item when View property is sets to Details or Report value.")> _
        Public Function GetFirstVisibleItem() As Int32
            Return NativeMethods.SendMessage(Handle, LVM_GETTOPINDEX, IntPtr.Zero, IntPtr.Zero).ToInt32()
        End Function

        ''' <summary>Returns the column header rectangle area.</summary>
        <Description("This method returns the column header Rectangle area.")> _
        Public Function GetHeadedRect(ByVal iColumnIndex As Int32) As Rectangle
            ' Without a header handle, an empty rectangle is returned.
            If Not m_AddOnManager Is Nothing AndAlso m_AddOnManager.IsHandleValid() Then
                Return m_AddOnManager.GetItemRectangle(iColumnIndex)
            End If
            Return Rectangle.Empty
        End Function

        ''' <summary>Gets the position of specified item index.</summary>
        <Description("Gets the position of specified item index..")> _
        Public Function GetItemPosition(ByVal iIndex As Int32) As Point
            Dim pPos As Point = New Point()
            NativeMethods.SendMessage(Handle, LVM_GETITEMPOSITION, New IntPtr(iIndex), pPos)
            Return pPos
        End Function

        ''' <summary>Return Index of column at location x,y in ListView control.</summary>
        ''' <returns>Index of column or -1 if no column was found.</returns>
        Private Function GetItemAtColumn(ByVal x As Int32, ByVal y As Int32, _
                                         ByRef eItem As ListViewItem) As Int32

            eItem = GetItemAt(x, y)
            If Not eItem Is Nothing Then
                Dim eRect As Rectangle
                Dim ColsOrder() As Int32 = GetColumnOrder()
                Dim iX As Int32 = 0
                eRect = eItem.GetBounds(ItemBoundsPortion.Entire)
                ' The item's left edge already reflects horizontal scrolling, so x is measured
                ' from it and not from 0.
                iX = eRect.Left
                Dim eCol As ColumnHeader
                ' Columns are walked in display order, because the user can reorder them. The
                ' returned value is the column's logical Index, not its display position.
                For bi As Int32 = 0 To ColsOrder.Length - 1
                    eCol = Columns(ColsOrder(bi))
                    If x < iX + eCol.Width Then Return eCol.Index
                    iX += eCol.Width
                Next
            End If
            Return -1

        End Function

        ''' <summary>Gets the bounds of text in the specified List View subitem.</summary>
        ''' <param name="eItem">Item that contains the SubItem checked.</param>
        ''' <param name="iSubItemIndex">Index of subitem to check edit rectangle bounds.</param>
        ''' <returns>Rectangle that quides the text box boundaries.</returns>
        Private Function GetSubItemTextRect(ByVal eItem As ListViewItem, _
                                            ByVal iSubItemIndex As Int32) As Rectangle

            Dim iXmargin As Int32   ' X border offset of column text
            Dim iX As Int32         ' Item start
            Dim bi As Int32 = 0     ' Column cache
            Dim eCol As ColumnHeader    ' Variable used to access column object

            Dim ColsOrder() As Int32 = GetColumnOrder()

            Dim eRect As Rectangle = Rectangle.Empty

            ' Check if subitem index is out of range.
            If iSubItemIndex >= ColsOrder.Length Then
                ' The range is checked against the display-order array before the null item check.
                Throw New IndexOutOfRangeException(StringDecoder.Decode("aQBTAHUAYgBJAHQAZQBtACAA") _
                    & iSubItemIndex & StringDecoder.Decode("IABvAHUAdAAgAG8AZgAgAHIAYQBuAGcAZQA="))
            End If

            If eItem Is Nothing Then
                Throw New ArgumentNullException(StringDecoder.Decode("bwBJAHQAZQBtAA=="))
            End If

            ' Gets item bounds
            eRect = eItem.GetBounds(ItemBoundsPortion.Entire)

            ' Label Left property contains the X offset of text.
            iXmargin = 0
            iX = 0

            ' Check if subitem index is first column of control.
            If iSubItemIndex = 0 Then
                ' Column 0 also holds the icon and indent, so the gap between the column width and
                ' the label width is skipped. With a column width of 120 and a label width of 100,
                ' the text box starts 20 pixels in.
                iXmargin = Columns(0).Width - eItem.GetBounds(ItemBoundsPortion.Label).Width
            End If

            ' Calculates X edit rectangle offset.
            iX = eRect.Left

            ' Gets X edit rectangle.
            For bi = 0 To ColsOrder.Length - 1
                ' Cache the column header object.
                eCol = Columns.Item(ColsOrder(bi))

                ' Test if eCol is the correct column.
                If eCol.Index = iSubItemIndex Then Exit For

                ' Get increment margin.
                iX += eCol.Width
            Next

            eRect = _
                New Rectangle(iX + iXmargin, _
                              eRect.Top, _
                              Columns(ColsOrder(bi)).Width - iXmargin, _
                              eRect.Height)

            Return eRect

        End Function

        ''' <summary>Gets the number of items that can fit vertically in the visible area of
        ''' a NetListView when in Details.</summary>
        ''' <returns>Number of visible elements.</returns>
        <Description("Gets the number of items that can fit vertically in the visible area of control when View property is sets to Details or Report value. Only fully visible items are counted.")> _
        Public Function GetVisibleItems() As Int32
            Return NativeMethods.SendMessage(Handle, LVM_GETCOUNTPERPAGE, IntPtr.Zero, IntPtr.Zero).ToInt32()
        End Function

        ''' <summary>Returs true if the control is in design mode.</summary>
        Friend Function IsInDesignMode() As Boolean
            Return Me.DesignMode
        End Function

        ''' <summary>Get text value of specified subitem, if any.</summary>
        Friend Function GetSubItemTextValue(ByVal eItem As ListViewItem, ByVal iColumn As Int32) As String

            ' Check if param are correct.
            If eItem Is Nothing Then Return ""

            ' First column is always item.
            If iColumn = 0 Then Return eItem.Text

            ' Check if subitem is instanced
            If iColumn >= eItem.SubItems.Count OrElse eItem.SubItems.Item(iColumn) Is Nothing Then
                ' Subitems contains null String, so return empty value
                Return ""
            End If
            ' elsewhere return subitem value.
            Return eItem.SubItems.Item(iColumn).Text

        End Function

        ''' <summary>Disables header visual styles when the application does not use them.</summary>
        ''' <returns>True if a re-enable of themed column header is necessary</returns>
        Private Function SetWindowsTheme(ByVal e As Boolean) As Boolean

            ' If application relay on visual styles, then do nothing.
            If Application.RenderWithVisualStyles = True Then Return False
            ' If property was enabled
            If m_HeadVisualStyles = True Then
                ' Disable visual styles forcely.
                m_HeadVisualStyles = False
                ' Force style reapplication when Handle is created.
                Return True
            End If

        End Function

#End Region

#Region " Public Members "

#Region " ListView Overriden Methods "

        ''' <summary>
        ''' Adds one item to the control.
        ''' </summary>
        <Description("This method provides an easy and fast way to add new items to control maintaining correct alternate rows colors when View control property is sets to Details.")> _
        Public Overloads Sub Add(ByVal oNewRow As NewRow)
            Add(oNewRow, -1)
        End Sub

        ''' <summary>Adds one item to the control</summary>
        ''' <param name="oNewRow">The string display for the new item</param>
        ''' <param name="iImageIndex">The zero-based index to add an image</param>
        <Description("This method provides an easy and fast way to add new items to control maintaining correct alternate rows colors when View control property is sets to Details.")> _
        Public Overloads Sub Add(ByVal oNewRow As NewRow, ByVal iImageIndex As Integer)

            'Construct the list view item with the appropriate data
            Dim eNewItem As New ListViewItem()
            ' Parity is taken from the count before the add, which equals the new row's index.
            ' With 3 rows the new row lands at index 3 and gets the alternate colours. With the
            ' filter bar on, this count covers visible rows only.
            Dim bInvertColor As Boolean = (Not (Items.Count Mod 2) = 0)

            ' Set ImageIndex of new item.
            eNewItem.ImageIndex = iImageIndex
            'The row contains the item text
            If oNewRow.Values.Count > 0 Then
                eNewItem.Text = oNewRow.Values(0)
            Else
                eNewItem.Text = ""
            End If
            'Add the subitems for the different columns
            For iCol As Integer = 1 To Columns.Count - 1
                If iCol <= oNewRow.Values.Count - 1 Then
                    eNewItem.SubItems.Add(oNewRow.Values(iCol))
                Else
                    eNewItem.SubItems.Add("")
                End If
            Next
            'Set the background color
            If oNewRow.BackColor <> Color.Empty Then
                eNewItem.BackColor = oNewRow.BackColor
            Else
                If m_UseAlternateColors AndAlso bInvertColor Then
                    eNewItem.BackColor = m_AlternateBackColor
                Else
                    eNewItem.BackColor = BackColor
                End If
            End If
            'Set the foreground color
            If oNewRow.ForeColor <> Color.Empty Then
                eNewItem.ForeColor = oNewRow.ForeColor
            Else
                If m_UseAlternateColors AndAlso bInvertColor Then
                    eNewItem.ForeColor = m_AlternateForeColor
                Else
                    eNewItem.ForeColor = ForeColor
                End If
            End If
            'Verify if the image index is defined
            If oNewRow.ImageIndex <> -1 Then
                eNewItem.ImageIndex = oNewRow.ImageIndex
            End If
            'Verify if image name is speficied
            If oNewRow.ImageKey <> "" Then
                eNewItem.ImageKey = oNewRow.ImageKey
            End If
            'Verify the ToolTip
            If oNewRow.ToolTipText <> "" Then
                eNewItem.ToolTipText = oNewRow.ToolTipText
            End If

            ' Add the item to ListView control.
            MyBase.Items.Add(eNewItem)

            ' Refresh alternate colors.
            If Not m_Updating AndAlso Not MyBase.ListViewItemSorter Is Nothing _
               AndAlso m_SortedColumn <> -1 AndAlso m_SortedOrder <> _
               SortOrder.None Then AlternateColorsRefresh()
        End Sub

        ''' <summary>Add items with values to a particular column.</summary>
        ''' <param name="oNewRow">Items to add in the list</param>
        <Description("Adds an array of NewRow objects items to the control.")> _
        Public Overloads Sub AddRange(ByVal oNewRow() As NewRow)
            AddRange(oNewRow, -1)
        End Sub

        ''' <summary>Add items with values to a particular column.</summary>
        ''' <param name="oNewRow">Items to add in the list</param>
        ''' <param name="iImageIndex">Index of image to use in the subitem</param>
        <Description("Adds an array of NewRow objects items to the control.")> _
        Public Overloads Sub AddRange(ByVal oNewRow() As NewRow, _
                                      ByVal iImageIndex As Integer)

            Dim i As Integer = 0
            Dim iRows As Integer = oNewRow.Length - 1

            BeginUpdate()

            For i = 0 To iRows
                ' m_Updating is True for every row but the last, so the recolour runs at most
                ' once. With 3 rows it is True, True, False. An empty array skips the loop and
                ' leaves the flag unchanged.
                m_Updating = (Not i = iRows)
                Add(oNewRow(i), iImageIndex)
            Next

            EndUpdate()

        End Sub

#End Region

        ''' <summary>
        ''' This method update Items.BackColor and Items.ForeColor properties to
        ''' assign correct colors when ListView control 
        ''' View property is sets to Details.
        ''' </summary>
        Public Sub AlternateColorsRefresh()

            Dim i, j As Int32, _
                eBackColor, eForeColor As Color

            Dim iCount As Int32 = Items.Count, _
                iSub As Int32 = 0

            If View <> View.Details Then Exit Sub

            BeginUpdate()

            ' Odd indexes get the alternate colours, and even ones always get the control's own
            ' colours. Colours set per row are replaced.
            For i = 0 To iCount - 1
                If Not (i Mod 2) = 0 Then
                    If UseAlternateColors Then ' Affected by property
                        eBackColor = m_AlternateBackColor
                        eForeColor = m_AlternateForeColor
                    Else
                        eBackColor = BackColor
                        eForeColor = ForeColor
                    End If
                Else ' Nothing change.
                    eBackColor = BackColor
                    eForeColor = ForeColor
                End If

                Items(i).BackColor = eBackColor
                Items(i).ForeColor = eForeColor

                ' When UseItemStyleForSubItems is True the item colours already cover the
                ' subitems. Otherwise each subitem must be coloured on its own.
                If Not Items(i).UseItemStyleForSubItems Then
                    iSub = Items(i).SubItems.Count - 1
                    For j = 0 To iSub
                        Items(i).SubItems(j).BackColor = eBackColor
                        Items(i).SubItems(j).ForeColor = eForeColor
                    Next
                End If
            Next

            EndUpdate()

        End Sub

        ''' <summary>Places an item in edit mode for label editing.</summary>
        ''' <param name="oItem">The item to edit.</param>
        ''' <param name="iSubItemIndex">Index of column of subitem.</param>
        <Description("Places specified item or subitem in edit mode.")> _
        Public Sub BeginEdit(ByVal oItem As ListViewItem, ByVal iSubItemIndex As Int32)
            Try
                EditReset(oItem, iSubItemIndex)
            Catch eAny As Exception
                Throw eAny
            End Try
        End Sub

        ''' <summary>Places an item in edit mode for label editing.</summary>
        ''' <param name="eItem">The item to edit.</param>
        ''' <param name="iSubItemIndex">Index of column of subitem.</param>
        Private Sub EditReset(ByVal eItem As ListViewItem, _
                              ByVal iSubItemIndex As Int32)

            ' Close other editing
            EndEdit()

            ' Check if editing is enabled
            If Not IsEditEnabled() OrElse eItem Is Nothing Then
                ' Native label editing is used only for column 0 in Standard mode. LabelEdit is
                ' switched off again in AfterLabelEdit.
                If IsEditModeStandard() AndAlso Not eItem Is Nothing _
                   AndAlso iSubItemIndex = 0 Then ' Use standard edit if no edit is enabled. 
                    MyBase.LabelEdit = True
                    eItem.BeginEdit()
                End If
                Exit Sub
            End If

            ' Check if column index is correct
            If iSubItemIndex < 0 OrElse iSubItemIndex > Columns.Count - 1 Then Exit Sub
            eItem.EnsureVisible()

            'Get the text for edition
            Dim ActualEditMode As EditModeEnum, _
                tP, tPW As Point, _
                ePloc As Rectangle, _
                cloc As Point

            Dim sText As String = eItem.SubItems(iSubItemIndex).Text

            ' Inform user that an edit will be start...
            m_EditColumn = _
                   New EditEventArgs(eItem, eItem.SubItems(iSubItemIndex), _
                                     iSubItemIndex, sText)
            ' An EditStart handler can veto the edit by setting CancelEdit. The arguments are then
            ' disposed and nothing is shown.
            RaiseEvent EditStart(Me, m_EditColumn)
            If m_EditColumn.CancelEdit = True Then
                m_EditColumn.Dispose()
                m_EditColumn = Nothing
                Exit Sub
            End If

            If View = View.Details Then
                ' Set ActualEdit mode as EditMode
                ActualEditMode = m_EditMode
            Else
                ' Force ActualEdit mode to EditMode for standard edit.
                If m_EditMode = EditModeEnum.Disabled Then
                    ActualEditMode = EditModeEnum.Disabled
                Else
                    ActualEditMode = EditModeEnum.Standard
                End If
            End If

            ' Start real editing
            Select Case ActualEditMode

                Case EditModeEnum.Disabled
                    Exit Sub

                Case EditModeEnum.Standard

                    If iSubItemIndex <> 0 Then Exit Sub

                    ' Use standard edit.
                    MyBase.LabelEdit = True
                    eItem.BeginEdit()

                Case EditModeEnum.TextBox

                    ' Prepare edit textbox
                    m_TextBox.TextAlign = Columns(iSubItemIndex).TextAlign
                    m_TextBox.BackColor = eItem.BackColor
                    m_TextBox.ForeColor = eItem.ForeColor

                Case EditModeEnum.TextButton

                    ' Prepare edit textbox
                    m_TextBox.TextAlign = Columns(iSubItemIndex).TextAlign
                    m_TextBox.BackColor = eItem.BackColor
                    m_TextBox.ForeColor = eItem.ForeColor

            End Select

            ' Gets edit rect bound
            ePloc = GetSubItemTextRect(eItem, iSubItemIndex)

            ' The box is clipped to the visible client area on both sides when the cell is partly
            ' scrolled out of view.
            If ePloc.X < 0 Then
                ePloc.Width += ePloc.X : ePloc.X = 0
            End If

            If (ePloc.X + ePloc.Width) > ClientSize.Width Then
                ePloc.Width = ClientSize.Width - ePloc.Left
            End If

            ePloc.X += 2 'Fixed margin
            ePloc.Height -= 1 'Fixed margin
            ePloc.Y += 2 'Fixed margin

            ' The rectangle is first moved into the parent's coordinates and then into those of
            ' the text box's parent, using the two screen origins. This requires the control to
            ' have a Parent.
            ePloc.Offset(Left, Top)

            tP = New Point(0, 0)

            ' Gets left-top screen points
            cloc = Parent.PointToScreen(tP)

            ' Gets left-top parent screen points
            tPW = m_TextBox.Parent.PointToScreen(tP)

            ' Translate coordinates.
            ePloc.Offset(cloc.X - tPW.X, cloc.Y - tPW.Y)

            ' The ellipsis button is shown only if at least 2 pixels of text remain beside it.
            ' With the 22-pixel button, a 30-pixel cell leaves 8 pixels of text. Narrower cells
            ' fall back to the text box alone.
            If ActualEditMode = EditModeEnum.TextButton AndAlso _
               ePloc.Width > m_Button.Width + 2 Then

                ' Fix width and position
                ePloc.Width -= m_Button.Width
                m_Button.Height = ePloc.Height
                m_Button.Location = New Point(ePloc.Right, ePloc.Top)
                m_Button.Visible = True

            End If

            ' Set edit bound and show current text
            m_TextBox.Text = sText
            m_TextBox.Bounds = ePloc

            ' Enable edit control
            m_TextBox.Visible = True
            m_TextBox.BringToFront()
            m_TextBox.Focus()

        End Sub

        ''' <summary>Terminates the label editing in progress, saving the text.</summary>
        <Description("Terminate user editing of current NetListView Item or SubItem.")> _
        Public Sub EndEdit()
            EndEdit(True)
        End Sub

        ''' <summary>Cancels the label editing in progress for current edit mode.</summary>
        ''' <param name="SaveText">Save editing text before terminations.</param>
        ''' <remarks>Note that ENTER and ESC key have the same affect as 
        ''' this method call except that if SaveText is sets to True 
        ''' calling thic method, the new string is always accepted by the control.</remarks>
        <Description("Terminate user editing of current NetListView Item or SubItem.")> _
        Public Sub EndEdit(ByVal SaveText As Boolean)

            ' Hiding the text box below fires TextBox_Leave, which calls EndEdit again. This flag
            ' makes that nested call return at once.
            If m_EditInProgress Then Exit Sub
            m_EditInProgress = True

            Dim bTextChange As Boolean = False

            ' Operations for edit.
            If IsEditEnabled() Then

                ' Close edit operation
                If Not m_EditColumn Is Nothing Then

                    ' If edit is still visible.
                    If Not m_TextBox Is Nothing AndAlso m_TextBox.Visible Then

                        ' Update filed information
                        m_EditColumn.CancelEdit = (Not SaveText)
                        m_EditColumn.Text = m_TextBox.Text
                        ' An EditEnd handler can still reject the text by setting CancelEdit, even
                        ' when SaveText is True. The subitem is changed only if CancelEdit stays
                        ' False.
                        RaiseEvent EditEnd(Me, m_EditColumn)

                        ' Set text if necessary
                        If Not m_EditColumn.CancelEdit Then
                            ' The flag is set whenever text is accepted, even if it did not
                            ' change, so the filters are applied again below.
                            bTextChange = True
                            ' Update the item.
                            m_EditColumn.SubItem.Text = m_EditColumn.Text
                        End If

                    End If
                    m_EditColumn.Dispose()
                    m_EditColumn = Nothing

                End If

            ElseIf MyBase.LabelEdit Then ' Close default edit operation if necessary.

                ' This branch is reached only when inline editing is off and a native label edit
                ' was started.
                bTextChange = MyBase.LabelEdit
                MyBase.LabelEdit = False

            End If

            Dim bInvalidate As Boolean = False

            If Not m_Button Is Nothing Then ' Hide Edit button if necessary.
                If m_Button.Visible Then
                    m_Button.Visible = False
                End If
                bInvalidate = True
            End If

            If Not m_TextBox Is Nothing Then  ' Hide Edit textbox if necessary.
                If m_TextBox.Visible Then
                    m_TextBox.Visible = False
                End If
                bInvalidate = True
            End If

            ' Force invalidate if necesary
            If bInvalidate Then Invalidate()

            ' Retrieve items and configure parameter if text change.
            If bTextChange Then
                ' Is a filter bar active ?
                FilterBarApplyFilter()
            End If

            m_EditInProgress = False

        End Sub

        ''' <summary>
        ''' Replaces the filter of specified column with the text of the filter bar.
        ''' </summary>
        ''' <param name="iColumn">Index of column to update filter.</param>
        Private Sub FiltersApply(ByVal iColumn As Int32)

            Dim F As NativeMethods.ListViewFilterInfo

            ' Remove filter if present.
            For Each F In m_Filters
                If F.ColumnIndex = iColumn Then
                    ' remove filter
                    m_Filters.Remove(F)
                    Exit For
                End If
            Next

            Dim sValue As String = Me.FilterText(iColumn).Trim()

            ' Add filter if not empty.
            If sValue.Length > 0 Then

                ' Creates and add new column filter.
                F = New NativeMethods.ListViewFilterInfo : F.ColumnIndex = iColumn : F.Text = sValue
                ' Text with no operator prefix uses FilterDefaultCompare, GreaterEqual by default,
                ' against the whole trimmed text.
                F.CompareType = m_FilterDefaultCompare : F.DataType = Me.FilterDataType(iColumn)

                ' Set filter compare type
                Select Case sValue.Chars(0)

                    Case "="c
                        F.Text = sValue.Remove(0, 1)
                        F.CompareType = ListViewFilterCompareType.Equal
                    Case "!"c
                        F.CompareType = ListViewFilterCompareType.NotEqual
                        F.Text = sValue.Remove(0, 1)
                    Case ">"c
                        ' ">=" and "<=" are tested before the one-character forms, so ">=3" is not
                        ' read as Greater with text "=3".
                        If sValue.Length > 1 AndAlso sValue.Chars(1) = "="c Then
                            F.CompareType = ListViewFilterCompareType.GreaterEqual
                            F.Text = sValue.Remove(0, 2)
                        Else
                            F.CompareType = ListViewFilterCompareType.Greater
                            F.Text = sValue.Remove(0, 1)
                        End If
                    Case "<"c
                        If sValue.Length > 1 AndAlso sValue.Chars(1) = "="c Then
                            F.CompareType = ListViewFilterCompareType.LessEqual
                            F.Text = sValue.Remove(0, 2)
                        Else
                            F.CompareType = ListViewFilterCompareType.Less
                            F.Text = sValue.Remove(0, 1)
                        End If
                    Case "*"c
                        F.CompareType = ListViewFilterCompareType.Contains
                        F.Text = sValue.Remove(0, 1)
                End Select

                m_Filters.Add(F)

            End If

        End Sub

        ''' <summary>
        ''' Remove old list content and refreshes the control content
        ''' using active filters.
        ''' </summary>
        Private Sub FilterBarApplyFilter()

            If m_HeadFilterBar Then

                ' Check if controls is locked
                If m_FiltersRefreshing Then
                    Exit Sub
                End If

                If VirtualMode Then Exit Sub

                Dim iCnt As Int32 = 0

                BeginUpdate()

                ' Remove all items.
                m_FiltersRefreshing = True : Items.Clear()

                ' Apply filters if re-insert items
                If m_Filters.Count > 0 Then
                    ' Add only filtered items.
                    Dim I As ListViewItem, F As NativeMethods.ListViewFilterInfo
                    ' A row is shown only if it passes every filter, so filters on different
                    ' columns combine as AND. The same ListViewItem instances are added back to
                    ' Items, not copies.
                    For iCnt = 0 To m_AllItems.Count - 1
                        ' Is this a item filter ?
                        Dim bAdd As Boolean = True
                        I = m_AllItems(iCnt)
                        For Each F In m_Filters
                            ' Check if compare is same as filter.
                            If Not IsFilterCompareTo(I, F) Then
                                bAdd = False : Exit For
                            End If
                        Next
                        If bAdd Then
                            Items.Add(I)
                        End If
                    Next
                    ' Or add all Items.
                Else
                    For iCnt = 0 To m_AllItems.Count - 1
                        Items.Add(m_AllItems(iCnt))
                    Next
                End If

                ' Un-lock controls
                m_FiltersRefreshing = False

                ' Re-adding rows loses the previous order, so the current sort column is applied
                ' again. That also refreshes the alternate row colours.
                If Items.Count > 0 AndAlso m_SortedColumn <> -1 Then
                    SortColumn(SortedColumn)
                End If

                EndUpdate()

            End If

        End Sub

        ''' <summary>Moves the input focus to the edit box of the filter bar.</summary>
        <Description("Moves the input focus to the edit box of the filter bar. HeadFilterBar property must sets to True.")> _
        Public Sub FilterEdit(ByVal iColumn As Int32)
            If Not m_AddOnManager Is Nothing AndAlso m_HeadFilterBar Then
                NativeMethods.SendMessage(m_AddOnManager.Handle, HDM_EDITFILTER, iColumn, 0)
            End If
        End Sub

        ''' <summary>Applies header style changes and refreshes the header.</summary>
        Private Sub SetFilterBarEnable()
            ' Without a header handle nothing happens, and m_RecreateHandle stays set until
            ' OnHandleCreated calls this method.
            If Not m_AddOnManager Is Nothing AndAlso m_AddOnManager.IsHandleValid() Then
                ' m_RecreateHandle is cleared before RecreateHandle, so the SetFilterBarEnable
                ' call from the new OnHandleCreated does not recreate it again.
                If m_RecreateHandle Then
                    m_RecreateHandle = False
                    If m_HeadVisualStyles Then
                        ' The header is hidden before the handle is rebuilt.
                        If NativeMethods.IsWindowVisible(m_AddOnManager.Handle) Then
                            NativeMethods.ShowWindow(m_AddOnManager.Handle, 0)
                        End If
                        RecreateHandle()
                    Else
                        ' Empty theme names turn visual styles off for the header window only.
                        NativeMethods.SetWindowTheme(m_AddOnManager.Handle, "", "")
                    End If
                End If
                m_AddOnManager.RefreshHeader()
            End If
        End Sub

#End Region

#Region " Public Members (Interface) "

        ''' <summary>
        ''' Gets a readonly collection of all items included filtered and non filtered elements.
        ''' </summary>
        <Description("Gets a readonly collection of all items included filtered and non filtered elements.")> _
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property AllItems() As System.Collections.ObjectModel.ReadOnlyCollection(Of ListViewItem)
            Get
                ' This includes rows hidden by filters, but it is filled only while the filter bar
                ' is on.
                Return m_AllItems.AsReadOnly()
            End Get
        End Property

        ''' <summary>
        ''' Enable/Disable columns sizing by the user.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Enable/Disable columns sizing by the user.")> _
        <Browsable(True)> _
        <DefaultValue(True)> _
        Public Property AllowColumnSizing() As Boolean
            Get
                Return m_AllowColumnSizing
            End Get
            Set(ByVal Value As Boolean)
                m_AllowColumnSizing = Value
            End Set
        End Property

        ''' <summary>
        ''' Enable/Disable automatic sort of columns items when user click on a column header.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Enable/Disable automatic sort of columns items when user click on a column header.")> _
        <Browsable(True)> _
        <DefaultValue(True)> _
        Public Property AllowColumnSorting() As Boolean
            Get
                Return m_AllowColumnSorting
            End Get
            Set(ByVal Value As Boolean)
                If m_AllowColumnSorting = Value Then Exit Property
                m_AllowColumnSorting = Value
                ' Changing this setting always drops the current sort state, its comparer and
                ' every header sort arrow.
                m_SortedColumn = -1 : m_SortedOrder = SortOrder.None
                ' Remove comparer object.
                MyBase.ListViewItemSorter = Nothing
                ' Refresh header state (if necessary).
                If m_HeadOwnerDraw Then
                    Invalidate(True)
                ElseIf Not m_AddOnManager Is Nothing Then
                    For iC As Integer = 0 To Columns.Count - 1
                        m_AddOnManager.SetSortIcon(iC, SortOrder.None)
                    Next
                End If
            End Set
        End Property

        ''' <summary>
        ''' Enable/Disable columns swapping when user press right mouse button on a column header.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Enable/Disable columns swapping when user press right mouse button on a column header.")> _
        <Browsable(True)> _
        <DefaultValue(True)> _
        Public Property AllowColumnSwapping() As Boolean
            Get
                Return m_AllowColumnSwapping
            End Get
            Set(ByVal Value As Boolean)
                m_AllowColumnSwapping = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets/Sets alternate row background color.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Gets/Sets alternate row background color.")> _
        <Browsable(True)> _
        <DefaultValue(GetType(Color), "Info")> _
        Public Property AlternateBackColor() As Color
            Get
                Return m_AlternateBackColor
            End Get
            Set(ByVal Value As Color)
                If m_AlternateBackColor = Value Then Exit Property
                m_AlternateBackColor = Value
                AlternateColorsRefresh()
            End Set
        End Property

        ''' <summary>
        ''' Gets/Sets alternate row foreground color.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Gets/Sets alternate row foreground color.")> _
        <Browsable(True)> _
        <DefaultValue(GetType(Color), "InfoText")> _
        Public Property AlternateForeColor() As Color
            Get
                Return m_AlternateForeColor
            End Get
            Set(ByVal Value As Color)
                If m_AlternateForeColor = Value Then Exit Property
                m_AlternateForeColor = Value
                AlternateColorsRefresh()
            End Set
        End Property

        ''' <summary>
        ''' Gets if HeadFilterBar can be enabled.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Gets if HeadFilterBar can be enabled.")> _
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property CanEnableFilterBar() As Boolean
            Get
                If m_HeadOwnerDraw Then Return False
                If m_HeadVisualStyles = True Then Return True
                ' If visual styles is sets to off then column header image key and image index
                ' property must be empty
                For iC As Integer = 0 To Columns.Count - 1
                    ' AndAlso binds tighter than OrElse, so a column blocks the filter bar if it
                    ' has a non-empty ImageKey or an ImageIndex of 0 or more. This applies only
                    ' without visual styles.
                    If Not IsNothing(Columns(iC).ImageKey) AndAlso _
                        Columns(iC).ImageKey.Length > 0 OrElse Columns(iC).ImageIndex > -1 Then
                        Return False
                    End If
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Gets default alternate row background color.
        ''' </summary>
        <Description("Gets default alternate row background color.")> _
        Public Shared ReadOnly Property DefaultAlternateBackColor() As Color
            Get
                Return Color.FromKnownColor(KnownColor.Info)
            End Get
        End Property

        ''' <summary>
        ''' Gets default alternate row foreground color.
        ''' </summary>
        <Description("Gets default alternate row foreground color.")> _
        Public Shared ReadOnly Property DefaultAlternateForeColor() As Color
            Get
                Return Color.FromKnownColor(KnownColor.InfoText)
            End Get
        End Property

        ''' <summary>
        ''' Gets default background color used to drawn columns headers.
        ''' </summary>
        <Description("Gets default background color used to drawn columns headers.")> _
        Public Shared ReadOnly Property DefaultHeadBackColor() As Color
            Get
                Return Color.FromKnownColor(KnownColor.Control)
            End Get
        End Property

        ''' <summary>
        ''' Gets default foreground color used to drawn columns headers.
        ''' </summary>
        <Description("Gets default foreground color used to drawn columns headers.")> _
        Public Shared ReadOnly Property DefaultHeadForeColor() As Color
            Get
                Return Color.FromKnownColor(KnownColor.ControlText)
            End Get
        End Property

        ''' <summary>
        ''' Gets default gradient background color used to drawn columns headers.
        ''' </summary>
        <Description("Gets default gradient background color used to drawn columns headers.")> _
        Public Shared ReadOnly Property DefaultHeadGradientColor() As Color
            Get
                Return Color.FromKnownColor(KnownColor.ControlLightLight)
            End Get
        End Property

        ''' <summary>
        ''' Gets the current edit Control.
        ''' </summary>
        <Browsable(False)> _
        Public ReadOnly Property EditControl() As Control
            Get
                ' The text box is exposed only while inline editing is active.
                If Not IsEditEnabled() Then Return Nothing
                Return m_TextBox
            End Get
        End Property

        ''' <summary>
        ''' Gest/Sets editing mode of NetListView.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Gest/Sets editing mode of NetListView.")> _
        <Browsable(True)> _
        <DefaultValue(GetType(EditModeEnum), "Disabled")> _
        Public Property EditMode() As EditModeEnum
            Get
                Return m_EditMode
            End Get
            Set(ByVal Value As EditModeEnum)
                If m_EditMode = Value Then Exit Property
                ' Any open edit is saved before the mode changes.
                EndEdit()
                Select Case Value
                    Case EditModeEnum.TextBox, _
                         EditModeEnum.TextButton
                        ' Inline text editing in Details view forces FullRowSelect.
                        If View = View.Details Then
                            FullRowSelect = True
                        End If
                        m_EditMode = Value
                    Case Else
                        m_EditMode = Value
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Gets the total number oc filters count in a filtered control.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Gets the total number oc filters count in a filtered control.")> _
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property FilterCount() As Int32
            Get
                If Not m_AddOnManager Is Nothing AndAlso m_AddOnManager.IsHandleValid() Then
                    ' This is the header's item count, one per column, and 0 when there is no
                    ' header handle.
                    Return NativeMethods.SendMessage(m_AddOnManager.Handle, HDM_GETITEMCOUNT, 0, 0)
                End If
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Get/Set the filter data type for specified column index.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Get/Set the filter data type for specified column index.")> _
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Default Public Property FilterDataType(ByVal iColumn As Int32) As ListViewFilterDataType
            Get
                If Not m_AddOnManager Is Nothing AndAlso m_AddOnManager.IsHandleValid() Then
                    Dim eFI As New NativeMethods.ListItemInfo()
                    ' The getter and setter use the same mask and carry the data type in
                    ' Param, so the two must stay matched.
                    eFI.Mask = 8 : eFI.Param = 0
                    NativeMethods.SendMessage(m_AddOnManager.Handle, HDM_GETITEMW, iColumn, eFI)
                    Return CType(eFI.Param, ListViewFilterDataType)
                End If
                Return ListViewFilterDataType.String
            End Get
            Set(ByVal s As ListViewFilterDataType)
                ' The data type can be set only for existing header items while a header handle
                ' exists. Otherwise the value is dropped.
                If Not m_AddOnManager Is Nothing AndAlso m_AddOnManager.IsHandleValid() AndAlso _
                   iColumn < FilterCount Then
                    Dim eFI As New NativeMethods.ListItemInfo()
                    eFI.Mask = 8 : eFI.Param = CInt(s)
                    NativeMethods.SendMessage(m_AddOnManager.Handle, HDM_SETITEMW, iColumn, eFI)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets/Sets default filter comparison method (if not specified)
        ''' </summary>
        <Category("NetListView")> _
        <Description("Gets/Sets default filter comparison method (if not specified)")> _
        <Browsable(True)> _
        <DefaultValue(GetType(ListViewFilterCompareType), "GreaterEqual")> _
        Public Property FilterDefaultCompare() As ListViewFilterCompareType
            Get
                Return m_FilterDefaultCompare
            End Get
            Set(ByVal Value As ListViewFilterCompareType)
                m_FilterDefaultCompare = Value
                FilterBarApplyFilter()
            End Set
        End Property

        ''' <summary>
        ''' Gets/Sets the timeout interval in milliseconds between 
        ''' the time a change takes place in the filter bar and
        ''' the posting of FilterChanged event.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Gets/Sets the timeout interval in milliseconds between the time a change takes place in the filter bar and the posting of FilterChanged event.")> _
        <Browsable(True)> _
        <DefaultValue(500)> _
        Public Property FilterChangeTimeOut() As Int32
            Get
                Return m_FilterChangeTimeOut
            End Get
            Set(ByVal Value As Int32)
                ' After a change, the header is refreshed so it picks up the new interval.
                If m_FilterChangeTimeOut = Value Then Exit Property
                m_FilterChangeTimeOut = Value
                ' Internal changing
                If Not (m_AddOnManager Is Nothing) Then _
                    m_AddOnManager.RefreshHeader()
            End Set
        End Property

        ''' <summary>
        ''' Gets/Sets string case-insensitive for comparison of FilterBar control
        ''' </summary>
        <Category("NetListView")> _
        <Description("Gets/Sets string case-insensitive for comparison of FilterBar control")> _
        <Browsable(True)> _
        <DefaultValue(False)> _
        Public Property FilterIgnoreCase() As Boolean
            Get
                Return m_FilterIgnoreCase
            End Get
            Set(ByVal Value As Boolean)
                If m_FilterIgnoreCase.Equals(Value) Then Exit Property
                m_FilterIgnoreCase = Value
                ' Update filter using new parameter.
                FilterBarApplyFilter()
            End Set
        End Property

        ''' <summary>Returns filter text from column.</summary>
        <Category("NetListView")> _
        <Description("Gets/Sets text filter.")> _
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Property FilterText(ByVal iColumn As Int32) As String
            Get
                ' Filter text is stored in the native header item, so without a header handle the
                ' getter returns "" and the setter does nothing.
                If Not m_AddOnManager Is Nothing AndAlso m_AddOnManager.IsHandleValid() Then
                    If iColumn >= FilterCount Then Return ""
                    Dim eFT As New NativeMethods.TextEntry()
                    ' A 64-character buffer is passed to the header, with its size in Length.
                    ' The setter passes the same size.
                    eFT.Text = New String(New Char(63) {})
                    eFT.Length = eFT.Text.Length
                    Dim eFI As New NativeMethods.ListItemInfo()
                    eFI.Mask = 256 : eFI.FilterType = 0UI
                    ' The text structure is marshalled into unmanaged memory for the call and read
                    ' back afterwards. Each allocation here is freed before returning.
                    eFI.Filter = Marshal.AllocCoTaskMem(Marshal.SizeOf(eFT))
                    Marshal.StructureToPtr(eFT, eFI.Filter, False)
                    ' Call unmanaged code.
                    NativeMethods.SendMessage(m_AddOnManager.Handle, HDM_GETITEMA, iColumn, eFI)
                    eFT = CType(Marshal.PtrToStructure(eFI.Filter, GetType(NativeMethods.TextEntry)), _
                                                       NativeMethods.TextEntry)
                    Marshal.FreeCoTaskMem(eFI.Filter)
                    ' Text that begins with the marker string checked here is reported as no
                    ' filter.
                    If eFT.Text.StartsWith(StringDecoder.Decode("PwA=")) Then Return ""
                    Return eFT.Text
                End If
                Return ""
            End Get
            Set(ByVal sFilter As String)
                If Not m_AddOnManager Is Nothing AndAlso m_AddOnManager.IsHandleValid() AndAlso _
                   iColumn < FilterCount Then
                    Dim eFT As New NativeMethods.TextEntry()
                    eFT.Text = sFilter : eFT.Length = 64
                    Dim eFI As New NativeMethods.ListItemInfo()
                    eFI.Mask = 256 : eFI.FilterType = 0UI
                    eFI.Filter = Marshal.AllocCoTaskMem(Marshal.SizeOf(eFT))
                    Marshal.StructureToPtr(eFT, eFI.Filter, False)
                    ' Call unmanaged code.
                    NativeMethods.SendMessage(m_AddOnManager.Handle, HDM_SETITEMA, iColumn, eFI)
                    Marshal.FreeCoTaskMem(eFI.Filter)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets/Sets background color used to drawn columns headers.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Gets/Sets background color used to drawn columns headers.")> _
        <Browsable(True)> _
        <DefaultValue(GetType(Color), "Control")> _
        Public Property HeadBackColor() As Color
            Get
                Return m_HeadBackColor
            End Get
            Set(ByVal Value As Color)
                If m_HeadBackColor = Value Then Exit Property
                m_HeadBackColor = Value
                If m_HeadOwnerDraw Then Invalidate(True)
            End Set
        End Property

        ''' <summary>
        ''' Gets/Sets if header filter bar is visible.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Gets/Sets if header filter bar is visible.")> _
        <Browsable(True)> _
        <DefaultValue(False)> _
        Public Property HeadFilterBar() As Boolean
            Get
                Return m_HeadFilterBar
            End Get
            Set(ByVal Value As Boolean)
                If Not (Value = m_HeadFilterBar) Then
                    If Value Then
                        ' Enable filter if condition are checked.
                        m_HeadFilterBar = CanEnableFilterBar
                        ' Alloc array.
                        If m_AllItems Is Nothing Then
                            m_AllItems = New List(Of ListViewItem)
                        Else
                            m_AllItems.Clear()
                        End If
                        If m_Filters Is Nothing Then
                            m_Filters = New List(Of NativeMethods.ListViewFilterInfo)
                        Else
                            m_Filters.Clear()
                        End If
                        ' Fill array if necessary.
                        If m_HeadFilterBar AndAlso Not Me.DesignMode Then
                            ' The rows shown now become the full item list that the filters work
                            ' from. In design mode the list stays empty.
                            For iItem As Integer = 0 To Items.Count - 1
                                m_AllItems.Add(Items(iItem))
                            Next
                        End If
                    Else
                        ' Disable HeadFilterBar property, alloc small array. Every row is shown
                        ' again first, while the bar is still on.
                        m_Filters.Clear() : FilterBarApplyFilter()
                        m_HeadFilterBar = False
                        If m_AllItems Is Nothing Then
                            m_AllItems = New List(Of ListViewItem)
                        Else
                            m_AllItems.Clear()
                        End If
                        If m_Filters Is Nothing Then
                            m_Filters = New List(Of NativeMethods.ListViewFilterInfo)
                        Else
                            m_Filters.Clear()
                        End If
                    End If

                    ' Update header.
                    If Not m_AddOnManager Is Nothing Then SetFilterBarEnable()

                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets/Sets the font style used to draw text columns headers.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Gets/Sets the font style used to draw text columns headers.")> _
        <Browsable(True)> _
        <DefaultValue(GetType(FontStyle), "Regular")> _
        Public Property HeadFontStyle() As FontStyle
            Get
                Return m_HeadFontStyle
            End Get
            Set(ByVal Value As FontStyle)
                If m_HeadFontStyle = Value Then Exit Property
                m_HeadFontStyle = Value
                Invalidate(True)
            End Set
        End Property

        ''' <summary>
        ''' Gets/Sets foreground color used to drawn columns headers.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Gets/Sets foreground color used to drawn columns headers.")> _
        <Browsable(True)> _
        <DefaultValue(GetType(Color), "ControlText")> _
        Public Property HeadForeColor() As Color
            Get
                Return m_HeadForeColor
            End Get
            Set(ByVal Value As Color)
                If m_HeadForeColor = Value Then Exit Property
                m_HeadForeColor = Value
                If m_HeadOwnerDraw Then Invalidate(True)
            End Set
        End Property

        ''' <summary>
        ''' Gets/Sets gradient background color used to drawn columns headers.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Gets/Sets gradient background color used to drawn columns headers.")> _
        <Browsable(True)> _
        <DefaultValue(GetType(Color), "ControlLightLight")> _
        Public Property HeadGradientColor() As Color
            Get
                Return m_HeadGradientColor
            End Get
            Set(ByVal Value As Color)
                If m_HeadGradientColor = Value Then Exit Property
                m_HeadGradientColor = Value
                If m_HeadOwnerDraw Then Invalidate(True)
            End Set
        End Property

        ''' <summary>
        ''' Enable or Disable gradient effetcts on drawing columns headers.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Enable or Disable gradient effetcts on drawing columns headers.")> _
        <Browsable(True)> _
        <DefaultValue(False)> _
        Public Property HeadGradientEnabled() As Boolean
            Get
                Return m_HeadGradientEnabled
            End Get
            Set(ByVal Value As Boolean)
                If m_HeadGradientEnabled = Value Then Exit Property
                m_HeadGradientEnabled = Value
                If m_HeadOwnerDraw Then Invalidate(True)
            End Set
        End Property

        ''' <summary>
        ''' Enable or Disable owner draw of columns headers.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Enable or Disable owner draw of columns headers.")> _
        <Browsable(True)> _
        <DefaultValue(False)> _
        Public Property HeadOwnerDraw() As Boolean
            Get
                Return m_HeadOwnerDraw
            End Get
            Set(ByVal Value As Boolean)
                If m_HeadOwnerDraw = Value Then Exit Property
                m_HeadOwnerDraw = Value
                If m_HeadOwnerDraw Then
                    ' Disable visual styles if necessary.
                    If m_HeadVisualStyles Then
                        ' Owner drawing rules out visual styles and the filter bar. The
                        ' HeadFilterBar property is used rather than the field, so its lists are
                        ' cleared too.
                        m_HeadVisualStyles = False : m_RecreateHandle = True
                    End If
                    ' Disable filter bar if necessary.
                    HeadFilterBar = False
                End If
                ' Update column header addons.
                If Not m_AddOnManager Is Nothing Then SetFilterBarEnable()
            End Set
        End Property

        ''' <summary>
        ''' Gets/Sets the style of columns headers.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Gets/Sets background color used to drawn columns headers.")> _
        <Browsable(True)> _
        <DefaultValue(GetType(ColumnHeaderStyle), "Clickable ")> _
        Public Property HeadStyle() As ColumnHeaderStyle
            Get
                Return MyBase.HeaderStyle
            End Get
            Set(ByVal Value As ColumnHeaderStyle)
                If MyBase.HeaderStyle.Equals(Value) Then Exit Property
                MyBase.HeaderStyle = Value
                ' Force recreation of handle and issue a message to update style.
                If Not m_AddOnManager Is Nothing Then m_RecreateHandle = True : SetFilterBarEnable()
            End Set
        End Property

        ''' <summary>
        ''' Enables/Disables use of theme visual styles for drawing column headees (if supported by os).
        ''' </summary>
        <Category("NetListView")> _
        <Description("Enables/Disables use of theme visual styles for drawing column headees (if supported by os).")> _
        <Browsable(True)> _
        <DefaultValue(True)> _
        Public Property HeadVisualStyles() As Boolean
            Get
                Return m_HeadVisualStyles
            End Get
            Set(ByVal Value As Boolean)
                ' Check for headVisualStyle value change ...
                Dim bTheme As Boolean = Value
                If bTheme Then  ' Change flag if value is sets to true.
                    If m_HeadOwnerDraw OrElse _
                        Not Application.RenderWithVisualStyles() Then
                        bTheme = False
                    End If
                End If
                If Not (m_HeadVisualStyles = bTheme) Then
                    ' Change visual styles flag.
                    m_HeadVisualStyles = Value
                    ' Set force recreate header when Handle was created.
                    m_RecreateHandle = True
                    ' Disable HeadFilterBar value if necessary.
                    If m_HeadFilterBar AndAlso Not CanEnableFilterBar Then HeadFilterBar = False
                    ' Update column header addons.
                    If Not m_AddOnManager Is Nothing Then SetFilterBarEnable()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets index of selected item.
        ''' </summary>
        <Category("NetListView")> _
        <Browsable(False)> _
        Public ReadOnly Property SelectedIndex() As Int32
            Get
                If Not MyBase.SelectedItems Is Nothing Then
                    If MyBase.SelectedItems.Count > 0 Then
                        ' The index is within the visible Items, not within AllItems.
                        Return MyBase.SelectedItems.Item(0).Index
                    End If
                    Return -1
                End If
                Return -1
            End Get
        End Property

        ''' <summary>
        ''' Return first selected Item or Null if no items are selected.
        ''' </summary>
        <Category("NetListView")> _
        <Browsable(False)> _
        Public ReadOnly Property SelectedItem() As ListViewItem
            Get
                If Not MyBase.SelectedItems Is Nothing Then
                    If MyBase.SelectedItems.Count > 0 Then
                        Return MyBase.SelectedItems.Item(0)
                    End If
                    Return Nothing
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>Gets the currently sort column.</summary>
        <Category("NetListView")> _
        <Browsable(False)> _
        Public ReadOnly Property SortedColumn() As Int32
            Get
                Return m_SortedColumn
            End Get
        End Property

        ''' <summary>Gets the currently sort order.</summary>
        <Category("NetListView")> _
        <Browsable(False)> _
        Public ReadOnly Property SortedOrder() As SortOrder
            Get
                Return m_SortedOrder
            End Get
        End Property

        ''' <summary>
        ''' Enable/Disable use of alternated colors.
        ''' </summary>
        <Category("NetListView")> _
        <Description("Enable/Disable use of alternated colors.")> _
        <Browsable(True)> _
        <DefaultValue(True)> _
        Public Property UseAlternateColors() As Boolean
            Get
                Return m_UseAlternateColors
            End Get
            Set(ByVal Value As Boolean)
                If m_UseAlternateColors = Value Then Exit Property
                m_UseAlternateColors = Value
                AlternateColorsRefresh()
            End Set
        End Property

        Public Overloads Property View() As View
            Get
                Return MyBase.View
            End Get
            Set(ByVal Value As View)
                Dim e As EditModeEnum = m_EditMode
                MyBase.View = Value
                ' Restore modes after changing status
                m_EditMode = EditModeEnum.Disabled : EditMode = e
            End Set
        End Property

        ''' <summary>Not Implemented.</summary>
        <EditorBrowsable(EditorBrowsableState.Never)> _
        <Browsable(False)> _
        Public Shadows Sub Sort()
        End Sub

        ''' <summary>Not supported.</summary>
        <EditorBrowsable(EditorBrowsableState.Never)> _
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Shadows Property HeaderStyle() As ColumnHeaderStyle
            Get
                Return MyBase.HeaderStyle
            End Get
            Set(ByVal Value As ColumnHeaderStyle)
                ' Not supported
            End Set
        End Property

        ''' <summary>Not supported.</summary>
        <EditorBrowsable(EditorBrowsableState.Never)> _
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Shadows Property LabelEdit() As Boolean
            Get
                Return False
            End Get
            Set(ByVal Value As Boolean)
                ' Not supported
            End Set
        End Property

        ''' <summary>Not supported.</summary>
        <EditorBrowsable(EditorBrowsableState.Never)> _
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Shadows Property ListViewItemSorter() As IComparer
            Get
                Return MyBase.ListViewItemSorter
            End Get
            Set(ByVal Value As IComparer)
                ' Not supported, use SortColumn method or SortColumn event.
            End Set
        End Property

        ''' <summary>Not supported.</summary>
        <EditorBrowsable(EditorBrowsableState.Never)> _
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Shadows Property Sorting() As SortOrder
            Get
                Return MyBase.Sorting
            End Get
            Set(ByVal Value As SortOrder)
                ' Not supported.
            End Set
        End Property

#End Region

#Region " Private Event Handlers "

        ''' <summary>Handle click event of EllipsisButton</summary>
        Private Sub Button_Click(ByVal sender As Object, _
                                 ByVal e As EventArgs) Handles m_Button.Click
            If Not m_EditColumn Is Nothing Then
                RaiseEvent ButtonClick(Me, m_EditColumn)
            End If
        End Sub

        ''' <summary>Validates the license when the parent form is shown.</summary>
        Private Sub ParentForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ParentForm.Shown
            If Not Me.DesignMode Then
                ' This runs only outside the designer.
                License.Validate()
            End If
        End Sub

        ''' <summary>Keyboard handler for inline textbox edit control (EditMode.TextBox and EditMode.TextButton).</summary>
        Private Sub TextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles m_TextBox.KeyDown
            ' Unmodified Escape cancels and Enter saves. Other unmodified keys are passed to the
            ' list view's own key handlers.
            If Not e.Alt AndAlso Not e.Control AndAlso Not e.Shift Then
                Select Case e.KeyCode
                    ' Note *TERMINATE EDITING*
                    Case Keys.Escape
                        e.Handled = True
                        EndEdit(False)
                        Exit Sub
                        ' Note *TERMINATE EDITING*
                    Case Keys.Enter
                        e.Handled = True
                        EndEdit()
                        Exit Sub
                End Select
                OnKeyDown(e)
            ElseIf (Not e.Alt) And (Not e.Shift) Then
                If e.KeyCode = Keys.Enter Then
                    ' Ctrl+Enter is swallowed, so the multiline box never gets a line break. Other
                    ' Ctrl-only keys reach the text box alone.
                    e.SuppressKeyPress = True : e.Handled = True
                End If
            Else
                OnKeyDown(e)
            End If
        End Sub

        ''' <summary>Keyboard handler for inline textbox edit control (EditMode.TextBox and EditMode.TextButton).</summary>
        Private Sub TextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles m_TextBox.KeyPress
            OnKeyPress(e)
        End Sub

        ''' <summary>Keyboard handler for inline textbox edit control (EditMode.TextBox and EditMode.TextButton).</summary>
        Private Sub TextBox_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles m_TextBox.KeyUp
            OnKeyUp(e)
        End Sub

        ''' <summary>Check if textbox control was left.</summary>
        Private Sub TextBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_TextBox.Leave
            If Not (m_Button Is Nothing) Then
                ' Exit edit only if correct control is leaved
                If m_Button.Visible = False OrElse _
                   m_Button.Focused = False Then EndEdit()
            Else
                ' Exit edit only if correct control is leaved (another textbox)
                EndEdit()
            End If
        End Sub

        ''' <summary>Sets property LabelEdit to false.</summary>
        Private Sub NetListView_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.LabelEditEventArgs) Handles Me.AfterLabelEdit
            MyBase.LabelEdit = False
        End Sub

        ''' <summary>Handles ColumnClick event.</summary>
        Private Sub NetListView_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles Me.ColumnClick
            If m_AllowColumnSorting = True Then
                Select Case m_SortedOrder
                    ' Clicking the sorted column again toggles its direction. While Ascending,
                    ' clicking another column keeps Ascending for it. Any other path starts a new
                    ' column in Ascending order.
                    Case SortOrder.Ascending
                        If Me.Columns.Count > 0 Then
                            If m_SortedColumn = e.Column Then
                                m_SortedOrder = SortOrder.Descending
                            Else
                                m_SortedColumn = e.Column
                            End If
                            SortColumn(m_SortedColumn)
                        End If
                    Case SortOrder.Descending
                        If Me.Columns.Count > 0 Then
                            If m_SortedColumn = e.Column Then
                                m_SortedOrder = SortOrder.Ascending
                            Else
                                m_SortedColumn = e.Column
                                m_SortedOrder = SortOrder.Ascending
                            End If
                            SortColumn(m_SortedColumn)
                        End If
                    Case SortOrder.None
                        If Me.Columns.Count > 0 Then
                            m_SortedOrder = SortOrder.Ascending
                            If m_SortedColumn <> e.Column Then
                                m_SortedColumn = e.Column
                            End If
                            SortColumn(m_SortedColumn)
                        End If
                End Select
            End If
        End Sub

        ''' <summary>Handles Disposed event.</summary>
        Private Sub NetListView_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
            FreeControlResources()
        End Sub

        ''' <summary>Handles EnabledChanged event.</summary>
        Private Sub NetListView_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.EnabledChanged
            ' If the control was disabled while running, terminate editing.
            If Not Enabled Then EndEdit()
            ' Refresh graphics when enabled/disabled
            Invalidate(True)
        End Sub

        ''' <summary>Handles FontChanged event.</summary>
        Private Sub NetListView_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FontChanged
            ' Update button font (for button resize and centering).
            m_Button.Font = Font
        End Sub

        Private Sub NetListView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
            ' Check if button left.
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim iColumn As Int32, eItem As ListViewItem = Nothing
                iColumn = GetItemAtColumn(e.X, e.Y, eItem)
                ' A left click on a cell starts an edit there. EditReset decides whether the
                ' current mode allows it.
                If iColumn >= 0 Then EditReset(eItem, iColumn)
            End If
        End Sub

        Private Sub NetListView_MouseWheel(ByVal sender As Object, _
                                           ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
            ' Set focus when EditMode is active to
            ' prevent programmatically edit termination.
            If IsEditEnabled() Then Focus()
        End Sub

        Private Sub NetListView_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ParentChanged
            ' Save parent form information.
            m_ParentForm = FindForm()
        End Sub

        Private Sub NetListView_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
            ' Terminate edit
            EndEdit()
            ' Refresh graphics when header is drawed by user.
            If m_HeadOwnerDraw Then Invalidate(True)
        End Sub

        Private Sub NetListView_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
            If Visible Then
                If Not m_AddOnManager Is Nothing Then Me.m_AddOnManager.RefreshHeader()
            Else
                ' Force termination of active edit
                EndEdit()
            End If
        End Sub

        Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
            ' Save parent form information if necessary.
            If m_ParentForm Is Nothing Then m_ParentForm = FindForm()

            ' The header add-on is created only after the base creates the handle, so the native
            ' header exists for it to attach to.
            MyBase.OnHandleCreated(e)

            ' Execute initialization of internal header AddOns.
            m_AddOnManager = New OwnerDrawHeaderWindow(Me)

            SetFilterBarEnable()
        End Sub

        Protected Overrides Sub OnHandleDestroyed(ByVal e As System.EventArgs)
            ' Clean Handle Memory.
            If Not m_AddOnManager Is Nothing Then
                ' The add-on is released before the base destroys the handle. A later handle
                ' creation builds a new one.
                m_AddOnManager.Dispose()
                m_AddOnManager = Nothing
            End If
            MyBase.OnHandleDestroyed(e)
        End Sub

#End Region

#Region " Private Methods for Control Handling "

        ''' <summary>Called from NetListView_Disposed event.</summary>
        Private Sub FreeControlResources()

            ' Release memory if necessary.
            If Not m_EditColumn Is Nothing Then
                ' Resources are released in order: the edit state and inline controls first, then
                ' the item lists, the sorter and the header add-on.
                m_EditColumn.Dispose() : m_EditColumn = Nothing
            End If

            If Not (Me.m_TextBox Is Nothing) Then
                ' Remove and free memory for inline textbox edit control.
                Me.Controls.Remove(m_TextBox)
                m_TextBox.Dispose() : m_TextBox = Nothing
            End If

            If Not (Me.m_Button Is Nothing) Then
                ' Remove and free memory for inline text button edit control.
                Me.Controls.Remove(m_Button)
                m_Button.Dispose() : m_Button = Nothing
            End If

            If Not m_AllItems Is Nothing Then
                m_AllItems.Clear() : m_AllItems = Nothing
            End If

            If Not m_Filters Is Nothing Then
                m_Filters.Clear() : m_Filters = Nothing
            End If

            If Not (MyBase.ListViewItemSorter Is Nothing) Then
                MyBase.ListViewItemSorter = Nothing
            End If

            ' Clear header window
            If Not m_AddOnManager Is Nothing Then
                m_AddOnManager.Dispose() : m_AddOnManager = Nothing
            End If

            ' Clear parent form
            If Not m_ParentForm Is Nothing Then m_ParentForm = Nothing

        End Sub

        ''' <summary>Draws the column header when its bounds are not empty.</summary>
        Friend Sub DrawColumnHeaderIfVisible(ByVal e As DrawListViewColumnHeaderEventArgs)
            ' Headers with no width or height are skipped.
            If e.Bounds.Width <= 0 Then Exit Sub
            If e.Bounds.Height <= 0 Then Exit Sub
            MyBase.OnDrawColumnHeader(e)
        End Sub

        ''' <summary>
        ''' This method allow to sort specified column items
        ''' </summary>
        <Description("This method allow to sort specified column items")> _
        Public Sub SortColumn(ByVal iColumnIndex As Int32)

            ' Limit column index to a valid entry.
            If iColumnIndex >= 0 And iColumnIndex <= Columns.Count - 1 Then

                ' Create a new event handler.
                Dim e As ColumnSortEventArgs = _
                    New ColumnSortEventArgs(iColumnIndex, m_SortedOrder)

                ' ColumnSorting handlers may change the order, column and data type. An order of
                ' None removes the sorter.
                RaiseEvent ColumnSorting(Me, e)

                If e.SortOrder = SortOrder.None Then
                    ' Remove ListViewItemSort needed for autosort.
                    MyBase.ListViewItemSorter = Nothing
                Else
                    ' A new sorter is installed based on
                    ' user selection settings.
                    MyBase.ListViewItemSorter = _
                        New ColumnComparer(e.ColumnIndex, e.SortOrder, _
                                                e.DataType)
                End If

                ' Redraws item with correct sorting.
                If m_HeadOwnerDraw Then
                    Invalidate(True)
                ElseIf Not m_AddOnManager Is Nothing Then
                    For I As Integer = 0 To Columns.Count - 1
                        ' The arrow goes on the column that was requested, even if a handler
                        ' changed e.ColumnIndex.
                        If I = iColumnIndex Then
                            m_AddOnManager.SetSortIcon(I, e.SortOrder)
                        Else
                            m_AddOnManager.SetSortIcon(I, SortOrder.None)
                        End If
                    Next
                End If

                ' Sorting moves rows, so the colour of each row must follow its new index.
                If m_UseAlternateColors Then AlternateColorsRefresh()

                ' Inform user for new column sorting...
                RaiseEvent ColumnSorted(Me, _
                    New ColumnSortEventArgs(iColumnIndex, e.SortOrder))

            End If

        End Sub

#Region " Win32 Message Handler "

        ''' <summary>Processes Windows-message.</summary>
        ''' <param name="m">Windows message to process.</param>
        Protected Overrides Sub WndProc(ByRef m As Message)
            Select Case m.Msg
                Case WM_NOTIFY
                    Dim eNotify As NativeMethods.NotifyItemInfo = CType( _
                        Marshal.PtrToStructure(m.LParam, GetType(NativeMethods.NotifyItemInfo)), _
                        NativeMethods.NotifyItemInfo)
                    ' Intercept header message if necessary.
                    If Not m_AddOnManager Is Nothing AndAlso m_AddOnManager.IsHandleValid() Then
                        ' Only notifications that come from this control's header are inspected.
                        ' All other WM_NOTIFY messages go straight to the base handler.
                        If m_AddOnManager.Handle.Equals(eNotify.Header.HwndFrom) Then
                            ' Gets the column under the mouse cursor.
                            Dim hHeader As IntPtr = m_AddOnManager.Handle
                            Dim pCursor As Point = New Point()
                            NativeMethods.GetCursorPos(pCursor)
                            NativeMethods.ScreenToClient(hHeader, pCursor)
                            Dim eHit As NativeMethods.MouseHitInfo = New NativeMethods.MouseHitInfo()
                            eHit.Flags = 2UI
                            eHit.Location = pCursor
                            NativeMethods.SendMessage(hHeader, HDM_HITTEST, IntPtr.Zero, eHit)
                            Select Case eNotify.Header.Code
                                Case -310, -300, -320 ' HDN_BEGINDRAG, HDN_ITEMCHANGINGA, HDN_ITEMCHANGINGW
                                    ' A header drag or column change moves the cells, so the open
                                    ' edit box would be in the wrong place.
                                    EndEdit()
                                Case -306, -326 ' HDN_BEGINTRACKA, HDN_BEGINTRACKW
                                    If Not m_AllowColumnSizing Then
                                        ' Returning 1 for HDN_BEGINTRACK stops the header from
                                        ' resizing. Exit Sub skips the base handler so the result
                                        ' is not replaced.
                                        m.Result = New IntPtr(1) : Exit Sub
                                    End If
                                Case -5 ' NM_RCLICK: the user has right-clicked the header
                                    ' Inform user in right button is pressed.
                                    RaiseEvent ColumnRightClick(Me, eHit.Item)
                                    ' If the user want to enable column change display order.
                                    If m_AllowColumnSwapping AndAlso Not m_ParentForm Is Nothing Then
                                        Dim rHead As Rectangle = GetHeadedRect(eHit.Item)
                                        Dim frmPopUp As New App.ColumnOrder.ColumnOrderForm()
                                        frmPopUp.SourceListView = Me
                                        frmPopUp.SourceColumnIndex = eHit.Item
                                        If frmPopUp.LoadColumns() Then
                                            Dim pTS As Point = _
                                                PointToScreen(New Point(rHead.X, rHead.Y + _
                                                                        rHead.Height))
                                            ' The popup opens below the header and flips above it
                                            ' when it would pass the bottom of the primary screen.
                                            ' It is then clamped to the top edge.
                                            If (pTS.Y + frmPopUp.ListHeight) > _
                                                My.Computer.Screen.Bounds.Height Then
                                                ' Position pop form on up side
                                                ' if form goes out of screen bound.
                                                pTS = PointToScreen( _
                                                 New Point(rHead.X, rHead.Y - frmPopUp.ListHeight))
                                                If pTS.Y < 0 Then pTS.Y = 0
                                            End If
                                            frmPopUp.Location = pTS
                                            frmPopUp.ShowDialog(m_ParentForm)
                                            Invalidate(True)
                                        Else
                                            ' If the popup cannot be enabled, it is detached from
                                            ' the control and never shown.
                                            frmPopUp.SourceListView = Nothing
                                        End If
                                        frmPopUp.Dispose() : frmPopUp = Nothing
                                    End If
                                Case -312 ' HDN_FILTERCHANGE
                                    ' A negative item index means every filter was cleared,
                                    ' whether or not the filter bar is on.
                                    If eNotify.ItemIndex < 0 Then
                                        ' Clear all filters.
                                        m_Filters.Clear()
                                    ElseIf m_HeadFilterBar Then
                                        FiltersApply(eNotify.ItemIndex)
                                    End If
                                    ' Filters are applied before FilterChanged is raised, so
                                    ' handlers see the filtered Items.
                                    FilterBarApplyFilter()
                                    RaiseEvent FilterChanged(Me, eNotify.ItemIndex)
                                Case -313 ' HDN_FILTERBTNCLICK
                                    If m_HeadFilterBar Then
                                        Dim bRestore As Boolean = True
                                        ' bRestore starts True, and a handler must set it to False
                                        ' to keep the column's filter text. Otherwise the text is
                                        ' cleared.
                                        RaiseEvent FilterButtonClick(Me, eNotify.ItemIndex, bRestore)
                                        If bRestore Then FilterText(eNotify.ItemIndex) = ""
                                    End If
                            End Select
                        End If
                    End If
                    MyBase.WndProc(m)
                Case OCM_NOTIFY
                    Dim eItemNotify As NativeMethods.NotifyItemInfo = CType( _
                        m.GetLParam(GetType(NativeMethods.NotifyItemInfo)), NativeMethods.NotifyItemInfo)
                    ' OCM_NOTIFY is the reflected form of a notification this list view sent
                    ' itself. Only those from its own handle are handled here.
                    If eItemNotify.Header.HwndFrom.Equals(Handle) Then
                        Select Case eItemNotify.Header.Code
                            Case -102 ' LVN_INSERTITEM
                                MyBase.WndProc(m)
                                If m_HeadFilterBar Then
                                    ' Ignoring event if processing is in filterbar.
                                    If m_FiltersRefreshing Then Exit Select
                                    ' Add item to array.
                                    If Not VirtualMode Then
                                        ' The base handler has already run, so the new row is in
                                        ' Items at this index. While the filter bar is on, every
                                        ' inserted row is also recorded in m_AllItems, and rows
                                        ' that fail an active filter are dropped again at once.
                                        m_AllItems.Add(Items(eItemNotify.ItemIndex))
                                        ' Refresh all only if a filter is active.
                                        If m_Filters.Count > 0 Then FilterBarApplyFilter()
                                    End If
                                    RaiseEvent ItemAdded(Me, eItemNotify.ItemIndex)
                                Else
                                    RaiseEvent ItemAdded(Me, eItemNotify.ItemIndex)
                                End If
                            Case -103 ' LVN_DELETEITEM
                                If m_HeadFilterBar Then
                                    ' Ignoring event if processing is in filterbar.
                                    If Not m_FiltersRefreshing Then
                                        If Not VirtualMode Then
                                            ' This runs before the base handler, so the row is
                                            ' still in Items and can be found and removed from
                                            ' m_AllItems. With the filter bar off, m_AllItems is
                                            ' never kept, and only the event is raised.
                                            Dim iI As Int32 = m_AllItems.IndexOf(Items(eItemNotify.ItemIndex))
                                            If iI <> -1 Then m_AllItems.RemoveAt(iI)
                                        End If
                                        RaiseEvent ItemDeleted(Me, eItemNotify.ItemIndex)
                                    End If
                                Else
                                    RaiseEvent ItemDeleted(Me, eItemNotify.ItemIndex)
                                End If
                                MyBase.WndProc(m)
                            Case -104 ' LVN_DELETEALLITEMS
                                If m_HeadFilterBar Then
                                    ' Ignoring event if processing is in filterbar.
                                    If Not m_FiltersRefreshing Then
                                        ' A clear made by the filter refresh is skipped by the
                                        ' check above. Only a clear from outside empties the full
                                        ' item list.
                                        If Not VirtualMode Then m_AllItems.Clear()
                                        RaiseEvent ItemsDeleteAll(Me)
                                    End If
                                Else
                                    RaiseEvent ItemsDeleteAll(Me)
                                End If
                                MyBase.WndProc(m)
                            Case Else
                                MyBase.WndProc(m)
                        End Select
                    Else
                        MyBase.WndProc(m)
                    End If
                Case WM_HSCROLL, WM_VSCROLL
                    ' Moving focus to the list takes it from the text box, and TextBox_Leave then
                    ' ends the edit. Otherwise the box would stay in place while the rows scroll
                    ' under it.
                    If IsEditEnabled() Then Focus()
                    MyBase.WndProc(m)
                Case WM_SETFOCUS
                    ' While EndEdit is running, WM_SETFOCUS is not passed to the base control, so
                    ' focus arriving as the text box hides is ignored.
                    If Not m_EditInProgress Then MyBase.WndProc(m)
                Case Else ' Call a base message handler.
                    MyBase.WndProc(m)
            End Select
        End Sub

#End Region

#End Region

    End Class

#End Region

End Namespace
