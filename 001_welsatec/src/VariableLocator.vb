Imports System.Text.RegularExpressions

''' <summary>
''' Finds variables in the code of a procedure above the caret.
''' </summary>
Friend Class VariableLocator

    ''' <summary>
    ''' Normalises code for plain text searches: continued lines (" _") are joined, comments are
    ''' dropped, and runs of spaces and tabs become one space, so "Set  rs =  db" reads
    ''' "Set rs = db". Line breaks are kept.
    ''' </summary>
    Friend Shared Function PreprocessCode(code As String) As String
        If String.IsNullOrEmpty(code) Then Return String.Empty
        code = Regex.Replace(code, " _\r?\n\s*", " ")
        Dim lines As String() = code.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
        For i As Integer = 0 To lines.Length - 1
            lines(i) = Regex.Replace(Helper.RemoveComment(lines(i)), "[ \t]+", " ").TrimEnd
        Next
        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' The object variable used last in the code, by the position of its
    ''' last whole-word use; Nothing when no object variable appears in it. "Dim ws As Worksheet,
    ''' rng As Range" then "Set rng = ws.Range("A1")" gives rng.
    ''' </summary>
    Friend Shared Function LastObjectVariable(variables As List(Of Variable), code As String) As Variable
        If variables Is Nothing Then Return Nothing
        code = PreprocessCode(code)
        Dim lastVariable As Variable = Nothing
        Dim lastPosition As Integer = -1
        For Each v As Variable In variables
            If String.IsNullOrEmpty(v.Name) OrElse Not VBAHelper.IsObjectType(v.Type, If(String.IsNullOrEmpty(v.Library), Nothing, v.Library)) Then Continue For
            Dim matches As MatchCollection = Regex.Matches(code, "(?<![\w.])" & Regex.Escape(v.Name) & "\b", RegexOptions.IgnoreCase)
            ' A variable that the code does not use (declared below the caret, say) is skipped.
            If matches.Count > 0 AndAlso matches(matches.Count - 1).Index > lastPosition Then
                lastVariable = v
                lastPosition = matches(matches.Count - 1).Index
            End If
        Next
        Return lastVariable
    End Function

End Class
