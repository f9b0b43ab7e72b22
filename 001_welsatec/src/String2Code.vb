Option Compare Text

Imports System.Text.RegularExpressions

''' <summary>
''' Turns text typed in the (Multiline) String Builder into a VBA string expression. A [name]
''' whose name is one of the offered variables becomes that variable; everything else stays
''' literal text, with quotes doubled. Each line break becomes vbNewLine, and the code continues
''' on the next line with " _". Example: "Hello [strName]" + line break + "Bye" gives
'''   "Hello " &amp; strName &amp; vbNewLine &amp; _
'''   "Bye"
''' </summary>
Friend Class String2Code

    Private Shared ReadOnly TokenPattern As New Regex("\[([^\[\]]+)\]")

    Friend Shared Function InterpretStringAsCode(text As String, variables As List(Of String)) As String
        If String.IsNullOrEmpty(text) Then Return """"""
        Dim lines = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
        Dim code As New Text.StringBuilder
        For i As Integer = 0 To lines.Length - 1
            Dim parts As New List(Of String)
            Dim literal As New Text.StringBuilder
            Dim position As Integer = 0
            For Each m As Match In TokenPattern.Matches(lines(i))
                Dim name As String = m.Groups(1).Value.Trim()
                If variables IsNot Nothing AndAlso variables.Contains(name, StringComparer.OrdinalIgnoreCase) Then
                    literal.Append(lines(i).Substring(position, m.Index - position))
                    If literal.Length > 0 Then parts.Add(Quote(literal.ToString()))
                    literal.Clear()
                    parts.Add(name)
                    position = m.Index + m.Length
                End If
            Next
            literal.Append(lines(i).Substring(position))
            If literal.Length > 0 Then parts.Add(Quote(literal.ToString()))
            ' The line break after every line but the last.
            If i < lines.Length - 1 Then parts.Add("vbNewLine")
            ' Only an empty last line (text ending with a line break) has no parts.
            code.Append(String.Join(" & ", parts))
            If i < lines.Length - 1 AndAlso Not (i = lines.Length - 2 AndAlso lines(i + 1).Length = 0) Then
                code.Append(" & _" & vbCrLf)
            End If
        Next
        Return code.ToString()
    End Function

    Private Shared Function Quote(literal As String) As String
        Return """" & literal.Replace("""", """""") & """"
    End Function

End Class
