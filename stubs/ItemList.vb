' Stands in for nothing of its own: the part the stand-ins' collections share (the editor's VBProjects, VBComponents,
' CodePanes, Windows, References, Properties and a form's controls; Office's CommandBars and CommandBarControls):
' their items in a list, Count, For Each, and an item found by 1-based index or by name.

Namespace Stubs

    Public MustInherit Class ItemList(Of T As Class)
        Implements IEnumerable

        Protected ReadOnly Items As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ''' <summary>Walks a copy, so the collection may change meanwhile.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.ToList().GetEnumerator()
        End Function

        ''' <summary>
        ''' The item at a 1-based index or, for a String, the first whose name (ignoring case) it is; if there is none,
        ''' notFound's error, or else the editor's "Subscript out of range".
        ''' </summary>
        Protected Function ItemOf(index As Object, name As Func(Of T, String), Optional notFound As Func(Of String, Exception) = Nothing) As T
            If TypeOf index Is String Then
                Dim found = Items.Find(Function(item) String.Equals(name(item), CStr(index), StringComparison.OrdinalIgnoreCase))
                If found IsNot Nothing Then Return found
                If notFound IsNot Nothing Then Throw notFound(CStr(index))
                Throw New IndexOutOfRangeException("Subscript out of range: " & CStr(index))
            End If
            Return Items(CInt(index) - 1)
        End Function
    End Class

End Namespace
