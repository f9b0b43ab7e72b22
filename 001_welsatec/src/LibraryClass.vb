Option Compare Text

''' <summary>
''' One class of a type library, read from its class file &lt;Library&gt;\&lt;Class&gt;.xml.
''' The root element is "Class" with the attributes n (name), m (the classes a collection holds,
''' comma-separated; the first is the class of its items), cr="True" (creatable), pc (the parent
''' class), IsStatic / IsStaticSource="True" (a module of functions), NonNative="True" (declared
''' As Object even when early bound), d / u (help text and url, see LibraryHelp). Its children
''' are the procedures "p" (see ProcedureParser), the related classes "rc n=" and the set
''' sources "Set/sc". The library fills SetsClasses, Collections and RelatedClasses once all
''' its classes are read.
''' </summary>
Friend Class LibraryClass

    Friend Property Name As String = String.Empty
    Friend Property LibraryName As String = String.Empty
    Friend Property Library As LibraryExt = Nothing
    ''' <summary>
    ''' The class file the class was read from.
    ''' </summary>
    Friend Property FileName As String = Nothing
    ''' <summary>
    ''' The class file's root element.
    ''' </summary>
    Friend Property XML As XElement = Nothing
    ''' <summary>
    ''' The element that holds the additional menu definitions of the class (its Set sources).
    ''' </summary>
    Friend Property AddElement As XElement = Nothing
    Friend Property Procedures As New List(Of Procedure)
    Friend Property Properties As New Dictionary(Of String, Procedure)(StringComparer.OrdinalIgnoreCase)
    Friend Property Methods As New Dictionary(Of String, Procedure)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' For a collection, the classes of its items; the first is the usual one.
    ''' </summary>
    Friend Property Members As New List(Of String)
    Friend Property DefaultMember As String = Nothing
    Friend Property IsCreatable As Boolean = False
    Friend Property IsStatic As Boolean = False
    Friend Property IsStaticSource As Boolean = False
    Friend Property IsNonNative As Boolean = False
    Friend Property ParentClassName As String = Nothing
    ''' <summary>
    ''' The classes with procedures that return this class, each with those procedures.
    ''' </summary>
    Friend Property SetsClasses As New List(Of SetsClass)
    ''' <summary>
    ''' The collection classes that hold this class, by name.
    ''' </summary>
    Friend Property Collections As New Dictionary(Of String, LibraryClass)(StringComparer.OrdinalIgnoreCase)
    Friend Property RelatedClasses As New List(Of RelatedClass)

    Friend Sub New()
    End Sub

    Friend Sub New(root As XElement, library As LibraryExt, Optional file As String = Nothing)
        Me.XML = root
        Me.AddElement = root
        Me.FileName = file
        Me.Library = library
        Me.LibraryName = library?.Name
        Me.Name = If(root.Attribute("n")?.Value, IO.Path.GetFileNameWithoutExtension(file))
        If root.Attribute("m") IsNot Nothing Then
            Members = root.Attribute("m").Value.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0).ToList()
        End If
        IsCreatable = IsTrue(root, "cr") OrElse (library IsNot Nothing AndAlso library.ClassStrings IsNot Nothing AndAlso library.ClassStrings.ContainsKey(Name))
        IsStatic = IsTrue(root, "IsStatic")
        IsStaticSource = IsTrue(root, "IsStaticSource")
        IsNonNative = IsTrue(root, "NonNative")
        ParentClassName = root.Attribute("pc")?.Value
        For Each element As XElement In root.Elements("p")
            Try
                AddProcedure(ProcedureParser.Parse(element, LibraryName, Name, IsStatic, IsStaticSource))
            Catch
                ' An element without a name is not a procedure.
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Adds a procedure to Procedures and, by its kind, to Properties or Methods (the first of a
    ''' name is kept there). The first procedure marked as default member gives DefaultMember.
    ''' </summary>
    Friend Sub AddProcedure(proc As Procedure)
        Procedures.Add(proc)
        If proc.Kind = CodeContext.CodeContext.ptProcedureType.ptProperty Then
            Properties.TryAdd(proc.Name, proc)
        Else
            Methods.TryAdd(proc.Name, proc)
        End If
        If proc.IsDefaultMemeber AndAlso String.IsNullOrEmpty(DefaultMember) Then DefaultMember = proc.Name
    End Sub

    Friend ReadOnly Property IsCollection As Boolean
        Get
            Return Members.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' The class of a collection's items; Nothing for a class that is no collection.
    ''' </summary>
    Friend ReadOnly Property DefaultClassMember As String
        Get
            Return Members.FirstOrDefault()
        End Get
    End Property

    ''' <summary>
    ''' The properties the library lists first for this class (its TopLevelProcedures entry).
    ''' </summary>
    Friend ReadOnly Property TopProperties As List(Of String)
        Get
            Dim top As List(Of String) = Nothing
            If Library IsNot Nothing AndAlso Library.TopLevelProcedures IsNot Nothing AndAlso Library.TopLevelProcedures.TryGetValue(Name, top) Then Return top
            Return New List(Of String)
        End Get
    End Property

    ''' <summary>
    ''' The properties (with includeMethods also the functions) that return one of the types. With
    ''' isArray only those that can return an array (ReturnsArray or Variant).
    ''' </summary>
    Friend Function GetClassProperties(typeNames As List(Of String), Optional includeMethods As Boolean = False, Optional isArray As Boolean = False) As IEnumerable(Of Procedure)
        Return Procedures.Where(Function(p) (p.Kind = CodeContext.CodeContext.ptProcedureType.ptProperty OrElse
                                              (includeMethods AndAlso p.Kind = CodeContext.CodeContext.ptProcedureType.ptFunction)) AndAlso
                                             typeNames IsNot Nothing AndAlso typeNames.Any(Function(t) t = p.ReturnType) AndAlso
                                             (Not isArray OrElse p.ReturnsArray OrElse p.ReturnType = "Variant"))
    End Function

    ''' <summary>
    ''' Records that a procedure of parentClassName returns this class.
    ''' </summary>
    Friend Sub AddSetsProcedure(parentClassName As String, proc As Procedure)
        Dim sets As SetsClass = SetsClasses.FirstOrDefault(Function(s) s.ParentMenuClass = parentClassName)
        If sets Is Nothing Then
            sets = New SetsClass With {.ParentMenuClass = parentClassName}
            SetsClasses.Add(sets)
        End If
        sets.Procedures.TryAdd(proc.Name, proc)
        sets.Count = sets.Procedures.Count
    End Sub

    ''' <summary>
    ''' Builds RelatedClasses from the "rc" elements: for each related class, the procedures of this
    ''' class that return it (SetsProcedures) and those that return a collection of it, or the
    ''' related collection itself or another one holding the same classes (CollectionProcedures).
    ''' </summary>
    Friend Sub LinkRelatedClasses(classes As Dictionary(Of String, LibraryClass))
        RelatedClasses = New List(Of RelatedClass)
        If XML Is Nothing Then Return
        For Each element As XElement In XML.Elements("rc")
            Dim relatedName = element.Attribute("n")?.Value
            If String.IsNullOrEmpty(relatedName) OrElse RelatedClasses.Any(Function(r) r.Name = relatedName) Then Continue For
            Dim related As New RelatedClass With {.Name = relatedName}
            Dim relatedLibraryClass As LibraryClass = Nothing
            classes.TryGetValue(relatedName, relatedLibraryClass)
            For Each proc As Procedure In Procedures
                If String.IsNullOrEmpty(proc.ReturnType) Then Continue For
                If proc.ReturnType = relatedName Then related.SetsProcedures.TryAdd(proc.Name, proc)
                Dim returned As LibraryClass = Nothing
                If classes.TryGetValue(proc.ReturnType, returned) AndAlso returned.IsCollection AndAlso
                        (returned.Name = relatedName OrElse returned.Members.Contains(relatedName, StringComparer.OrdinalIgnoreCase) OrElse
                         (relatedLibraryClass IsNot Nothing AndAlso returned.Name <> Name AndAlso returned.Members.Intersect(relatedLibraryClass.Members, StringComparer.OrdinalIgnoreCase).Any())) Then
                    related.CollectionProcedures.TryAdd(proc.Name, proc)
                End If
            Next
            RelatedClasses.Add(related)
        Next
    End Sub

    Private Shared Function IsTrue(element As XElement, attributeName As String) As Boolean
        Return String.Equals(element.Attribute(attributeName)?.Value, "True", StringComparison.OrdinalIgnoreCase)
    End Function

End Class
