Namespace SortIcons

    ''' <summary>
    ''' Icons of the edit button and of the header sort arrows. Their art is missing: each is a
    ''' blank 16 x 16 placeholder.
    ''' </summary>
    Friend NotInheritable Class ButtonIconProvider

        Private Shared ReadOnly m_Blank As Icon = CreateBlankIcon()

        Private Sub New()
        End Sub

        Private Shared Function CreateBlankIcon() As Icon
            Using oBitmap As New Bitmap(16, 16)
                Return Icon.FromHandle(oBitmap.GetHicon())
            End Using
        End Function

        ''' <summary>Gets the image of the ellipsis edit button (a blank placeholder).</summary>
        Public Shared Function GetEllipsisIcon() As Icon
            Return m_Blank
        End Function

        ''' <summary>Gets the ascending sort arrow (a blank placeholder).</summary>
        Public Shared Function GetAscendingIcon() As Icon
            Return m_Blank
        End Function

        ''' <summary>Gets the descending sort arrow (a blank placeholder).</summary>
        Public Shared Function GetDescendingIcon() As Icon
            Return m_Blank
        End Function

    End Class

End Namespace
