Option Compare Text

Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Describes one type library (Excel, VBA, DAO ...): its definition (names, GUID, top-level
''' classes and procedures, overridden by each library subclass) and the class information read
''' from the class files BaseFolder\&lt;Name&gt;\&lt;Class&gt;.xml and BaseFolder\&lt;Name&gt;\Enums.xml.
''' An application object (ApplicationExt) that is not itself in the library catalogue reads its
''' class information through the catalogue's instance of the same name.
''' </summary>
Friend Class LibraryExt

    ''' <summary>
    ''' File in the library folder that holds the library's enums.
    ''' </summary>
    Friend Const EnumsFileName As String = "Enums.xml"

    Private ReadOnly _lock As New Object
    Private _classes As Dictionary(Of String, LibraryClass) = Nothing
    Private _enums As List(Of EnumInfo) = Nothing
    Private _isReferenced As Boolean = False

#Region "Library definition (overridden by the library classes)"
    ''' <summary>
    ''' Key: class name; value: the class string given to New / CreateObject (e.g. "Scripting.Dictionary").
    ''' </summary>
    Friend Overridable Property ClassStrings As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Friend Overridable Property Name As String = String.Empty
    Friend Overridable Property GUID As String = String.Empty
    Friend Overridable Property IconFile As String = String.Empty
    Friend Overridable Property RootClassName As String = String.Empty
    Friend Overridable Property CommonObjectVariableTypes As List(Of String) = New List(Of String)
    Friend Overridable Property TopLevelClasses As List(Of String) = New List(Of String)
    Friend Overridable Property ConstantsEnum As List(Of String) = New List(Of String)
    Friend Overridable Property ProcedureNotUsedForCollection As List(Of String) = New List(Of String)
    Friend Overridable Property TopLevelProcedures As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))
    Friend Overridable Property TopForEachCollections As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))
    Friend Overridable Property ExcludeProceduresForType As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))
    Friend Overridable Property ExtendSetProcedures As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))
    Friend Overridable Property IsCommonLibrary As Boolean = False

    ''' <summary>
    ''' True once set, for the host application's own library, or when the active VBA project has
    ''' a reference with this library's name or GUID.
    ''' </summary>
    Friend Overridable Property IsReferenced As Boolean
        Get
            If _isReferenced Then Return True
            Try
                If CodeContext.Office.ThisApplication IsNot Nothing AndAlso
                        String.Equals(CodeContext.Office.ThisApplication.Name, Name, StringComparison.OrdinalIgnoreCase) Then Return True
            Catch
            End Try
            Return ProjectReferences(Name, GUID)
        End Get
        Set(value As Boolean)
            _isReferenced = value
        End Set
    End Property

    ''' <summary>
    ''' The object expression that stands for an instance of className by default, e.g.
    ''' ActiveWorkbook for Workbook: a property of the root class named "Active" plus the class
    ''' name, else the first "Active..." property of the root class returning the class.
    ''' Nothing when there is none.
    ''' </summary>
    Friend Overridable Function SetDefault(className As String) As String
        If String.IsNullOrEmpty(className) Then Return Nothing
        Dim root As LibraryClass = GetRootClass()
        If root Is Nothing Then Return Nothing
        Dim activeName = "Active" & className
        Dim found = root.Procedures.FirstOrDefault(Function(p) p.Name = activeName)
        If found Is Nothing Then
            found = root.Procedures.FirstOrDefault(Function(p) p.Name.StartsWith("Active") AndAlso p.ReturnType = className)
        End If
        Return found?.Name
    End Function

    ''' <summary>
    ''' The live value of a property as text, for the tooltip. Libraries without a live object
    ''' have none.
    ''' </summary>
    Friend Overridable Function GetPropertyValue(objectName As String, objectType As String, prop As Procedure, Optional argumentValue As Tuple(Of String, String) = Nothing) As String
        Return Nothing
    End Function
#End Region

#Region "Catalogue"
    ''' <summary>
    ''' Names of all known libraries (the keys of the Office catalogue).
    ''' </summary>
    Friend Shared ReadOnly Property Libraries As List(Of String)
        Get
            Return CodeContext.Office.LibraryExts.Keys.ToList()
        End Get
    End Property

    ''' <summary>
    ''' Libraries whose classes are used without the library prefix.
    ''' </summary>
    Friend Shared ReadOnly Property CommonLibraries As List(Of String)
        Get
            Return CodeContext.Office.LibraryExts.Values.Where(Function(l) l.IsCommonLibrary).Select(Function(l) l.Name).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Libraries whose collections start at index 0, so no default index 1 is proposed.
    ''' </summary>
    Friend Shared ReadOnly Property LibsWithZeroBazedIndex As New List(Of String) From {"ADODB", "DAO", "MSForms"}

    ''' <summary>
    ''' The class strings of a library (its ProgIDs), e.g. for the argument of CreateObject. An
    ''' empty name gives those of every library.
    ''' </summary>
    Friend Shared Function GetClassStrings(libraryName As String) As List(Of String)
        Dim result As New List(Of String)
        For Each l As LibraryExt In CodeContext.Office.LibraryExts.Values
            If String.IsNullOrEmpty(libraryName) OrElse String.Equals(l.Name, libraryName, StringComparison.OrdinalIgnoreCase) Then
                result.AddRange(l.ClassStrings.Values.Where(Function(s) Not result.Contains(s)))
            End If
        Next
        Return result
    End Function

    Friend ReadOnly Property IsApplication As Boolean
        Get
            Return TypeOf Me Is ApplicationExt
        End Get
    End Property

    ''' <summary>
    ''' The instance that holds the class information: the catalogue's library of the same name
    ''' when this object is not in the catalogue (the running application), else itself.
    ''' </summary>
    Private Function Source() As LibraryExt
        Dim catalogued As LibraryExt = Nothing
        If Not String.IsNullOrEmpty(Name) AndAlso Not TypeOf Me Is CurrentProjectExt Then
            CodeContext.Office.LibraryExts.TryGetValue(Name, catalogued)
        End If
        If catalogued IsNot Nothing AndAlso catalogued IsNot Me Then Return catalogued
        Return Me
    End Function
#End Region

#Region "Class information"
    ''' <summary>
    ''' The folder of the library's class files.
    ''' </summary>
    Friend Function LibraryFolder() As String
        Return FindPath(AppSettings.BaseFolder, Name)
    End Function

    ''' <summary>
    ''' Reads every class file of the library folder again. Files whose root is not "Class" are
    ''' skipped; a file that can't be read is skipped too.
    ''' </summary>
    Friend Sub LoadClassesInfo()
        Dim src = Source()
        If src IsNot Me Then
            src.LoadClassesInfo()
            Return
        End If
        Dim loaded = ReadClasses()
        LinkClasses(loaded)
        SyncLock _lock
            _classes = loaded
        End SyncLock
    End Sub

    ''' <summary>
    ''' The classes of the library folder's class files.
    ''' </summary>
    Protected Overridable Function ReadClasses() As Dictionary(Of String, LibraryClass)
        Dim loaded As New Dictionary(Of String, LibraryClass)(StringComparer.OrdinalIgnoreCase)
        Dim folder = LibraryFolder()
        If Not String.IsNullOrEmpty(folder) AndAlso Directory.Exists(folder) Then
            For Each file As String In Directory.GetFiles(folder, "*.xml").OrderBy(Function(f) f)
                Try
                    Dim root As XElement = XDocument.Load(file).Root
                    If root Is Nothing OrElse root.Name.LocalName <> "Class" Then Continue For
                    Dim cls As New LibraryClass(root, Me, file)
                    loaded.TryAdd(cls.Name, cls)
                Catch
                End Try
            Next
        End If
        Return loaded
    End Function

    ''' <summary>
    ''' Fills the information that joins the classes: which classes return a class (SetsClasses),
    ''' the collections holding it (Collections) and its related classes.
    ''' </summary>
    Protected Sub LinkClasses(classes As Dictionary(Of String, LibraryClass))
        For Each cls As LibraryClass In classes.Values
            For Each proc As Procedure In cls.Procedures
                Dim target As LibraryClass = Nothing
                If Not String.IsNullOrEmpty(proc.ReturnType) AndAlso classes.TryGetValue(StripLibrary(proc.ReturnType), target) Then
                    target.AddSetsProcedure(cls.Name, proc)
                End If
            Next
            For Each member As String In cls.Members
                Dim target As LibraryClass = Nothing
                If member <> cls.Name AndAlso classes.TryGetValue(member, target) Then
                    target.Collections.TryAdd(cls.Name, cls)
                End If
            Next
        Next
        For Each cls As LibraryClass In classes.Values
            cls.LinkRelatedClasses(classes)
        Next
    End Sub

    Private Function StripLibrary(typeName As String) As String
        If typeName.StartsWith(Name & ".", StringComparison.OrdinalIgnoreCase) Then Return typeName.Substring(Name.Length + 1)
        Return typeName
    End Function

    Private Function LoadedClasses() As Dictionary(Of String, LibraryClass)
        Dim src = Source()
        If src IsNot Me Then Return src.LoadedClasses()
        ' Class menus load in background workers, so the first load is done under the lock.
        SyncLock _lock
            If _classes Is Nothing Then LoadClassesInfo()
            Return _classes
        End SyncLock
    End Function

    ''' <summary>
    ''' The names of the library's classes.
    ''' </summary>
    Friend ReadOnly Property Classes As List(Of String)
        Get
            Return LoadedClasses().Keys.ToList()
        End Get
    End Property

    ''' <summary>
    ''' The class of the library with the name (case-insensitive), or Nothing. A name qualified
    ''' with another library, as "Excel.Range", is looked up in that library.
    ''' </summary>
    Friend Function GetClass(className As String) As LibraryClass
        If String.IsNullOrEmpty(className) Then Return Nothing
        className = StripLibrary(className)
        If className.Contains(".") Then
            Dim other = CodeContext.Office.GetLibraryExt(className.Substring(0, className.IndexOf(".")))
            If other IsNot Nothing AndAlso other IsNot Me Then Return other.GetClass(className.Substring(className.IndexOf(".") + 1))
            Return Nothing
        End If
        Dim result As LibraryClass = Nothing
        LoadedClasses().TryGetValue(className, result)
        Return result
    End Function

    Friend Function GetRootClass() As LibraryClass
        Return GetClass(RootClassName)
    End Function

    ''' <summary>
    ''' Names of the collection classes.
    ''' </summary>
    Friend ReadOnly Property Collections As List(Of String)
        Get
            Return LoadedClasses().Values.Where(Function(c) c.IsCollection).Select(Function(c) c.Name).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Classes that can be created with New / CreateObject.
    ''' </summary>
    Friend ReadOnly Property CreatableClasses As List(Of String)
        Get
            Dim result = LoadedClasses().Values.Where(Function(c) c.IsCreatable).Select(Function(c) c.Name).ToList()
            For Each key In ClassStrings.Keys
                If Not result.Contains(key) Then result.Add(key)
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Classes whose object is reached by its own name: global properties of the root class without
    ''' arguments that return the class of the same name (e.g. WorksheetFunction).
    ''' </summary>
    Friend ReadOnly Property GlobalClasses As List(Of String)
        Get
            Dim root = GetRootClass()
            If root Is Nothing Then Return New List(Of String)
            Return root.Procedures.Where(Function(p) p.IsGlobal AndAlso p.Name = StripLibrary(p.ReturnType) AndAlso p.Arguments.Count = 0).Select(Function(p) p.Name).Distinct().ToList()
        End Get
    End Property

    ''' <summary>
    ''' Global properties of the root class that return a collection of other objects (e.g.
    ''' Workbooks; not Range, a collection of ranges).
    ''' </summary>
    Friend ReadOnly Property GlobalCollections As List(Of String)
        Get
            Dim root = GetRootClass()
            If root Is Nothing Then Return New List(Of String)
            Return root.Procedures.Where(Function(p)
                                             If Not p.IsGlobal Then Return False
                                             Dim returned = GetClass(p.ReturnType)
                                             Return returned IsNot Nothing AndAlso returned.IsCollection AndAlso Not returned.Members.Contains(returned.Name)
                                         End Function).Select(Function(p) p.Name).Distinct().ToList()
        End Get
    End Property

    ''' <summary>
    ''' Classes that only one procedure of the library returns. Value: "Class.Procedure" of
    ''' that source.
    ''' </summary>
    Friend ReadOnly Property OneSourceClasses As Dictionary(Of String, String)
        Get
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each cls As LibraryClass In LoadedClasses().Values
                If cls.Name = RootClassName Then Continue For
                If cls.SetsClasses.Count = 1 AndAlso cls.SetsClasses(0).Procedures.Count = 1 Then
                    result.Add(cls.Name, cls.SetsClasses(0).ParentMenuClass & "." & cls.SetsClasses(0).Procedures.Keys.First)
                End If
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' The one-source classes whose source is a static class (a module of functions).
    ''' </summary>
    Friend ReadOnly Property StaticSourceClasses As List(Of String)
        Get
            Dim result As New List(Of String)
            For Each pair In OneSourceClasses
                Dim sourceClass = GetClass(pair.Value.Split("."c)(0))
                If sourceClass IsNot Nothing AndAlso sourceClass.IsStatic Then result.Add(pair.Key)
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Classes that are not in the type library itself, so an early-bound variable of them is
    ''' still declared As Object.
    ''' </summary>
    Friend ReadOnly Property NonNativeClasses As List(Of String)
        Get
            Return LoadedClasses().Values.Where(Function(c) c.IsNonNative).Select(Function(c) c.Name).ToList()
        End Get
    End Property

    ''' <summary>
    ''' True when the procedure is not offered on a variable of the type (ExcludeProceduresForType).
    ''' </summary>
    Friend Function ProcedureExcluded(typeName As String, procedureName As String) As Boolean
        If String.IsNullOrEmpty(typeName) OrElse ExcludeProceduresForType Is Nothing Then Return False
        Dim excluded As List(Of String) = Nothing
        If ExcludeProceduresForType.TryGetValue(typeName, excluded) Then
            Return excluded.Contains(procedureName, StringComparer.OrdinalIgnoreCase)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Help texts per class: class name -> procedure name -> MemberInfo, filled on first use.
    ''' </summary>
    Friend Property ProcHelpers As New Dictionary(Of String, Dictionary(Of String, MemberInfo))(StringComparer.OrdinalIgnoreCase)
#End Region

#Region "Enums"
    ''' <summary>
    ''' The library's enums, read from Enums.xml in its folder.
    ''' </summary>
    Friend ReadOnly Property Enums As List(Of EnumInfo)
        Get
            Dim src = Source()
            If src IsNot Me Then Return src.Enums
            If _enums Is Nothing Then LoadEnumsInfo()
            Return _enums
        End Get
    End Property

    ''' <summary>
    ''' Reads Enums.xml of the library folder: root "Enums", children "Enum n=" with members
    ''' "m n= v=". Without the file the library has no enums.
    ''' </summary>
    Friend Sub LoadEnumsInfo()
        Dim src = Source()
        If src IsNot Me Then
            src.LoadEnumsInfo()
            Return
        End If
        _enums = ReadEnums()
    End Sub

    Protected Overridable Function ReadEnums() As List(Of EnumInfo)
        Dim result As New List(Of EnumInfo)
        Dim folder = LibraryFolder()
        If Not String.IsNullOrEmpty(folder) Then
            Dim file = FindPath(folder, EnumsFileName)
            If Not String.IsNullOrEmpty(file) AndAlso IO.File.Exists(file) Then
                Try
                    For Each enumElement As XElement In XDocument.Load(file).Root.Elements("Enum")
                        Dim info As New EnumInfo With {.Name = enumElement.Attribute("n")?.Value}
                        For Each memberElement As XElement In enumElement.Elements("m")
                            info.Members.Add(New EnumMember With {.Name = memberElement.Attribute("n")?.Value, .Value = memberElement.Attribute("v")?.Value})
                        Next
                        result.Add(info)
                    Next
                Catch
                End Try
            End If
        End If
        Return result
    End Function
#End Region

#Region "Code for classes"
    ''' <summary>
    ''' The instance expression for a creatable class: "New Lib.Class" (early bound; without the
    ''' prefix for common libraries) or CreateObject("classString") when the project binds the
    ''' library late or lateBinding is given. Nothing for a class without a class string.
    ''' </summary>
    Friend Function NewClass(className As String, Optional demo As Boolean = False, Optional lateBinding As Boolean = False) As String
        Dim classString As String = Nothing
        If String.IsNullOrEmpty(className) OrElse Not ClassStrings.TryGetValue(className, classString) Then Return Nothing
        If lateBinding OrElse UsesLateBinding(demo) Then
            Return "CreateObject(""" & classString & """)"
        End If
        Return "New " & QualifiedClassName(className)
    End Function

    ''' <summary>
    ''' The default instance text of a variable of the type: NewClass for a creatable class, else
    ''' an empty string.
    ''' </summary>
    Friend Function CreateClassString(typeName As String, Optional demo As Boolean = False) As String
        If String.IsNullOrEmpty(typeName) Then Return String.Empty
        typeName = StripLibrary(typeName)
        If CreatableClasses.Contains(typeName) Then
            Dim result = NewClass(typeName, demo)
            If Not String.IsNullOrEmpty(result) Then Return result
            Return "New " & QualifiedClassName(typeName)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' The variable (Item1) and the line that declares and creates it (Item2), e.g.
    ''' ("fso", "Dim fso As Scripting.FileSystemObject: Set fso = New Scripting.FileSystemObject").
    ''' Without a variable name one is made from the class name. Nothing without a class name.
    ''' </summary>
    Friend Function CreateClassLine(Optional className As String = Nothing, Optional variableName As String = Nothing, Optional demo As Boolean = False) As Tuple(Of String, String)
        If String.IsNullOrEmpty(className) Then className = RootClassName
        If String.IsNullOrEmpty(className) Then Return Nothing
        className = StripLibrary(className)
        If String.IsNullOrEmpty(variableName) Then
            Dim declared As New List(Of String)
            Try
                declared = CodeBuilderHelper.GetExistingVariables(False).Select(Function(v) v.Name).ToList()
            Catch
            End Try
            variableName = New NewItemVariable() With {.TypeName = className, .IsReturnTypeVariable = False, .DeclaredVariables = declared, .LibraryName = Name}.Name(False)
        End If
        Dim lateBound = UsesLateBinding(demo)
        Dim declaredType = If(lateBound, "Object", QualifiedClassName(className))
        Dim instance = NewClass(className, demo, lateBound)
        If String.IsNullOrEmpty(instance) Then instance = "New " & QualifiedClassName(className)
        Return New Tuple(Of String, String)(variableName, "Dim " & variableName & " As " & declaredType & ": Set " & variableName & " = " & instance)
    End Function

    Private Function QualifiedClassName(className As String) As String
        If IsCommonLibrary OrElse TypeOf Me Is CurrentProjectExt OrElse String.IsNullOrEmpty(Name) Then Return className
        Try
            If CodeContext.Office.ThisApplication IsNot Nothing AndAlso CodeContext.Office.ThisApplication.Name = Name Then Return className
        Catch
        End Try
        Return Name & "." & className
    End Function

    Private Function UsesLateBinding(demo As Boolean) As Boolean
        If IsCommonLibrary OrElse TypeOf Me Is CurrentProjectExt Then Return False
        Try
            Return Automation.UseLateBinding(Name, "", demo)
        Catch ex As OperationCanceledException
            Throw
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The name a first-class object (document, form, control) is written with in code. The
    ''' library subclasses adapt it (Access: Forms!Name); here it is the name itself.
    ''' </summary>
    Friend Overridable Function SpecialHandlingFirstClassCitizen(citizen As FirstClassCitizen, Optional collectionName As String = Nothing) As String
        Dim src = Source()
        If src IsNot Me Then Return src.SpecialHandlingFirstClassCitizen(citizen, collectionName)
        Return citizen?.Name
    End Function

    ''' <summary>
    ''' Menu items for the library's common object types (CommonObjectVariableTypes, else its
    ''' top-level classes). The usage attribute of the menu, when it names a MenuItemType, gives
    ''' the items that type; otherwise they are class items that open the class menu.
    ''' </summary>
    Friend Function LibraryCommonTypeMenu(menuStrip As ContextMenuStrip, parentItem As ToolStripItem, usage As String) As List(Of ToolStripItem)
        Dim items As New List(Of ToolStripItem)
        Dim types As List(Of String) = CommonObjectVariableTypes
        If types Is Nothing OrElse types.Count = 0 Then types = TopLevelClasses
        If types Is Nothing Then Return items
        Dim itemType As MenuItem.MenuItemType = MenuItem.MenuItemType.Class
        Dim hasUsage = Not String.IsNullOrEmpty(usage) AndAlso [Enum].TryParse(usage, True, itemType)
        For Each typeName As String In types
            Dim item As New MenuItem("&" & typeName, IconHandling.IconSelector.Icon(Nothing, typeName)) With {
                .ClassName = typeName, .Library = Name, .Type = itemType}
            If Not hasUsage OrElse itemType = MenuItem.MenuItemType.Class Then
                ' The placeholder makes the item open as a submenu, filled when it opens.
                item.DropDownItems.Add(New ToolStripSeparator)
            End If
            items.Add(item)
        Next
        Return items
    End Function
#End Region

#Region "Live values"
    ''' <summary>
    ''' The argument to read a property with: the value chosen for it (argumentValue.Item2 when
    ''' Item1 names the property). An enum member name becomes its value, a number a number.
    ''' Nothing when no value was chosen.
    ''' </summary>
    Friend Function GetArgumentValue(prop As Procedure, argumentValue As Tuple(Of String, String)) As Object
        If prop Is Nothing OrElse argumentValue Is Nothing OrElse String.IsNullOrEmpty(argumentValue.Item2) Then Return Nothing
        If Not String.IsNullOrEmpty(argumentValue.Item1) AndAlso argumentValue.Item1 <> prop.Name Then Return Nothing
        Dim text = argumentValue.Item2.Trim()
        If prop.Arguments.Count > 0 Then
            Dim member = FindEnumMember(prop.Arguments(0).Type, text)
            If member IsNot Nothing Then text = member.Value
        End If
        Dim number As Integer
        If Integer.TryParse(text, number) Then Return number
        Return text.Trim(""""c)
    End Function

    ''' <summary>
    ''' Reads a property of a live object, with one argument when given. Nothing when the object
    ''' is Nothing or the call fails.
    ''' </summary>
    Friend Function GetObjectPropertyValue(obj As Object, propertyName As String, Optional argument As Object = Nothing) As Object
        If obj Is Nothing OrElse String.IsNullOrEmpty(propertyName) Then Return Nothing
        Try
            If argument Is Nothing Then Return CallByName(obj, propertyName, CallType.Get)
            Return CallByName(obj, propertyName, CallType.Get, argument)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A property value as it is written in code: strings quoted, Booleans True/False, dates as
    ''' #date#, numbers of an enum type as the member name, other objects by their Name. Nothing
    ''' for a value that has no text.
    ''' </summary>
    Friend Function Value2String(value As Object, returnType As String, libraryName As String) As String
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
        If TypeOf value Is String Then Return """" & CStr(value) & """"
        If TypeOf value Is Boolean Then Return If(CBool(value), "True", "False")
        If TypeOf value Is Date Then Return "#" & CDate(value).ToString("M/d/yyyy H:mm:ss", Globalization.CultureInfo.InvariantCulture) & "#"
        If IsNumeric(value) Then
            Dim numberText = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            Dim enumLibrary = If(String.IsNullOrEmpty(libraryName), Me, CodeContext.Office.GetLibraryExt(libraryName))
            If enumLibrary IsNot Nothing AndAlso Not String.IsNullOrEmpty(returnType) Then
                Dim info = enumLibrary.Enums.FirstOrDefault(Function(e) e.Name = returnType)
                Dim member = info?.Members.FirstOrDefault(Function(m) m.Value = numberText)
                If member IsNot Nothing Then Return member.Name
            End If
            Return numberText
        End If
        If TypeOf value Is Array Then Return Nothing
        Try
            Return CStr(CallByName(value, "Name", CallType.Get))
        Catch
        End Try
        Return Nothing
    End Function

    Private Function FindEnumMember(typeName As String, memberName As String) As EnumMember
        If String.IsNullOrEmpty(typeName) Then Return Nothing
        Dim enumLibrary As LibraryExt = Me
        If typeName.Contains(".") Then
            enumLibrary = CodeContext.Office.GetLibraryExt(typeName.Substring(0, typeName.IndexOf(".")))
            typeName = typeName.Substring(typeName.IndexOf(".") + 1)
        End If
        If enumLibrary Is Nothing Then Return Nothing
        Dim info = enumLibrary.Enums.FirstOrDefault(Function(e) e.Name = typeName)
        Return info?.Members.FirstOrDefault(Function(m) m.Name = memberName)
    End Function
#End Region

#Region "Helpers"
    ''' <summary>
    ''' True when the active project has a reference with the name or GUID.
    ''' </summary>
    Private Shared Function ProjectReferences(libraryName As String, libraryGuid As String) As Boolean
        Try
            Dim project = CodeContext.CodeContext.CurrentVBE?.ActiveVBProject
            If project Is Nothing Then Return False
            Dim references = project.References
            For i As Integer = 1 To references.Count
                Dim reference As Reference = references.Item(i)
                If String.Equals(reference.Name, libraryName, StringComparison.OrdinalIgnoreCase) Then Return True
                If Not String.IsNullOrEmpty(libraryGuid) AndAlso String.Equals(reference.Guid, libraryGuid, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' folder\name with the name matched without case (the files may come from a case-blind
    ''' file system). The plain combination when nothing matches.
    ''' </summary>
    Friend Shared Function FindPath(folder As String, name As String) As String
        If String.IsNullOrEmpty(folder) OrElse String.IsNullOrEmpty(name) Then Return Nothing
        Dim path = IO.Path.Combine(folder, name)
        If File.Exists(path) OrElse Directory.Exists(path) OrElse Not Directory.Exists(folder) Then Return path
        Try
            Dim match = Directory.EnumerateFileSystemEntries(folder).FirstOrDefault(Function(e) String.Equals(IO.Path.GetFileName(e), name, StringComparison.OrdinalIgnoreCase))
            If match IsNot Nothing Then Return match
        Catch
        End Try
        Return path
    End Function
#End Region

End Class
