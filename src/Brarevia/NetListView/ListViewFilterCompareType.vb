Namespace Brarevia.NetListView

    ''' <summary>How a filter text is compared with a cell value.</summary>
    Public Enum ListViewFilterCompareType
        Equal
        NotEqual
        Greater
        GreaterEqual
        Less
        LessEqual
        Contains
    End Enum

End Namespace
