Namespace Brarevia.NetListView

    ''' <summary>The data type that filters and sorting use to compare the values of a column.</summary>
    Public Enum ListViewFilterDataType
        [String] = 0
        Number
        [Date]
    End Enum

End Namespace
