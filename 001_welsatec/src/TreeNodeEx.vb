''' <summary>
''' A node of the Code Explorer tree (folders, components and code items) that can sort its own
''' children. A node made from a procedure shows the procedure's name and keeps the procedure.
''' </summary>
<Serializable>
Friend Class TreeNodeEx
    Inherits TreeNode

    Friend Property Procedure As Procedure = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    Friend Sub New(text As String)
        MyBase.New(text)
    End Sub

    Friend Sub New(procedure As Procedure)
        MyBase.New(procedure.Name)
        Me.Procedure = procedure
    End Sub

    Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Orders the child nodes by text, ignoring case; the children keep their own children.
    ''' </summary>
    Friend Sub Sort()
        If Nodes.Count < 2 Then Return
        Dim children As TreeNode() = Nodes.Cast(Of TreeNode).ToArray
        Dim sorted As TreeNode() = children.OrderBy(Function(n) n.Text, StringComparer.OrdinalIgnoreCase).ToArray
        If children.SequenceEqual(sorted) Then Return
        Dim selected As TreeNode = TreeView?.SelectedNode
        Nodes.Clear()
        Nodes.AddRange(sorted)
        If selected IsNot Nothing AndAlso TreeView IsNot Nothing AndAlso selected.TreeView Is TreeView Then TreeView.SelectedNode = selected
    End Sub

End Class
