''' <summary>
''' Colours the VBA code shown in a RichTextBox as the code window does (keywords dark blue,
''' comments green, the rest black), using the spans of VB2HTML.
''' </summary>
Friend Class VB2RTF

    Friend Shared Sub ColorizeWords(rtb As RichTextBox)
        If rtb Is Nothing Then Exit Sub
        Dim selectionStart As Integer = rtb.SelectionStart
        Dim selectionLength As Integer = rtb.SelectionLength
        Dim text As String = rtb.Text
        rtb.SuspendLayout()
        rtb.SelectAll()
        rtb.SelectionColor = Color.Black
        For Each span In VB2HTML.Spans(text)
            rtb.Select(span.Item1, span.Item2)
            rtb.SelectionColor = If(span.Item3 = VB2HTML.SpanKind.Keyword, ColorTranslator.FromHtml(VB2HTML.KeywordColor), ColorTranslator.FromHtml(VB2HTML.CommentColor))
        Next
        rtb.Select(selectionStart, selectionLength)
        rtb.ResumeLayout()
    End Sub

End Class
