<ToolTipText:Loops over the characters of a string>
Dim i As Long
For i = 1 To Len(<String>)
    Debug.Print Mid$(<String>, i, 1)<cursor>
Next i