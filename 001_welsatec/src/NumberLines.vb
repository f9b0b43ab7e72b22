Option Compare Text

Imports System.Text.RegularExpressions

''' <summary>
''' Adds or removes line numbers in the code lines of a procedure, or of every procedure of a
''' module. Numbering starts at 1 and counts by 1; preference IncrementLineNumbers10 counts by 10
''' (10, 20, ...) and StartLineNumbersAt100 starts at 100. It restarts in each procedure.
''' The declaration, End line, blank and comment lines, labels, Case lines, compiler directives
''' and the continued parts of a statement get no number. A number takes the place of the line's
''' leading spaces where they are wide enough, so the code keeps its column.
''' </summary>
Friend Class NumberLines

    Private Shared ReadOnly NumberedLine As New Regex("^(\d+)(\s+|$)")
    Private Shared ReadOnly EndLine As New Regex("^(\d+\s+)?End\s+(Sub|Function|Property)\b", RegexOptions.IgnoreCase)
    Private Shared ReadOnly LabelLine As New Regex("^[A-Za-z_][A-Za-z0-9_]*:(\s|$)")
    Private Shared ReadOnly UnnumberedStatement As New Regex("^(Case(\s|$)|#)", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' With no module, the active one, and then the procedure at the cursor (or the whole module
    ''' when the cursor is outside any procedure). With a module and no procedure name, all its
    ''' procedures. A name may carry its kind as the Code Explorer shows it, "Name (Property Get)".
    ''' </summary>
    Friend Shared Sub NumberLinesAdd(codeModule As CodeModule, procedureName As String)
        Dim increment As Integer = If(Preferences.PreferenceIsTrue("IncrementLineNumbers10"), 10, 1)
        Dim start As Integer = If(Preferences.PreferenceIsTrue("StartLineNumbersAt100"), 100, increment)
        For Each range In TargetProcedures(codeModule, procedureName)
            Dim number As Integer = start
            ForEachCodeLine(range.Item1, range.Item2, range.Item3,
                Function(line As String) As String
                    Dim plain As String = RemoveNumber(line)
                    Dim trimmed As String = plain.TrimStart()
                    If trimmed.Length = 0 OrElse trimmed.StartsWith("'") OrElse trimmed.StartsWith("Rem ", StringComparison.OrdinalIgnoreCase) OrElse
                            LabelLine.IsMatch(trimmed) OrElse UnnumberedStatement.IsMatch(trimmed) Then
                        Return plain
                    End If
                    Dim numbered As String = AddNumber(plain, number)
                    number += increment
                    Return numbered
                End Function)
        Next
    End Sub

    Friend Shared Sub NumberLinesRemove(codeModule As CodeModule, Optional procedureName As String = Nothing)
        For Each range In TargetProcedures(codeModule, procedureName)
            ForEachCodeLine(range.Item1, range.Item2, range.Item3, AddressOf RemoveNumber)
        Next
    End Sub

    Private Shared Function AddNumber(line As String, number As Integer) As String
        Dim numberText As String = number.ToString()
        Dim indent As Integer = line.Length - line.TrimStart().Length
        If indent > numberText.Length Then Return numberText & line.Substring(numberText.Length)
        Return numberText & " " & line.TrimStart()
    End Function

    ''' <summary>
    ''' The number gives way to as many spaces, so the code stays in its column.
    ''' </summary>
    Private Shared Function RemoveNumber(line As String) As String
        Dim m As Match = NumberedLine.Match(line)
        If Not m.Success Then Return line
        Dim rest As String = line.Substring(m.Length)
        If rest.Length = 0 Then Return String.Empty
        Return Space(m.Length) & rest
    End Function

    ''' <summary>
    ''' Applies the change to each line between the end of the declaration and the End line that
    ''' is not the continued part of a statement; only changed lines are written back.
    ''' </summary>
    Private Shared Sub ForEachCodeLine(cm As CodeModule, bodyLine As Integer, lastLine As Integer, change As Func(Of String, String))
        Dim lineNumber As Integer = bodyLine
        ' Skips the continued lines of the declaration.
        While lineNumber < lastLine AndAlso cm.Lines(lineNumber, 1).TrimEnd().EndsWith(" _")
            lineNumber += 1
        End While
        lineNumber += 1
        Dim continued As Boolean = False
        While lineNumber <= lastLine
            Dim line As String = cm.Lines(lineNumber, 1)
            If EndLine.IsMatch(line.TrimStart()) Then Exit While
            If Not continued Then
                Dim newLine As String = change(line)
                If newLine <> line Then cm.ReplaceLine(lineNumber, newLine)
            End If
            continued = line.TrimEnd().EndsWith(" _")
            lineNumber += 1
        End While
    End Sub

    ''' <summary>
    ''' (module, declaration line, last line) of each procedure to number.
    ''' </summary>
    Private Shared Function TargetProcedures(codeModule As CodeModule, procedureName As String) As List(Of Tuple(Of CodeModule, Integer, Integer))
        Dim result As New List(Of Tuple(Of CodeModule, Integer, Integer))
        Dim cm As CodeModule = codeModule
        If cm Is Nothing Then
            cm = CodeContext.CodeContext.CurrentCodeModule
            If cm Is Nothing Then Return result
            If String.IsNullOrEmpty(procedureName) Then
                Dim startLine, startColumn, endLine, endColumn As Integer
                cm.CodePane.GetSelection(startLine, startColumn, endLine, endColumn)
                Dim kind As vbext_ProcKind = vbext_ProcKind.vbext_pk_Proc
                Dim name As String = If(startLine > cm.CountOfDeclarationLines, cm.ProcOfLine(startLine, kind), Nothing)
                If Not String.IsNullOrEmpty(name) Then
                    result.Add(ProcedureRange(cm, name, kind))
                    Return result
                End If
            End If
        End If
        If Not String.IsNullOrEmpty(procedureName) Then
            Dim kind As vbext_ProcKind
            Dim name As String = ParseProcedureName(procedureName, kind)
            result.Add(ProcedureRange(cm, name, kind))
            Return result
        End If
        ' Every procedure of the module, in line order.
        Dim lineNumber As Integer = cm.CountOfDeclarationLines + 1
        While lineNumber <= cm.CountOfLines
            Dim kind As vbext_ProcKind = vbext_ProcKind.vbext_pk_Proc
            Dim name As String = cm.ProcOfLine(lineNumber, kind)
            If String.IsNullOrEmpty(name) Then
                lineNumber += 1
            Else
                Dim range = ProcedureRange(cm, name, kind)
                result.Add(range)
                lineNumber = Math.Max(range.Item3, lineNumber) + 1
            End If
        End While
        Return result
    End Function

    ''' <summary>
    ''' Splits a name as the Code Explorer shows it: "Name (Property Get)" gives "Name" and
    ''' vbext_pk_Get; a plain name is a Sub or Function (vbext_pk_Proc).
    ''' </summary>
    Friend Shared Function ParseProcedureName(procedureName As String, ByRef kind As vbext_ProcKind) As String
        kind = vbext_ProcKind.vbext_pk_Proc
        Dim m As Match = Regex.Match(procedureName, "^(\S+)\s*\(Property (Get|Let|Set)\)$", RegexOptions.IgnoreCase)
        If Not m.Success Then Return procedureName.Trim()
        Select Case m.Groups(2).Value
            Case "Get" : kind = vbext_ProcKind.vbext_pk_Get
            Case "Let" : kind = vbext_ProcKind.vbext_pk_Let
            Case "Set" : kind = vbext_ProcKind.vbext_pk_Set
        End Select
        Return m.Groups(1).Value
    End Function

    Friend Shared Function ProcedureRange(cm As CodeModule, name As String, kind As vbext_ProcKind) As Tuple(Of CodeModule, Integer, Integer)
        Dim startLine As Integer = cm.ProcStartLine(name, kind)
        Return Tuple.Create(cm, cm.ProcBodyLine(name, kind), startLine + cm.ProcCountLines(name, kind) - 1)
    End Function

End Class
