Option Compare Text

Imports System.IO

''' <summary>
''' Help texts of a library, read from its class files: the attributes d (description) and u
''' (help url, in the compact form MemberInfo expands) of the "Class" root, of its procedures "p"
''' and of their arguments "a".
''' </summary>
Friend Class LibraryHelp

    ''' <summary>
    ''' One entry per class file of the library folder.
    ''' </summary>
    Friend Property ClassesInfo As New List(Of MemberInfo)

    ''' <summary>
    ''' folderOrLibraryName is the library folder, or a library name under the base folder.
    ''' </summary>
    Friend Sub New(folderOrLibraryName As String)
        Dim folder = folderOrLibraryName
        If String.IsNullOrEmpty(folder) Then Return
        If Not Directory.Exists(folder) Then folder = LibraryExt.FindPath(AppSettings.BaseFolder, folderOrLibraryName)
        If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then Return
        For Each file As String In Directory.GetFiles(folder, "*.xml")
            Try
                Dim root As XElement = XDocument.Load(file).Root
                If root Is Nothing OrElse root.Name.LocalName <> "Class" Then Continue For
                ClassesInfo.Add(Info(root, If(root.Attribute("n")?.Value, Path.GetFileNameWithoutExtension(file))))
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Procedure name -> help of the procedures of a class of the library (source). Empty when
    ''' the class file is missing, e.g. for a procedure of the project.
    ''' </summary>
    Friend Shared Function GetProceduresInfo(className As String, Optional source As String = Nothing) As Dictionary(Of String, MemberInfo)
        Dim result As New Dictionary(Of String, MemberInfo)(StringComparer.OrdinalIgnoreCase)
        Dim root = ClassRoot(className, source)
        If root Is Nothing Then Return result
        For Each element As XElement In root.Elements("p")
            Dim procName = element.Attribute("n")?.Value
            If Not String.IsNullOrEmpty(procName) Then result.TryAdd(procName, Info(element, procName))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Argument name -> help of the arguments of a procedure of a class of the library.
    ''' </summary>
    Friend Shared Function GetArgumentsInfo(className As String, procedureName As String, library As String) As Dictionary(Of String, MemberInfo)
        Dim result As New Dictionary(Of String, MemberInfo)(StringComparer.OrdinalIgnoreCase)
        Dim root = ClassRoot(className, library)
        If root Is Nothing Then Return result
        Dim procElement = root.Elements("p").FirstOrDefault(Function(e) e.Attribute("n")?.Value = procedureName)
        If procElement Is Nothing Then Return result
        For Each element As XElement In procElement.Elements("a")
            Dim argName = element.Attribute("n")?.Value
            If Not String.IsNullOrEmpty(argName) Then result.TryAdd(argName, Info(element, argName))
        Next
        Return result
    End Function

    Private Shared Function ClassRoot(className As String, library As String) As XElement
        If String.IsNullOrEmpty(className) OrElse String.IsNullOrEmpty(library) OrElse library.StartsWith(Procedure.FilePointer) Then Return Nothing
        Dim folder = LibraryExt.FindPath(AppSettings.BaseFolder, library)
        Dim file = LibraryExt.FindPath(folder, className & ".xml")
        If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then Return Nothing
        Try
            Return XDocument.Load(file).Root
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function Info(element As XElement, name As String) As MemberInfo
        Return New MemberInfo With {.Name = name, .Description = element.Attribute("d")?.Value, .URL = element.Attribute("u")?.Value}
    End Function

End Class
