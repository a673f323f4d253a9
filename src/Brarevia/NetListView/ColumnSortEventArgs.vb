Namespace Brarevia.NetListView

    ''' <summary>Informations about a column sort, that a ColumnSorting handler may change.</summary>
    Public Class ColumnSortEventArgs
        Inherits EventArgs

        Private m_ColumnIndex As Int32
        Private m_SortOrder As SortOrder
        Private m_DataType As ListViewFilterDataType = ListViewFilterDataType.String

        Public Sub New(ByVal iColumnIndex As Int32, ByVal eSortOrder As SortOrder)
            m_ColumnIndex = iColumnIndex
            m_SortOrder = eSortOrder
        End Sub

        ''' <summary>Gets/Sets the index of the column to sort.</summary>
        Public Property ColumnIndex() As Int32
            Get
                Return m_ColumnIndex
            End Get
            Set(ByVal Value As Int32)
                m_ColumnIndex = Value
            End Set
        End Property

        ''' <summary>Gets/Sets the sort order.</summary>
        Public Property SortOrder() As SortOrder
            Get
                Return m_SortOrder
            End Get
            Set(ByVal Value As SortOrder)
                m_SortOrder = Value
            End Set
        End Property

        ''' <summary>Gets/Sets the data type used to compare the column values.</summary>
        Public Property DataType() As ListViewFilterDataType
            Get
                Return m_DataType
            End Get
            Set(ByVal Value As ListViewFilterDataType)
                m_DataType = Value
            End Set
        End Property

    End Class

End Namespace
