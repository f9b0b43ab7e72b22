Option Compare Text
Imports System.Windows.Forms
Imports welsatec.IconHandling

''' <summary>
''' The methods part of a class menu: one entry per method (Sub or Function) of the class, which
''' inserts a call; the values of its arguments are offered when the entry opens (see MenuItem).
''' </summary>
Friend Class ClassMethods

    Private Const Caption As String = "Methods"

    ''' <summary>
    ''' The method entries of classMenu's class, limited to the members the menu names and, with
    ''' returnType, to those returning that type. With grouped they sit in a "Methods" item after a
    ''' separator, else they are listed directly.
    ''' </summary>
    Friend Function MenuItems(classMenu As ClassMenu, grouped As Boolean, returnType As String) As List(Of ToolStripItem)
        Dim result As New List(Of ToolStripItem)
        Dim libraryClass As LibraryClass = classMenu.LibraryClass
        If libraryClass Is Nothing Then Return result
        Dim libExt As LibraryExt = CodeContext.Office.GetLibraryExt(classMenu.Library)
        Dim entries As New List(Of ToolStripItem)
        For Each method As Procedure In libraryClass.Methods.Values.OrderBy(Function(p) p.Name)
            If Connect.Aborted Then Throw New OperationCanceledException
            If classMenu.ProcedureNames IsNot Nothing AndAlso Not classMenu.ProcedureNames.Contains(method.Name, StringComparer.OrdinalIgnoreCase) Then Continue For
            If Not String.IsNullOrEmpty(returnType) AndAlso method.ReturnType <> returnType Then Continue For
            If classMenu.OnlyGet AndAlso String.IsNullOrEmpty(method.ReturnType) Then Continue For
            If libExt IsNot Nothing AndAlso libExt.ProcedureExcluded(libraryClass.Name, method.Name) Then Continue For
            entries.Add(CreateMenuItem(classMenu.PrepareProcedure(method), classMenu))
        Next
        If entries.Count = 0 Then Return result
        If grouped Then
            Dim group As New MenuItem("&" & Caption, IconSelector.Icon(Nothing, Caption)) With {.Type = MenuItem.MenuItemType.Group}
            group.DropDownItems.AddRange(entries.ToArray)
            result.Add(New ToolStripSeparator)
            result.Add(group)
        Else
            result.AddRange(entries)
        End If
        Return result
    End Function

    Private Shared Function CreateMenuItem(method As Procedure, classMenu As ClassMenu) As MenuItem
        Dim entry As New MenuItem("&" & method.Name, IconSelector.Icon(Nothing, method.Name)) With {
            .Type = MenuItem.MenuItemType.Procedure,
            .Procedure = method,
            .MenuClassName = classMenu.ClassName,
            .ClassName = classMenu.ClassName,
            .Library = classMenu.Library,
            .ClassVariable = classMenu.ObjectVariable(),
            .ParentClassVariable = classMenu.ParentClassVariable,
            .UseWith = classMenu.UseWith,
            .UseNewSet = classMenu.UseNewSet}
        Dim values As List(Of ToolStripItem) = ArgumentMenuItems(method, classMenu.Lists)
        If values IsNot Nothing AndAlso values.Count > 0 Then
            entry.Type = MenuItem.MenuItemType.ProcedurePopUp
            entry.DropDownItems.AddRange(values.ToArray)
        ElseIf method.HasMultipleArguments Then
            entry.Text &= MenuItem.Ellipsis
        End If
        Return entry
    End Function

    ''' <summary>
    ''' For a member named in lists ("Member" to a list name of CommandBarButtonList), one entry
    ''' per entry of that list, giving the first argument that value (quoted unless the argument
    ''' is numeric). Nothing when the member has no list.
    ''' </summary>
    Friend Shared Function ArgumentMenuItems(proc As Procedure, lists As Dictionary(Of String, String)) As List(Of ToolStripItem)
        If lists Is Nothing OrElse proc Is Nothing OrElse Not lists.ContainsKey(proc.Name) OrElse proc.Arguments.Count = 0 Then Return Nothing
        Dim argument As Argument = proc.Arguments(0)
        Dim quoted As Boolean = Not VBAHelper.IsNumericType(argument.Type)
        Dim items As New List(Of ToolStripItem)
        For Each entry As CommandBarButtonList.PopListItem In CommandBarButtonList.CreateList(lists(proc.Name))
            Dim value As String = If(quoted, """" & entry.Name & """", entry.Name)
            items.Add(New MenuItem(CommandBarButtonList.Caption(entry), IconSelector.Icon(Nothing, proc.Name)) With {
                .Type = MenuItem.MenuItemType.ArgumentValue,
                .Procedure = proc,
                .ClassName = proc.ClassName,
                .ClassVariable = proc.ClassVariable,
                .ArgumentValue = New Tuple(Of String, String)(argument.Name, value)})
        Next
        Return items
    End Function
End Class
