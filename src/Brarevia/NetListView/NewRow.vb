Namespace Brarevia.NetListView

    ''' <summary>A row to add with Add or AddRange.</summary>
    Public Class NewRow

        ''' <summary>The cell texts of the row, the item's text first.</summary>
        Public Property Values As New List(Of String)

        ''' <summary>Background color of the row, Color.Empty for the list's colors.</summary>
        Public Property BackColor As Color = Color.Empty

        ''' <summary>Foreground color of the row, Color.Empty for the list's colors.</summary>
        Public Property ForeColor As Color = Color.Empty

        ''' <summary>Image index of the row, -1 for none.</summary>
        Public Property ImageIndex As Integer = -1

        ''' <summary>Image key of the row, empty for none.</summary>
        Public Property ImageKey As String = ""

        ''' <summary>Tooltip of the row, empty for none.</summary>
        Public Property ToolTipText As String = ""

    End Class

End Namespace
