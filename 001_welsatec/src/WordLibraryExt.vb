Option Compare Text

''' <summary>
''' Describes the Word type library: its top-level classes, the members offered first per class
''' and the collections used in For Each suggestions.
''' </summary>
Friend Class WordLibraryExt
    Inherits ApplicationExt

    Friend Const LibName As String = "Word"

    Sub New()
        Me.ClassStrings = New Dictionary(Of String, String) From {{"Application", "Word.Application"}}
        Me.Name = LibName
        ' The same GUID as the Word reference the test host adds to each project when started with
        ' --app Word, so the two stay in step.
        Me.GUID = "{00020905-0000-0000-C000-000000000046}"
        Me.TopLevelClasses = New List(Of String) From {"Application", "Document", "Range", "Selection", Window}
        Me.CommonObjectVariableTypes = New List(Of String) From {"Document", "Range", "Paragraph"}
        ' Keyed by class name; each list holds the members offered first after an object of that
        ' class.
        Me.TopLevelProcedures = New Dictionary(Of String, List(Of String)) From {
            {"Application", New List(Of String) From {"ActiveDocument", "Documents", "Selection", ActiveWindow, "Windows"}},
            {"Document", New List(Of String) From {"Content", "Range", "Paragraphs", "Tables"}},
            {"Range", New List(Of String) From {"Paragraphs", "Words", "Sentences", "Characters"}}}
        ' Keys name either a class (Application) or an object (ActiveDocument); each list holds
        ' the collections suggested after For Each on it.
        Me.TopForEachCollections = New Dictionary(Of String, List(Of String)) From {
            {"Application", New List(Of String) From {"Documents"}},
            {"ActiveDocument", New List(Of String) From {"Paragraphs"}}}
    End Sub

    ''' <summary>
    ''' Auto-properties overriding the base's members, so the constructor can fill them.
    ''' </summary>
    Friend Overrides Property ClassStrings As Dictionary(Of String, String)
    Friend Overrides Property Name As String
    Friend Overrides Property GUID As String
    Friend Overrides Property TopLevelClasses As List(Of String)
    Friend Overrides Property CommonObjectVariableTypes As List(Of String)
    Friend Overrides Property TopLevelProcedures As Dictionary(Of String, List(Of String))
    Friend Overrides Property TopForEachCollections As Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' The base default applies only when Word is the host.
    ''' </summary>
    Friend Overrides Function SetDefault(className As String) As String
        ' Under Option Compare Text this equality ignores case, so a host named "word" still
        ' matches; any other host, or none, yields Nothing.
        If CodeContext.Office.ThisApplication IsNot Nothing AndAlso CodeContext.Office.ThisApplication.Name = Me.Name Then
            Return MyBase.SetDefault(className)
        End If
        Return Nothing
    End Function

End Class
