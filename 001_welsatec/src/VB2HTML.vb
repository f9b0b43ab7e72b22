Option Compare Text

Imports System.Net

''' <summary>
''' Colours VBA code as the code window does: keywords dark blue, comments green, all else
''' black. ColorizeVB2 gives HTML-escaped text with coloured spans for a &lt;pre&gt; block; the
''' spans come from Spans, which VB2RTF also uses.
''' </summary>
Friend Class VB2HTML

    Friend Const KeywordColor As String = "#00007F"
    Friend Const CommentColor As String = "#007F00"

    Friend Enum SpanKind
        Keyword
        Comment
    End Enum

    Friend Shared ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "Alias", "And", "As", "Attribute", "Boolean", "ByRef", "Byte", "ByVal", "Call", "Case", "CBool", "CByte",
        "CCur", "CDate", "CDbl", "CDec", "CInt", "CLng", "CLngLng", "CLngPtr", "Close", "Compare", "Const",
        "CSng", "CStr", "Currency", "CVar", "Date", "Debug", "Declare", "DefBool", "DefByte", "DefCur", "DefDate",
        "DefDbl", "DefInt", "DefLng", "DefObj", "DefSng", "DefStr", "DefVar", "Dim", "Do", "Double", "Each",
        "Else", "ElseIf", "Empty", "End", "Enum", "Eqv", "Erase", "Error", "Event", "Exit", "Explicit", "False",
        "For", "Friend", "Function", "Get", "Global", "GoSub", "GoTo", "If", "Imp", "Implements", "In",
        "Integer", "Is", "Let", "Lib", "Like", "Line", "Long", "LongLong", "LongPtr", "Loop", "LSet", "Me",
        "Mod", "New", "Next", "Not", "Nothing", "Null", "Object", "On", "Open", "Option", "Optional", "Or",
        "ParamArray", "Preserve", "Print", "Private", "Property", "PtrSafe", "Public", "RaiseEvent", "ReDim",
        "Rem", "Resume", "Return", "RSet", "Select", "Set", "Single", "Static", "Step", "Stop", "String", "Sub",
        "Then", "To", "True", "Type", "TypeOf", "Until", "Variant", "Wend", "While", "With", "WithEvents",
        "Write", "Xor"}

    ''' <summary>
    ''' The keyword and comment spans of the text, as (start, length, kind) in text order. A
    ''' comment starts at an apostrophe outside a string literal, or at Rem as a statement, and
    ''' runs to the end of the line. A word after "." is a member, not a keyword.
    ''' </summary>
    Friend Shared Function Spans(text As String) As List(Of Tuple(Of Integer, Integer, SpanKind))
        Dim result As New List(Of Tuple(Of Integer, Integer, SpanKind))
        If String.IsNullOrEmpty(text) Then Return result
        Dim i As Integer = 0
        Dim inString As Boolean = False
        Dim statementStart As Boolean = True
        While i < text.Length
            Dim c As Char = text(i)
            If c = ControlChars.Lf OrElse c = ControlChars.Cr Then
                inString = False
                statementStart = True
                i += 1
            ElseIf inString Then
                If c = """"c Then inString = False
                i += 1
            ElseIf c = """"c Then
                inString = True
                statementStart = False
                i += 1
            ElseIf c = "'"c Then
                Dim lineEnd As Integer = LineEndIndex(text, i)
                result.Add(Tuple.Create(i, lineEnd - i, SpanKind.Comment))
                i = lineEnd
            ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                Dim start As Integer = i
                While i < text.Length AndAlso (Char.IsLetterOrDigit(text(i)) OrElse text(i) = "_"c)
                    i += 1
                End While
                Dim word As String = text.Substring(start, i - start)
                Dim afterDot As Boolean = start > 0 AndAlso text(start - 1) = "."c
                If statementStart AndAlso word.Equals("Rem", StringComparison.OrdinalIgnoreCase) Then
                    Dim lineEnd As Integer = LineEndIndex(text, start)
                    result.Add(Tuple.Create(start, lineEnd - start, SpanKind.Comment))
                    i = lineEnd
                ElseIf Not afterDot AndAlso Keywords.Contains(word) Then
                    result.Add(Tuple.Create(start, word.Length, SpanKind.Keyword))
                End If
                statementStart = False
            Else
                ' A colon separates statements, so Rem may follow it.
                If c = ":"c Then
                    statementStart = True
                ElseIf Not Char.IsWhiteSpace(c) AndAlso Not Char.IsDigit(c) Then
                    statementStart = False
                End If
                i += 1
            End If
        End While
        Return result
    End Function

    Private Shared Function LineEndIndex(text As String, start As Integer) As Integer
        Dim lineEnd As Integer = text.IndexOfAny({ControlChars.Cr, ControlChars.Lf}, start)
        Return If(lineEnd < 0, text.Length, lineEnd)
    End Function

    ''' <summary>
    ''' The code as HTML for a &lt;pre&gt; block: characters escaped, line breaks kept, keywords
    ''' and comments in coloured spans.
    ''' </summary>
    Friend Shared Function ColorizeVB2(code As String) As String
        If String.IsNullOrEmpty(code) Then Return String.Empty
        Dim html As New Text.StringBuilder
        Dim position As Integer = 0
        For Each span In Spans(code)
            html.Append(WebUtility.HtmlEncode(code.Substring(position, span.Item1 - position)))
            Dim color As String = If(span.Item3 = SpanKind.Keyword, KeywordColor, CommentColor)
            html.Append("<span style=""color:" & color & """>")
            html.Append(WebUtility.HtmlEncode(code.Substring(span.Item1, span.Item2)))
            html.Append("</span>")
            position = span.Item1 + span.Item2
        Next
        html.Append(WebUtility.HtmlEncode(code.Substring(position)))
        Return html.ToString()
    End Function

End Class
