Namespace App.ListViewSupport
Friend Class ItemImageMap
    Public SubItemImageIndexes() As Integer
    Public Item As ListViewItem
    ' store the ListViewItem
    Public Sub New(ByVal oItem As ListViewItem)
        Item = oItem
        ' and set the sub items array to the number of subitems (column count)
        ReDim SubItemImageIndexes(oItem.SubItems.Count - 1)
        ' set the imageindex for the original column
        If SubItemImageIndexes.Length > 0 Then SubItemImageIndexes(0) = oItem.ImageIndex
    End Sub
    ' set function to add the subitem image to the sub items array
    Public Sub SetImageIndex(ByVal subItemIndex As Integer, ByVal imageIndex As Integer)
        SubItemImageIndexes(subItemIndex) = imageIndex
    End Sub
End Class
End Namespace
