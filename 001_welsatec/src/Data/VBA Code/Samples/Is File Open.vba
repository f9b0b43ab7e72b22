<ToolTipText:A function that tells whether another program has a file open>
Public Function IsFileOpen(ByVal fileName As String) As Boolean
    Dim fileNumber As Integer
    On Error Resume Next
    fileNumber = FreeFile
    Open fileName For Binary Access Read Write Lock Read Write As #fileNumber
    Close #fileNumber
    IsFileOpen = (Err.Number <> 0)
    On Error GoTo 0
End Function<cursor>