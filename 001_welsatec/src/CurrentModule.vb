Option Compare Text

Imports Microsoft.Vbe.Interop

''' <summary>
''' The code module of the active code pane (CodeContext.CurrentCodeModule) and the selection in
''' it when CodeContext last refreshed. Lines and counts are read from the module as it is now; an
''' absent module reads as empty.
''' </summary>
Friend NotInheritable Class CurrentModule

    ''' <summary>
    ''' A procedure of the module: its name (empty when none) and kind.
    ''' </summary>
    Friend Class Proc
        Friend Property Name As String = String.Empty
        Friend Property Kind As vbext_ProcKind = vbext_ProcKind.vbext_pk_Proc
    End Class

    ''' <summary>
    ''' A selection as the code pane gives it: 1-based lines and columns, the end column after the
    ''' last selected character (equal to the start column for a bare caret). RealStartColumn and
    ''' RealEndColumn are the same columns as character positions in the line's text.
    ''' </summary>
    Friend Structure Selection
        Friend StartLine As Integer
        Friend StartColumn As Integer
        Friend EndLine As Integer
        Friend EndColumn As Integer
        Friend RealStartColumn As Integer
        Friend RealEndColumn As Integer
    End Structure

    Private Sub New()
    End Sub

    Friend Shared Property SelectedArea As Selection

    ''' <summary>
    ''' Reads the selection of the active code pane; with no pane it is all zeros.
    ''' </summary>
    Friend Shared Sub Initialize()
        Dim area As New Selection
        Dim pane As CodePane = CodeContext.CodeContext.CurrentCodePane
        If pane IsNot Nothing AndAlso CodeContext.CodeContext.HasCurrentModule Then
            pane.GetSelection(area.StartLine, area.StartColumn, area.EndLine, area.EndColumn)
            area.RealStartColumn = area.StartColumn
            area.RealEndColumn = area.EndColumn
        End If
        SelectedArea = area
    End Sub

    Private Shared ReadOnly Property ActiveModule As CodeModule
        Get
            If Not CodeContext.CodeContext.HasCurrentModule Then Return Nothing
            Return CodeContext.CodeContext.CurrentCodeModule
        End Get
    End Property

    ''' <summary>
    ''' A single line is selected or holds the caret (the Immediate window has none).
    ''' </summary>
    Friend Shared ReadOnly Property HasCurrentLine As Boolean
        Get
            Return ActiveModule IsNot Nothing AndAlso Not CodeContext.CodeContext.ImmediateActive() AndAlso
                SelectedArea.StartLine > 0 AndAlso SelectedArea.StartLine = SelectedArea.EndLine
        End Get
    End Property

    ''' <summary>
    ''' The selection spans more than one line.
    ''' </summary>
    Friend Shared ReadOnly Property HasSelectedLines As Boolean
        Get
            Return ActiveModule IsNot Nothing AndAlso SelectedArea.StartLine > 0 AndAlso SelectedArea.EndLine > SelectedArea.StartLine
        End Get
    End Property

    ''' <summary>
    ''' A bare caret on a line, nothing selected.
    ''' </summary>
    Friend Shared ReadOnly Property HasCursorPosition As Boolean
        Get
            Return HasCurrentLine AndAlso SelectedArea.StartColumn = SelectedArea.EndColumn
        End Get
    End Property

    Friend Shared ReadOnly Property CountOfLines As Integer
        Get
            If ActiveModule Is Nothing Then Return 0
            Return ActiveModule.CountOfLines
        End Get
    End Property

    Friend Shared ReadOnly Property CountOfDeclarationLines As Integer
        Get
            If ActiveModule Is Nothing Then Return 0
            Return ActiveModule.CountOfDeclarationLines
        End Get
    End Property

    ''' <summary>
    ''' count lines from startLine joined by vbCrLf; lines past the end of the module read as
    ''' nothing, so an empty module gives "".
    ''' </summary>
    Friend Shared Function Lines(startLine As Integer, count As Integer) As String
        Dim total As Integer = CountOfLines
        If startLine < 1 OrElse startLine > total OrElse count < 1 Then Return String.Empty
        Return ActiveModule.Lines(startLine, Math.Min(count, total - startLine + 1))
    End Function

    ''' <summary>
    ''' The whole module's text, Nothing without a module.
    ''' </summary>
    Friend Shared ReadOnly Property Text As String
        Get
            If ActiveModule Is Nothing Then Return Nothing
            Return Lines(1, CountOfLines)
        End Get
    End Property

    ''' <summary>
    ''' The last line of the declaration section that is not blank, 0 when there is none.
    ''' </summary>
    Friend Shared ReadOnly Property LastNonEmtyDeclarationLineNumber As Integer
        Get
            For i As Integer = Math.Min(CountOfDeclarationLines, CountOfLines) To 1 Step -1
                If Lines(i, 1).Trim.Length > 0 Then Return i
            Next
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The selected text; lines of a selection over several lines are joined by vbCrLf. Empty for
    ''' a bare caret.
    ''' </summary>
    Friend Shared ReadOnly Property SelectedString As String
        Get
            Dim area = SelectedArea
            If ActiveModule Is Nothing OrElse area.StartLine < 1 OrElse area.EndLine < area.StartLine Then Return String.Empty
            If area.StartLine = area.EndLine AndAlso area.EndColumn <= area.StartColumn Then Return String.Empty
            Dim parts As New List(Of String)
            For i As Integer = area.StartLine To area.EndLine
                Dim line As String = Lines(i, 1)
                Dim first As Integer = If(i = area.StartLine, Math.Min(Math.Max(area.RealStartColumn, 1) - 1, line.Length), 0)
                Dim last As Integer = If(i = area.EndLine, Math.Min(Math.Max(area.RealEndColumn, 1) - 1, line.Length), line.Length)
                parts.Add(If(last > first, line.Substring(first, last - first), String.Empty))
            Next
            Return String.Join(vbCrLf, parts)
        End Get
    End Property

    ''' <summary>
    ''' The whole lines the selection touches; none without a module or selection.
    ''' </summary>
    Friend Shared ReadOnly Property SelectedLines As String()
        Get
            Dim area = SelectedArea
            If ActiveModule Is Nothing OrElse area.StartLine < 1 OrElse area.EndLine < area.StartLine Then Return New String() {}
            Dim result As New List(Of String)
            For i As Integer = area.StartLine To area.EndLine
                result.Add(Lines(i, 1))
            Next
            Return result.ToArray
        End Get
    End Property

    ''' <summary>
    ''' The procedure whose lines, from its Sub/Function/Property statement to its End statement,
    ''' hold line; a Proc with an empty name when none does (declarations, and the blank and comment
    ''' lines between procedures).
    ''' </summary>
    Friend Shared Function ProcOfLine(line As Integer) As Proc
        Dim result As New Proc
        If ActiveModule Is Nothing OrElse line < 1 OrElse line > CountOfLines Then Return result
        Dim kind As vbext_ProcKind = vbext_ProcKind.vbext_pk_Proc
        Dim name As String = ActiveModule.ProcOfLine(line, kind)
        If String.IsNullOrEmpty(name) Then Return result
        Dim bodyLine As Integer = ActiveModule.ProcBodyLine(name, kind)
        If line < bodyLine OrElse line > EndLineOf(bodyLine) Then Return result
        result.Name = name
        result.Kind = kind
        Return result
    End Function

    ''' <summary>
    ''' The line of the procedure's Sub/Function/Property statement.
    ''' </summary>
    Friend Shared Function ProcBodyLine(procName As String, kind As vbext_ProcKind) As Integer
        If ActiveModule Is Nothing Then Return 0
        Return ActiveModule.ProcBodyLine(procName, kind)
    End Function

    ''' <summary>
    ''' The procedure's lines from its Sub/Function/Property statement to its End statement, so
    ''' ProcBodyLine + ProcCountLines - 1 is the End line.
    ''' </summary>
    Friend Shared Function ProcCountLines(procName As String, kind As vbext_ProcKind) As Integer
        Dim bodyLine As Integer = ProcBodyLine(procName, kind)
        If bodyLine < 1 Then Return 0
        Return EndLineOf(bodyLine) - bodyLine + 1
    End Function

    ''' <summary>
    ''' The first End Sub/Function/Property line from bodyLine on; the module's last line if none.
    ''' </summary>
    Private Shared Function EndLineOf(bodyLine As Integer) As Integer
        Dim total As Integer = CountOfLines
        For i As Integer = bodyLine To total
            If System.Text.RegularExpressions.Regex.IsMatch(Lines(i, 1), "^\s*End\s+(Sub|Function|Property)\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return i
        Next
        Return total
    End Function

End Class
