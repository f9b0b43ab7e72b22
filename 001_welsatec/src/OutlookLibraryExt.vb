Option Compare Text

''' <summary>
''' Describes the Outlook type library: its top-level classes and the members offered first.
''' </summary>
Friend Class OutlookLibraryExt
    Inherits ApplicationExt

    ''' <summary>
    ''' The library's name, assigned to Name in the constructor.
    ''' </summary>
    Friend Const LibName As String = "Outlook"

    Sub New()
        Me.ClassStrings = New Dictionary(Of String, String) From {{"Application", "Outlook.Application"}}
        Me.Name = LibName
        Me.GUID = "{00062FFF-0000-0000-C000-000000000046}"
        ' Application and NameSpace here also key TopLevelProcedures below; Folder and MailItem
        ' have no entry there.
        Me.TopLevelClasses = New List(Of String) From {"Application", "NameSpace", "Folder", "MailItem"}
        Me.CommonObjectVariableTypes = New List(Of String) From {"MailItem", "Folder", "NameSpace"}
        ' Each key is a class name, and its list holds member names of that class; NameSpace, for
        ' example, maps to GetDefaultFolder and Folders.
        Me.TopLevelProcedures = New Dictionary(Of String, List(Of String)) From {
            {"Application", New List(Of String) From {"Session", "GetNamespace", "ActiveExplorer", "CreateItem"}},
            {"NameSpace", New List(Of String) From {"GetDefaultFolder", "Folders"}}}
    End Sub

    ''' <summary>
    ''' Each override is an auto-property with its own storage, which the constructor above fills.
    ''' </summary>
    Friend Overrides Property ClassStrings As Dictionary(Of String, String)
    Friend Overrides Property Name As String
    Friend Overrides Property GUID As String
    Friend Overrides Property TopLevelClasses As List(Of String)
    Friend Overrides Property CommonObjectVariableTypes As List(Of String)
    Friend Overrides Property TopLevelProcedures As Dictionary(Of String, List(Of String))

End Class
