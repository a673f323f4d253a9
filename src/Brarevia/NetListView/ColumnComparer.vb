Namespace Brarevia.NetListView

    ''' <summary>Orders the rows of a NetListView by the text of one column.</summary>
    Friend Class ColumnComparer
        Implements IComparer

        Private m_ColumnIndex As Int32
        Private m_SortOrder As SortOrder
        Private m_DataType As ListViewFilterDataType

        ''' <summary>
        ''' Index, order and data type are fixed for the comparer's life; sorting by another column
        ''' or in another direction needs a new instance.
        ''' </summary>
        Public Sub New(ByVal iColumnIndex As Int32, ByVal eSortOrder As SortOrder, _
                       ByVal eDataType As ListViewFilterDataType)
            m_ColumnIndex = iColumnIndex
            m_SortOrder = eSortOrder
            m_DataType = eDataType
        End Sub

        ''' <summary>Compares the column values with the list's FilterCompare, reversed for Descending.</summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim eX As ListViewItem = CType(x, ListViewItem)
            Dim eY As ListViewItem = CType(y, ListViewItem)
            ' The list is taken from x alone, so both items must sit in the same NetListView; an
            ' item that is in no list gives Nothing here.
            Dim oList As NetListView = CType(eX.ListView, NetListView)
            Dim iResult As Int32 = oList.FilterCompare(oList.GetSubItemTextValue(eX, m_ColumnIndex), _
                oList.GetSubItemTextValue(eY, m_ColumnIndex), m_DataType)
            ' Any order other than Descending, None included, keeps FilterCompare's result;
            ' Descending turns, say, -1 into 1, so the larger value comes first.
            If m_SortOrder = SortOrder.Descending Then Return -iResult
            Return iResult
        End Function

    End Class

End Namespace
