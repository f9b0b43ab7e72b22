<ToolTipText:Reads a text file line by line>
Dim fileNumber As Integer
fileNumber = FreeFile
Open <String:fileName> For Input As #fileNumber
Do While Not EOF(fileNumber)
    Line Input #fileNumber, <String:textLine>
    <cursor>
Loop
Close #fileNumber