Namespace Brarevia.NetListView

    ''' <summary>How the items and subitems of a NetListView are edited.</summary>
    Public Enum EditModeEnum
        Disabled
        Standard
        TextBox
        TextButton
    End Enum

End Namespace
