Option Compare Text

Imports System.Text.RegularExpressions

''' <summary>
''' Indents VBA code by its blocks: the body of a procedure, Type or Enum one level in, and each
''' If/Else, For, Do, While, With and Select Case block one level further (Case lines one level
''' inside Select, their code two). A level is the tab width in spaces in a module, or a tab for
''' IndentCode(code, False). Continued lines go one level below their statement, labels to the
''' first column; a line number stays in front and the code behind it takes its place.
''' </summary>
Friend Class Indenter

    ''' <summary>
    ''' Key (project .:. component .:. procedure, as the Code Explorer builds it) of the procedure
    ''' the cursor was last seen in.
    ''' </summary>
    Friend Shared Property CurrentProcedureKey As String = String.Empty

    ''' <summary>
    ''' Character count handed in with CurrentProcedureKey; the procedure is tidied on leaving
    ''' only when its text no longer has that length.
    ''' </summary>
    Private Shared _currentProcedureChars As Integer = 0

    Private Shared ReadOnly Declaration As New Regex("^((Public|Private|Friend)\s+)?(Static\s+)?(Sub|Function|Property\s+(Get|Let|Set))\s", RegexOptions.IgnoreCase)
    Private Shared ReadOnly TypeOrEnum As New Regex("^((Public|Private)\s+)?(Type|Enum)\s", RegexOptions.IgnoreCase)
    Private Shared ReadOnly BlockEnd As New Regex("^(End\s+(Sub|Function|Property|If|With|Type|Enum)|Next|Loop|Wend)\b", RegexOptions.IgnoreCase)
    Private Shared ReadOnly BlockStart As New Regex("^(For|Do|While|With)\b", RegexOptions.IgnoreCase)
    Private Shared ReadOnly LineNumberPattern As New Regex("^\d+(\s+|$)")
    Private Shared ReadOnly LabelPattern As New Regex("^[A-Za-z_][A-Za-z0-9_]*:(\s|$)")

    ''' <summary>
    ''' The cursor moved to the procedure newKey: the procedure it left (CurrentProcedureKey) is
    ''' indented, then newKey and its character count are remembered.
    ''' </summary>
    Friend Shared Sub IndentLastProcedure(newKey As String, procedureChars As Integer)
        Dim lastKey As String = CurrentProcedureKey
        Dim lastChars As Integer = _currentProcedureChars
        CurrentProcedureKey = newKey
        _currentProcedureChars = procedureChars
        If String.IsNullOrEmpty(lastKey) Then Exit Sub
        Dim parts = lastKey.Split({ControlCodeExplorer.KeyDelimiter}, StringSplitOptions.None)
        If parts.Length < 3 Then Exit Sub
        For Each project As VBProject In CodeContext.CodeContext.CurrentVBE.VBProjects
            ' The key names the project with its file in brackets, "VBAProject (C:\a\Book1.xlsm)".
            If parts(0) = project.Name OrElse parts(0).StartsWith(project.Name & " (") Then
                For Each component As VBComponent In project.VBComponents
                    If component.Name = parts(1) Then
                        Dim kind As vbext_ProcKind
                        Dim name As String = NumberLines.ParseProcedureName(parts(2), kind)
                        Dim range = NumberLines.ProcedureRange(component.CodeModule, name, kind)
                        Dim text As String = component.CodeModule.Lines(range.Item2, range.Item3 - range.Item2 + 1)
                        If text.Length <> lastChars Then IndentLines(component.CodeModule, range.Item2, range.Item3, True)
                        Exit Sub
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Indents the procedure in the component's module, or the whole module when procedure is
    ''' Nothing. useSpaces indents by the tab width in spaces, else by tabs.
    ''' </summary>
    Friend Shared Sub Execute(project As VBProject, component As VBComponent, procedure As Procedure, useSpaces As Boolean)
        Dim cm As CodeModule = component.CodeModule
        If procedure Is Nothing Then
            IndentLines(cm, 1, cm.CountOfLines, useSpaces)
        Else
            Dim range = NumberLines.ProcedureRange(cm, procedure.Name, procedure.ProcKind)
            IndentLines(cm, range.Item2, range.Item3, useSpaces)
        End If
    End Sub

    Private Shared Sub IndentLines(cm As CodeModule, firstLine As Integer, lastLine As Integer, useSpaces As Boolean)
        If lastLine < firstLine Then Exit Sub
        Dim source As String = cm.Lines(firstLine, lastLine - firstLine + 1)
        Dim indented = IndentCode(source, useSpaces)
        ' With the indenttest.txt flag each indenting becomes a unit test of IndentCode.
        If AppSettings.GenerateIndentTests Then Call New IndenterTestGenerator With {.SourceCode = source, .ExpectedCodeLines = IndentCode(source, False)}.CreateUnitTest()
        For i As Integer = 0 To indented.Length - 1
            If firstLine + i > lastLine Then Exit For
            If cm.Lines(firstLine + i, 1) <> indented(i) Then cm.ReplaceLine(firstLine + i, indented(i))
        Next
    End Sub

    ''' <summary>
    ''' The lines of the code, indented; the code starts at level 0.
    ''' </summary>
    Friend Shared Function IndentCode(code As String, useSpaces As Boolean) As String()
        Dim unit As String = If(useSpaces, Space(AppSettings.TabWidth()), vbTab)
        Dim lines = code.Replace(vbCrLf, vbLf).Split(ChrW(10))
        Dim result(lines.Length - 1) As String
        Dim level As Integer = 0
        Dim continued As Boolean = False
        Dim statementLevel As Integer = 0
        For i As Integer = 0 To lines.Length - 1
            Dim line As String = lines(i).Trim()
            If line.Length = 0 Then
                result(i) = String.Empty
                continued = False
                Continue For
            End If
            If continued Then
                ' A continued part of the statement above, one level below it.
                result(i) = Repeat(unit, statementLevel + 1) & line
                continued = line.EndsWith(" _")
                Continue For
            End If
            continued = line.EndsWith(" _")
            Dim number As String = String.Empty
            Dim m As Match = LineNumberPattern.Match(line)
            If m.Success Then
                number = m.Value.TrimEnd()
                line = line.Substring(m.Length)
            End If
            If LabelPattern.IsMatch(line) AndAlso number.Length = 0 Then
                result(i) = line
                Continue For
            End If
            Dim statement As String = StatementText(line, True)
            ' A one-line If keeps its statements behind Then, colons included.
            Dim wholeLine As String = StatementText(line, False)
            Dim lineLevel As Integer = level
            Dim nextLevel As Integer = level
            If BlockEnd.IsMatch(statement) Then
                lineLevel = Math.Max(level - 1, 0)
                nextLevel = lineLevel
            ElseIf Regex.IsMatch(statement, "^End\s+Select\b", RegexOptions.IgnoreCase) Then
                lineLevel = Math.Max(level - 2, 0)
                nextLevel = lineLevel
            ElseIf Regex.IsMatch(statement, "^Select\s+Case\b", RegexOptions.IgnoreCase) Then
                nextLevel = level + 2
            ElseIf Regex.IsMatch(statement, "^Case\b", RegexOptions.IgnoreCase) Then
                lineLevel = Math.Max(level - 1, 0)
            ElseIf Regex.IsMatch(statement, "^Else$", RegexOptions.IgnoreCase) OrElse Regex.IsMatch(wholeLine, "^ElseIf\b.*\bThen$", RegexOptions.IgnoreCase) Then
                lineLevel = Math.Max(level - 1, 0)
            ElseIf Regex.IsMatch(wholeLine, "^If\b.*\bThen$", RegexOptions.IgnoreCase) Then
                ' Only the block form: nothing but a comment after Then.
                nextLevel = level + 1
            ElseIf Declaration.IsMatch(statement) OrElse TypeOrEnum.IsMatch(statement) OrElse BlockStart.IsMatch(statement) Then
                nextLevel = level + 1
            End If
            statementLevel = lineLevel
            Dim indent As String = Repeat(unit, lineLevel)
            If number.Length > 0 Then
                ' The number stands where the indent begins; the code keeps its column when the
                ' indent is wider than the number.
                If indent.Replace(vbTab, Space(AppSettings.TabWidth())).Length > number.Length AndAlso useSpaces Then
                    result(i) = number & indent.Substring(number.Length) & line
                Else
                    result(i) = number & " " & indent & line
                End If
            Else
                result(i) = indent & line
            End If
            level = nextLevel
        Next
        Return result
    End Function

    ''' <summary>
    ''' The line without a trailing comment, the continuation mark and surrounding spaces; with
    ''' firstOnly, only its first statement (up to a colon).
    ''' </summary>
    Private Shared Function StatementText(line As String, firstOnly As Boolean) As String
        Dim inString As Boolean = False
        For i As Integer = 0 To line.Length - 1
            Dim c As Char = line(i)
            If c = """"c Then
                inString = Not inString
            ElseIf Not inString AndAlso c = "'"c Then
                line = line.Substring(0, i)
                Exit For
            ElseIf firstOnly AndAlso Not inString AndAlso c = ":"c AndAlso (i + 1 >= line.Length OrElse line(i + 1) <> "="c) Then
                line = line.Substring(0, i)
                Exit For
            End If
        Next
        line = line.Trim()
        If line.EndsWith(" _") Then line = line.Substring(0, line.Length - 2).TrimEnd()
        Return line
    End Function

    Private Shared Function Repeat(unit As String, count As Integer) As String
        Return String.Concat(Enumerable.Repeat(unit, Math.Max(count, 0)))
    End Function

End Class
