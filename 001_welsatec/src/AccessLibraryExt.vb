Option Compare Text

''' <summary>
''' Describes the Access type library: its top-level classes, the members offered first, and how
''' forms and reports are written in code (Forms!Name, Reports!Name).
''' </summary>
Friend Class AccessLibraryExt
    Inherits ApplicationExt

    Friend Const LibName As String = "Access"

    Sub New()
        Me.ClassStrings = New Dictionary(Of String, String) From {{"Application", "Access.Application"}}
        Me.Name = LibName
        Me.GUID = "{4AFFC9A0-5F99-101B-AF4E-00AA003F0F07}"
        Me.TopLevelClasses = New List(Of String) From {"Application", "Form", "Report", "DoCmd"}
        Me.CommonObjectVariableTypes = New List(Of String) From {"Form", "Report", "Control"}
        Me.TopLevelProcedures = New Dictionary(Of String, List(Of String)) From {
            {"Application", New List(Of String) From {"Forms", "Reports", "DoCmd", "CurrentProject", "CurrentDb", "Screen"}},
            {"Form", New List(Of String) From {"Controls", "RecordSource", "Recordset"}},
            {"Report", New List(Of String) From {"Controls", "RecordSource"}}}
        Me.TopForEachCollections = New Dictionary(Of String, List(Of String)) From {
            {"Application", New List(Of String) From {"Forms", "Reports"}}}
    End Sub

    Friend Overrides Property ClassStrings As Dictionary(Of String, String)
    Friend Overrides Property Name As String
    Friend Overrides Property GUID As String
    Friend Overrides Property TopLevelClasses As List(Of String)
    Friend Overrides Property CommonObjectVariableTypes As List(Of String)
    Friend Overrides Property TopLevelProcedures As Dictionary(Of String, List(Of String))
    Friend Overrides Property TopForEachCollections As Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' The base default applies only when Access is the host.
    ''' </summary>
    Friend Overrides Function SetDefault(className As String) As String
        If CodeContext.Office.ThisApplication IsNot Nothing AndAlso CodeContext.Office.ThisApplication.Name = Me.Name Then
            Return MyBase.SetDefault(className)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A form or report is written through its collection: Forms!Name, Reports![Some Name]. The
    ''' collection comes from collectionName or, for a module of a form or report, from its prefix
    ''' Form_ / Report_. Other names stay as they are.
    ''' </summary>
    Friend Overrides Function SpecialHandlingFirstClassCitizen(citizen As FirstClassCitizen, Optional collectionName As String = Nothing) As String
        If citizen Is Nothing Then Return Nothing
        Dim objectName As String = If(citizen.ObjectName, citizen.Name)
        If String.IsNullOrEmpty(collectionName) Then
            If citizen.Name.StartsWith("Form_") Then
                collectionName = "Forms"
                objectName = citizen.Name.Substring("Form_".Length)
            ElseIf citizen.Name.StartsWith("Report_") Then
                collectionName = "Reports"
                objectName = citizen.Name.Substring("Report_".Length)
            Else
                Return citizen.Name
            End If
        End If
        If objectName.Any(Function(c) Not (Char.IsLetterOrDigit(c) OrElse c = "_"c)) Then objectName = "[" & objectName & "]"
        Return collectionName & "!" & objectName
    End Function

End Class
