''' <summary>
''' Scrolls a tree view while something is dragged over it: with the mouse pointer in the top or
''' bottom strip of the tree (one item high), the tree moves one node up or down.
''' </summary>
Friend Class Scroll

    Friend Shared Sub ScrollWhileDragging(tree As TreeView)
        If tree Is Nothing OrElse tree.Nodes.Count = 0 OrElse tree.TopNode Is Nothing Then Return
        Dim point As Point = tree.PointToClient(Cursor.Position)
        If point.Y < tree.ItemHeight Then
            Dim previous As TreeNode = tree.TopNode.PrevVisibleNode
            If previous IsNot Nothing Then tree.TopNode = previous
        ElseIf point.Y > tree.ClientSize.Height - tree.ItemHeight Then
            Dim [next] As TreeNode = tree.TopNode.NextVisibleNode
            If [next] IsNot Nothing Then tree.TopNode = [next]
        End If
    End Sub

End Class
