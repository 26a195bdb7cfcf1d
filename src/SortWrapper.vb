''' <summary>
''' Pairs a list view item with its group, and the nested comparer orders these pairs by the item's
''' second column text alone, ignoring the group.
''' </summary>
Public Class SortWrapper
    Friend sortItem As ListViewItem
    Friend sortGroup As ListViewGroup
    Public Class SortComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim item1 As SortWrapper = DirectCast(x, SortWrapper)
            Dim item2 As SortWrapper = DirectCast(y, SortWrapper)
            ' Index 1 is the second subitem, so every item compared must have at least two
            ' subitems.
            Dim compare1 As String = item1.sortItem.SubItems.Item(1).Text
            Dim compare2 As String = item2.sortItem.SubItems.Item(1).Text
            ' String.CompareTo compares using the current culture.
            Return compare1.CompareTo(compare2)
        End Function
    End Class
    Public Sub New(ByVal Item As ListViewItem, ByVal Group As ListViewGroup)
        sortItem = Item
        sortGroup = Group
    End Sub
End Class
