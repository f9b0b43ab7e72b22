Option Compare Text

Imports System.Text.RegularExpressions
Imports Microsoft.Vbe.Interop

''' <summary>
''' Finds enums: those of a library (LibraryExt.Enums, read from its class data) and those the
''' VBA project declares in its modules ("[Public|Private] Enum Name" ... "End Enum"). A member
''' without a value gets the previous value plus one (the first 0), as VBA numbers them; the
''' hidden members [_First] and [_Last] are not listed but set FirstLast.
''' </summary>
Friend Class EnumsInfo

    ''' <summary>
    ''' The public enums of the project, cached by the callers (Nothing until they fill it).
    ''' </summary>
    Friend Shared PublicProjectEnums As List(Of EnumInfo) = Nothing

    Private Shared ReadOnly EnumStart As New Regex("^\s*(?:(Public|Private)\s+)?Enum\s+(\w+)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly EnumEnd As New Regex("^\s*End\s+Enum\b", RegexOptions.IgnoreCase)
    Private Shared ReadOnly MemberLine As New Regex("^\s*(\[[^\]]+\]|\w+)\s*(?:=\s*(.+?))?\s*$")

    ''' <summary>
    ''' The enums of a library ("CurrentProject" gives the project's); Nothing for an unknown
    ''' library.
    ''' </summary>
    Friend Shared Function GetLibraryEnums(library As String) As List(Of EnumInfo)
        If String.IsNullOrEmpty(library) Then Return Nothing
        Return CodeContext.Office.GetLibraryExt(library)?.Enums
    End Function

    ''' <summary>
    ''' The enum of the name in the library. Without a library the project's enums are searched
    ''' first, then those of the referenced libraries. Nothing when not found.
    ''' </summary>
    Friend Shared Function GetEnum(library As String, enumName As String) As EnumInfo
        If String.IsNullOrEmpty(enumName) Then Return Nothing
        If String.IsNullOrEmpty(library) Then
            Dim found As EnumInfo = Nothing
            Try
                found = GetAllProjectEnums(CodeContext.CodeContext.CurrentVBE?.ActiveVBProject).FirstOrDefault(Function(e) e.Name = enumName)
            Catch
            End Try
            If found IsNot Nothing Then Return found
            For Each libraryExt As LibraryExt In CodeContext.Office.LibraryExts.Values
                If Not libraryExt.IsReferenced Then Continue For
                found = libraryExt.Enums.FirstOrDefault(Function(e) e.Name = enumName)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End If
        Return GetLibraryEnums(library)?.FirstOrDefault(Function(e) e.Name = enumName)
    End Function

    ''' <summary>
    ''' Every enum declared in the project's modules; empty without a project.
    ''' </summary>
    Friend Shared Function GetAllProjectEnums(project As VBProject) As List(Of EnumInfo)
        Dim result As New List(Of EnumInfo)
        If project Is Nothing Then Return result
        Try
            Dim components = project.VBComponents
            For i As Integer = 1 To components.Count
                Try
                    result.AddRange(GetModuleEnums(components.Item(i).CodeModule))
                Catch
                End Try
            Next
        Catch
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The enums of the project that are not Private.
    ''' </summary>
    Friend Shared Function GetPublicProjectEnums(project As VBProject) As List(Of EnumInfo)
        Return GetAllProjectEnums(project).Where(Function(e) Not e.IsPrivate).ToList()
    End Function

    ''' <summary>
    ''' The enums declared in one code module.
    ''' </summary>
    Friend Shared Function GetModuleEnums(codeModule As CodeModule) As List(Of EnumInfo)
        Dim result As New List(Of EnumInfo)
        If codeModule Is Nothing Then Return result
        Dim count As Integer = codeModule.CountOfLines
        Dim current As EnumInfo = Nothing
        Dim nextValue As Long? = 0
        Dim lineNumber As Integer = 1
        While lineNumber <= count
            Dim line As String = codeModule.Lines(lineNumber, 1)
            ' Continued lines are joined.
            While line.EndsWith(" _") AndAlso lineNumber < count
                lineNumber += 1
                line = line.Substring(0, line.Length - 1) & codeModule.Lines(lineNumber, 1)
            End While
            lineNumber += 1
            line = RemoveComment(line)
            If current Is Nothing Then
                Dim startMatch = EnumStart.Match(line)
                If startMatch.Success Then
                    current = New EnumInfo With {
                        .Name = startMatch.Groups(2).Value,
                        .IsPrivate = startMatch.Groups(1).Value = "Private",
                        .AddPublic = startMatch.Groups(1).Value = "Public"}
                    nextValue = 0
                End If
            ElseIf EnumEnd.IsMatch(line) Then
                result.Add(current)
                current = Nothing
            ElseIf line.Trim().Length > 0 Then
                Dim memberMatch = MemberLine.Match(line)
                If memberMatch.Success Then
                    Dim memberName = memberMatch.Groups(1).Value
                    Dim valueText As String = Nothing
                    If memberMatch.Groups(2).Success Then
                        valueText = memberMatch.Groups(2).Value.Trim()
                        nextValue = ParseNumber(valueText)
                    End If
                    If nextValue.HasValue Then
                        valueText = nextValue.Value.ToString()
                        nextValue += 1
                    End If
                    If memberName.StartsWith("[_") Then
                        current.FirstLast = True
                    Else
                        current.Members.Add(New EnumMember With {.Name = memberName, .Value = valueText})
                    End If
                End If
            End If
        End While
        Return result
    End Function

    ''' <summary>
    ''' A decimal, &amp;H or &amp;O number (with an optional type suffix); Nothing for any other
    ''' expression.
    ''' </summary>
    Private Shared Function ParseNumber(text As String) As Long?
        Dim s = text.Trim().TrimEnd("&"c, "%"c)
        Dim number As Long
        Try
            If s.StartsWith("&H") Then Return Convert.ToInt64(s.Substring(2), 16)
            If s.StartsWith("&O") Then Return Convert.ToInt64(s.Substring(2), 8)
        Catch
            Return Nothing
        End Try
        If Long.TryParse(s, Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, number) Then Return number
        Return Nothing
    End Function

    ''' <summary>
    ''' The line without its comment (an apostrophe outside a string literal).
    ''' </summary>
    Private Shared Function RemoveComment(line As String) As String
        Dim inString = False
        For i As Integer = 0 To line.Length - 1
            If line(i) = """"c Then
                inString = Not inString
            ElseIf line(i) = "'"c AndAlso Not inString Then
                Return line.Substring(0, i)
            End If
        Next
        Return line
    End Function

End Class
