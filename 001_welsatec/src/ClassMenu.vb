Option Compare Text
Imports System.Windows.Forms
Imports welsatec.IconHandling

''' <summary>
''' The menu of one library class: its methods (ClassMethods), properties (ClassProperties), the
''' collections that hold it with their For Each entries (CollectionMenu), its related classes
''' (ClassRelatedClasses), and the Set and With entries for a variable of the class (ClassSet,
''' ClassWith). The class comes from its library, or from its class file
''' &lt;Library&gt;\&lt;Class&gt;.xml. GetMenuItem gives the class's own item; MenuItems its
''' entries, built once.
''' </summary>
Friend Class ClassMenu

    ''' <summary>
    ''' Which parts are listed inline instead of in a group item.
    ''' </summary>
    Friend Enum CompactMenuType
        None
        Methods
        Properties
        Both
    End Enum

    ''' <summary>
    ''' A part with at most this many entries is listed inline.
    ''' </summary>
    Private Const CompactLimit As Integer = 8

    Private _library As String = Nothing
    Private _className As String = Nothing
    Private _menuItems As List(Of ToolStripItem) = Nothing
    Private _procedureNames As List(Of String) = Nothing
    Private _lists As Dictionary(Of String, String) = Nothing
    Private _defaults As Dictionary(Of String, String) = Nothing
    Private _mini As Boolean = False
    Private _singleItem As Boolean = False

    Friend Property LibraryClass As LibraryClass = Nothing
    Friend Property FileName As String = Nothing
    Friend Property ClassVariable As Variable = Nothing
    Friend Property ParentClassName As String = Nothing
    Friend Property ParentClassVariable As Variable = Nothing
    ''' <summary>
    ''' The procedure whose result is the object this menu is for.
    ''' </summary>
    Friend Property ClassReturningProcedure As Procedure = Nothing
    Friend Property FragmentFolder As String = Nothing
    Friend Property UseWith As Boolean = False
    Friend Property UseNewSet As Boolean = False
    Friend Property NoWith As Boolean = False
    Friend Property NoSet As Boolean = False
    Friend Property NoForEach As Boolean = False
    ''' <summary>
    ''' Of the properties only the writable ones, as Let/Set entries (a statement starts here).
    ''' </summary>
    Friend Property OnlyLet As Boolean = False
    ''' <summary>
    ''' Only members that return a value.
    ''' </summary>
    Friend Property OnlyGet As Boolean = False
    Friend Property OnlyMethodsAndProperties As Boolean = False
    ''' <summary>
    ''' The class's own menu item, made by GetMenuItem.
    ''' </summary>
    Friend Property MenuItem As MenuItem = Nothing
    Friend Property ClassWith As New ClassWith
    Friend Property ClassDeclare As New ClassDeclare
    Friend Property ClassMethods As New ClassMethods
    ''' <summary>
    ''' The With entries, set by ClassWith.
    ''' </summary>
    Friend Property WithMenuItems As List(Of ToolStripItem) = Nothing

    Friend Sub New()
    End Sub

    Friend Sub New(libraryClass As LibraryClass)
        Me.LibraryClass = libraryClass
        If libraryClass IsNot Nothing Then FileName = libraryClass.FileName
    End Sub

    ''' <summary>
    ''' The class of a class file; its folder names the library.
    ''' </summary>
    Friend Sub New(file As String)
        FileName = file
        Dim libraryName As String = IO.Path.GetFileName(IO.Path.GetDirectoryName(file))
        Dim libExt As LibraryExt = CodeContext.Office.GetLibraryExt(libraryName)
        If libExt IsNot Nothing Then LibraryClass = libExt.GetClass(IO.Path.GetFileNameWithoutExtension(file))
        If LibraryClass Is Nothing Then
            If Not IO.File.Exists(file) Then Throw New IO.FileNotFoundException("Class file not found", file)
            LibraryClass = New LibraryClass(XDocument.Load(file).Root, libExt, file)
        End If
        If libExt Is Nothing Then _library = libraryName
    End Sub

    ''' <summary>
    ''' A class menu built at once: MenuItem holds its entries. procedures (comma-separated) limits
    ''' the members listed; lists ("Member=ListName;...") gives members a drop-down of the named
    ''' list's entries as argument values (see CommandBarButtonList); defaults
    ''' ("Argument=Value;...") presets argument values; mini lists every part inline.
    ''' </summary>
    Friend Sub New(file As String, parentClassName As String, procedures As String, defaults As String, lists As String,
                   fragmentFolder As String, singleItem As Boolean, objectVariableName As String, mini As Boolean,
                   classVariable As Variable, classReturningProcedure As Procedure, parentClassVariable As Variable,
                   useWith As Boolean, useNewSet As Boolean)
        Me.New(file)
        Me.ParentClassName = parentClassName
        If Not String.IsNullOrEmpty(procedures) Then
            _procedureNames = procedures.Split(","c).Select(Function(s) s.Trim).Where(Function(s) s.Length > 0).ToList
        End If
        _defaults = ParsePairs(defaults)
        _lists = ParsePairs(lists)
        Me.FragmentFolder = fragmentFolder
        _singleItem = singleItem
        _mini = mini
        Me.ClassVariable = classVariable
        Me.ClassReturningProcedure = classReturningProcedure
        Me.ParentClassVariable = parentClassVariable
        Me.UseWith = useWith
        Me.UseNewSet = useNewSet
        GetMenuItem(objectVariableName)
        MenuItem.DropDownItems.Clear()
        MenuItem.DropDownItems.AddRange(MenuItems.ToArray)
        SetEventForEnabled()
    End Sub

    Private Shared Function ParsePairs(text As String) As Dictionary(Of String, String)
        If String.IsNullOrEmpty(text) Then Return Nothing
        Dim pairs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair As String In text.Split(";"c)
            Dim i As Integer = pair.IndexOf("="c)
            If i > 0 Then pairs(pair.Substring(0, i).Trim) = pair.Substring(i + 1).Trim
        Next
        Return pairs
    End Function

    Friend Property ClassName As String
        Get
            If String.IsNullOrEmpty(_className) AndAlso LibraryClass IsNot Nothing Then Return LibraryClass.Name
            Return _className
        End Get
        Set(value As String)
            _className = value
        End Set
    End Property

    Friend Property Library As String
        Get
            If String.IsNullOrEmpty(_library) AndAlso LibraryClass IsNot Nothing Then Return LibraryClass.LibraryName
            Return _library
        End Get
        Set(value As String)
            _library = value
        End Set
    End Property

    Friend ReadOnly Property XML As XElement
        Get
            Return LibraryClass?.XML
        End Get
    End Property

    ''' <summary>
    ''' The procedure elements ("p") of the class file.
    ''' </summary>
    Friend Function ProcXElements() As List(Of XElement)
        If XML Is Nothing Then Return New List(Of XElement)
        Return XML.Elements("p").ToList
    End Function

    Friend ReadOnly Property IsStatic As Boolean
        Get
            Return LibraryClass IsNot Nothing AndAlso LibraryClass.IsStatic
        End Get
    End Property

    Friend ReadOnly Property IsStaticSource As Boolean
        Get
            Return LibraryClass IsNot Nothing AndAlso LibraryClass.IsStaticSource
        End Get
    End Property

    Friend ReadOnly Property IsCreatable As Boolean
        Get
            Return LibraryClass IsNot Nothing AndAlso LibraryClass.IsCreatable
        End Get
    End Property

    ''' <summary>
    ''' True for a class whose members are used without an object (a global class of its library).
    ''' </summary>
    Friend ReadOnly Property IsGlobal As Boolean
        Get
            Dim libExt As LibraryExt = CodeContext.Office.GetLibraryExt(Library)
            Return libExt IsNot Nothing AndAlso libExt.GlobalClasses.Contains(ClassName, StringComparer.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' The classes with a member that returns this class.
    ''' </summary>
    Friend ReadOnly Property ParentClasses As List(Of String)
        Get
            If LibraryClass Is Nothing Then Return New List(Of String)
            Return LibraryClass.SetsClasses.Select(Function(s) s.ParentMenuClass).Where(Function(s) Not String.IsNullOrEmpty(s)).ToList
        End Get
    End Property

    ''' <summary>
    ''' The collections holding this class, each with the classes that return that collection.
    ''' </summary>
    Friend ReadOnly Property Collections As Dictionary(Of String, List(Of String))
        Get
            Dim result As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
            If LibraryClass IsNot Nothing Then
                For Each collection As LibraryClass In LibraryClass.Collections.Values
                    result(collection.Name) = collection.SetsClasses.Select(Function(s) s.ParentMenuClass).ToList
                Next
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' The variable whose members the menu inserts: the class variable, or for a class reached
    ''' through a member (ClassReturningProcedure) that member of it, e.g. "rng.Cells", or just
    ''' "ActiveSheet" on the library's root class.
    ''' </summary>
    Friend Function ObjectVariable() As Variable
        If ClassReturningProcedure Is Nothing OrElse ClassVariable Is Nothing Then Return ClassVariable
        Dim name As String = ClassReturningProcedure.Name
        If ClassReturningProcedure.HasSingleArgument AndAlso ClassReturningProcedure.Arguments(0).Value IsNot Nothing Then
            name &= "(" & CStr(ClassReturningProcedure.Arguments(0).Value) & ")"
        End If
        If Not ClassVariable.IsPseudoLibraryRootClassVariable Then name = ClassVariable.Name & "." & name
        Return New Variable With {.Name = name, .Type = ClassName, .Library = ClassVariable.Library}
    End Function

    Friend ReadOnly Property ObjectVariableName As String
        Get
            Return ObjectVariable()?.Name
        End Get
    End Property

    ''' <summary>
    ''' The members the menu is limited to, Nothing for all.
    ''' </summary>
    Friend ReadOnly Property ProcedureNames As List(Of String)
        Get
            Return _procedureNames
        End Get
    End Property

    Friend ReadOnly Property Lists As Dictionary(Of String, String)
        Get
            Return _lists
        End Get
    End Property

    ''' <summary>
    ''' The procedure as the menu offers it: with the preset argument values applied to a copy.
    ''' </summary>
    Friend Function PrepareProcedure(procedure As Procedure) As Procedure
        If _defaults Is Nothing OrElse procedure.Arguments Is Nothing OrElse Not procedure.Arguments.Any(Function(a) _defaults.ContainsKey(a.Name)) Then Return procedure
        Dim copy As Procedure = CType(procedure.Clone, Procedure)
        For Each argument As Argument In copy.Arguments
            If _defaults.ContainsKey(argument.Name) Then argument.Value = _defaults(argument.Name)
        Next
        Return copy
    End Function

    Friend Function GetCompactMenuType() As CompactMenuType
        If _mini OrElse _singleItem OrElse OnlyMethodsAndProperties OrElse _procedureNames IsNot Nothing Then Return CompactMenuType.Both
        If LibraryClass Is Nothing Then Return CompactMenuType.Both
        Dim methodsInline As Boolean = LibraryClass.Methods.Count <= CompactLimit
        Dim propertiesInline As Boolean = LibraryClass.Properties.Count <= CompactLimit
        If methodsInline AndAlso propertiesInline Then Return CompactMenuType.Both
        If methodsInline Then Return CompactMenuType.Methods
        If propertiesInline Then Return CompactMenuType.Properties
        Return CompactMenuType.None
    End Function

    ''' <summary>
    ''' The class's own item, named after variableName or else the class. Its entries are filled
    ''' when it opens (MenuItem.MenuItemDropDownOpening), or by VariableMenuDropDownOpening.
    ''' </summary>
    Friend Function GetMenuItem(Optional variableName As String = Nothing) As MenuItem
        Dim caption As String = If(String.IsNullOrEmpty(variableName), ClassName, variableName)
        MenuItem = New MenuItem("&" & caption, IconSelector.Icon(Nothing, ClassName)) With {
            .Type = MenuItem.MenuItemType.Class,
            .ClassName = ClassName,
            .Library = Library,
            .LibraryClass = LibraryClass,
            .ClassVariable = ClassVariable,
            .ParentClassName = ParentClassName,
            .ParentClassVariable = ParentClassVariable,
            .ClassReturningProcedure = ClassReturningProcedure,
            .UseWith = UseWith,
            .UseNewSet = UseNewSet,
            .FragmentFolder = FragmentFolder,
            .MyOwner = Me}
        MenuItem.DropDownItems.Add(New ToolStripSeparator)
        AppMenu.Store(Me)
        Return MenuItem
    End Function

    ''' <summary>
    ''' The entries of the menu, built on first use.
    ''' </summary>
    Friend ReadOnly Property MenuItems As List(Of ToolStripItem)
        Get
            If _menuItems Is Nothing Then _menuItems = BuildMenuItems(OnlyMethodsAndProperties)
            Return _menuItems
        End Get
    End Property

    ''' <summary>
    ''' With onlyMembers only the methods and properties, as used inside a With block.
    ''' </summary>
    Friend Function GetMenuItems(onlyMembers As Boolean) As List(Of ToolStripItem)
        If onlyMembers Then Return BuildMenuItems(True)
        Return MenuItems
    End Function

    Private Function BuildMenuItems(onlyMembers As Boolean) As List(Of ToolStripItem)
        Dim items As New List(Of ToolStripItem)
        If LibraryClass Is Nothing Then Return items
        Dim compact As CompactMenuType = GetCompactMenuType()

        AddGroup(items, ClassMethods.MenuItems(Me, compact <> CompactMenuType.Methods AndAlso compact <> CompactMenuType.Both, Nothing))
        AddGroup(items, New ClassProperties(ObjectVariable(), UseWith, UseNewSet).MenuItems(Me))
        If onlyMembers OrElse _procedureNames IsNot Nothing Then Return items

        If Not NoForEach Then
            For Each collection As LibraryClass In LibraryClass.Collections.Values
                If Connect.Aborted Then Throw New OperationCanceledException
                items.AddRange(New CollectionMenu().MenuItems(collection, Me))
            Next
        End If
        If XML IsNot Nothing Then items.AddRange(New ClassRelatedClasses(ObjectVariable(), UseWith, UseNewSet).MenuItems(Me))
        AddGroup(items, ClassDeclare.MenuItems(Me))
        If Not NoSet Then AddGroup(items, New ClassSet().MenuItems(Me))
        If Not NoWith AndAlso ObjectVariable() IsNot Nothing AndAlso Not ObjectVariable().IsPseudoLibraryRootClassVariable Then
            ClassWith = New ClassWith With {.ClassMenu = Me, .ClassName = ClassName, .Library = Library, .Caption = "With"}
            AddGroup(items, ClassWith.MenuItems(Me))
        End If
        Return items
    End Function

    ''' <summary>
    ''' Adds a part after a separator, when it has entries; the first part gets none.
    ''' </summary>
    Private Shared Sub AddGroup(items As List(Of ToolStripItem), part As List(Of ToolStripItem))
        If part Is Nothing OrElse part.Count = 0 Then Exit Sub
        Dim first As Integer = 0
        If items.Count = 0 Then
            While first < part.Count AndAlso TypeOf part(first) Is ToolStripSeparator
                first += 1
            End While
        ElseIf Not TypeOf items(items.Count - 1) Is ToolStripSeparator AndAlso Not TypeOf part(0) Is ToolStripSeparator Then
            items.Add(New ToolStripSeparator)
        End If
        items.AddRange(part.Skip(first))
    End Sub

    ''' <summary>
    ''' ClassSet's entries, from the Set sources of the class file ("Set/sc" elements holding "p"
    ''' procedure elements).
    ''' </summary>
    Friend Function GetMenuElements(elements As IEnumerable(Of XElement)) As List(Of ToolStripItem)
        Dim items As New List(Of ToolStripItem)
        For Each element As XElement In elements
            Dim procedure As Procedure = Nothing
            Try
                procedure = ProcedureParser.Parse(element, Me)
            Catch
                ' An element that is no procedure gives no entry.
            End Try
            If procedure Is Nothing OrElse String.IsNullOrEmpty(procedure.Name) Then Continue For
            items.Add(New MenuItem("&" & procedure.Name, IconSelector.Icon(Nothing, procedure.Name)) With {
                .Procedure = procedure,
                .Type = MenuItem.MenuItemType.Procedure,
                .MenuClassName = ClassName,
                .ClassVariable = ClassVariable,
                .Library = Library})
        Next
        Return items
    End Function

    ''' <summary>
    ''' Fills the item that opens (the class's own item, or a popup standing in for it) with the
    ''' menu's entries, when it holds nothing or only its placeholder.
    ''' </summary>
    Friend Sub VariableMenuDropDownOpening(sender As Object, e As EventArgs)
        Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing Then Exit Sub
        If item.DropDownItems.Count = 0 OrElse (item.DropDownItems.Count = 1 AndAlso TypeOf item.DropDownItems(0) Is ToolStripSeparator) Then
            item.DropDownItems.Clear()
            item.DropDownItems.AddRange(MenuItems.ToArray)
            SetEventForEnabled()
        End If
    End Sub

    ''' <summary>
    ''' Fills the With entry with the members of the class, written as ".Member" inside a With
    ''' block on the entry's variable.
    ''' </summary>
    Friend Sub WithMenuDropDownOpening(sender As Object, e As EventArgs)
        Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing Then Exit Sub
        If item.DropDownItems.Count = 1 AndAlso TypeOf item.DropDownItems(0) Is ToolStripSeparator Then
            Dim withMenu As New ClassMenu(LibraryClass) With {.ClassVariable = ClassVariable, .Library = Library, .UseWith = True,
                                                               .NoWith = True, .NoSet = True, .NoForEach = NoForEach}
            item.DropDownItems.Clear()
            item.DropDownItems.AddRange(withMenu.GetMenuItems(True).ToArray)
        End If
    End Sub

    ''' <summary>
    ''' Lets the entries be enabled by the rules of the cursor position each time their menu opens:
    ''' with ruleAllow each entry follows that rule, else the rule its kind needs.
    ''' </summary>
    Friend Sub SetEventForEnabled(Optional items As List(Of ToolStripItem) = Nothing, Optional ruleAllow As String = Nothing)
        If items Is Nothing Then items = MenuItems
        For Each item As ToolStripItem In items
            Dim entry As MenuItem = TryCast(item, MenuItem)
            If entry Is Nothing Then Continue For
            Dim rule As String = If(ruleAllow, RuleOfType(entry.Type))
            If Not String.IsNullOrEmpty(rule) Then entry.AddEnabledHandler(rule)
        Next
    End Sub

    ''' <summary>
    ''' Called when the class's item opens: the entries are enabled for the cursor position.
    ''' </summary>
    Friend Sub DropDownOpened()
        If MenuItem Is Nothing Then Exit Sub
        For Each item As ToolStripItem In MenuItem.DropDownItems
            Dim entry As MenuItem = TryCast(item, MenuItem)
            If entry Is Nothing Then Continue For
            Select Case RuleOfType(entry.Type)
                Case "AllowInsertWith"
                    entry.Enabled = RuleAllow.InsertWith
                Case "AllowInsertSet"
                    entry.Enabled = RuleAllow.InsertSet
                Case "AllowInsertFor"
                    entry.Enabled = RuleAllow.InsertFor
                Case "AllowInsertFragment"
                    entry.Enabled = RuleAllow.InsertFragment
            End Select
        Next
    End Sub

    Private Shared Function RuleOfType(type As MenuItem.MenuItemType) As String
        Select Case type
            Case MenuItem.MenuItemType.WithVariable, MenuItem.MenuItemType.WithGroup, MenuItem.MenuItemType.WithCode
                Return "AllowInsertWith"
            Case MenuItem.MenuItemType.SetGroup, MenuItem.MenuItemType.SetCode, MenuItem.MenuItemType.SetVariable, MenuItem.MenuItemType.NewSetGroup
                Return "AllowInsertSet"
            Case MenuItem.MenuItemType.ForEachRoot, MenuItem.MenuItemType.ForEachCode, MenuItem.MenuItemType.ForEachGroup
                Return "AllowInsertFor"
            Case MenuItem.MenuItemType.FragmentsGroup, MenuItem.MenuItemType.FragmentCode, MenuItem.MenuItemType.InsertFragment
                Return "AllowInsertFragment"
        End Select
        Return Nothing
    End Function
End Class

''' <summary>
''' The Declare entry of a class menu opened for the class itself (no variable): it replaces the
''' line with a declaration of a variable of the class.
''' </summary>
Friend Class ClassDeclare
    Friend Property Items As New List(Of ToolStripItem)

    Friend Function MenuItems(classMenu As ClassMenu) As List(Of ToolStripItem)
        Items.Clear()
        If classMenu.ClassVariable Is Nothing AndAlso Not classMenu.IsStatic AndAlso Not classMenu.IsStaticSource Then
            Items.Add(New MenuItem("&Declare " & classMenu.ClassName, IconSelector.Icon(Nothing, "Variable")) With {
                .Type = MenuItem.MenuItemType.DeclareCode,
                .ClassName = classMenu.ClassName,
                .Library = classMenu.Library})
        End If
        Return Items
    End Function
End Class
