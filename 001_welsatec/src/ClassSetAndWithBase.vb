Option Compare Text
Imports System.Windows.Forms

''' <summary>
''' Common part of the Set, With and For Each submenus of a class menu. Their entries are
''' collected in MenuGroups, one list per parent class, and put into RootMenuItem when it opens.
''' </summary>
Friend MustInherit Class ClassSetAndWithBase
    Friend Property ClassMenu As ClassMenu = Nothing
    Friend Property ClassName As String = Nothing
    Friend Property Caption As String = Nothing
    Friend Property Library As String = Nothing
    Friend Property ParentClassName As String = Nothing
    ''' <summary>
    ''' The group item that shows MenuGroups when it opens.
    ''' </summary>
    Friend Property RootMenuItem As MenuItem = Nothing
    Friend Property MenuGroups As New Dictionary(Of String, List(Of ToolStripItem))

    ''' <summary>
    ''' Fills RootMenuItem with the group of parentClassName when there is one, else with every
    ''' group, a separator between groups.
    ''' </summary>
    Friend Sub ShowMenuItems(parentClassName As String)
        If RootMenuItem Is Nothing Then Exit Sub
        RootMenuItem.DropDownItems.Clear()
        If Not String.IsNullOrEmpty(parentClassName) AndAlso MenuGroups.ContainsKey(parentClassName) Then
            RootMenuItem.DropDownItems.AddRange(MenuGroups(parentClassName).ToArray)
        Else
            For Each group As List(Of ToolStripItem) In MenuGroups.Values
                If group.Count = 0 Then Continue For
                If RootMenuItem.DropDownItems.Count > 0 Then RootMenuItem.DropDownItems.Add(New ToolStripSeparator)
                RootMenuItem.DropDownItems.AddRange(group.ToArray)
            Next
        End If
        ' An empty menu keeps a placeholder so it can open again.
        If RootMenuItem.DropDownItems.Count = 0 Then RootMenuItem.DropDownItems.Add(New ToolStripSeparator)
    End Sub

    ''' <summary>
    ''' The entry used when a single procedure is offered: "Set Proc", or "Set Class.Proc" for a
    ''' procedure of another class.
    ''' </summary>
    Protected Function CreateAloneMenuItem(procedure As Procedure, sourceClassMenu As ClassMenu, type As MenuItem.MenuItemType, parentClassVariable As Variable) As MenuItem
        If procedure Is Nothing Then Return Nothing
        Dim procedureCaption As String = procedure.Name
        If Not String.IsNullOrEmpty(procedure.ClassName) AndAlso procedure.ClassName <> ClassName Then procedureCaption = procedure.ClassName & "." & procedureCaption
        Dim caption As String = "&" & Me.Caption & " " & procedureCaption
        Return New MenuItem(caption, IconHandling.IconSelector.Icon(Nothing, Me.Caption)) With {
            .Procedure = procedure,
            .Type = type,
            .MenuClassName = ClassName,
            .ClassVariable = sourceClassMenu.ClassVariable,
            .ParentClassVariable = parentClassVariable,
            .Library = sourceClassMenu.Library}
    End Function
End Class
