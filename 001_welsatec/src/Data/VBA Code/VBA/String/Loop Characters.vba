<ToolTipText:Loops over the characters of a string>
Dim @GetPrefix(Long)Position As Long
For @GetPrefix(Long)Position = 1 To Len(<String:Text>)
    Debug.Print Mid$(<String:Text>, @GetPrefix(Long)Position, 1)<cursor>
Next @GetPrefix(Long)Position