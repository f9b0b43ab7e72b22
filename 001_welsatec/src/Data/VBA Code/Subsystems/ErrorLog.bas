Attribute VB_Name = "ErrorLog"
Option Explicit

' Appends an error to ErrorLog.txt beside the document (included by "Error handling - Log to File").
Public Sub LogError(ByVal source As String, ByVal number As Long, ByVal description As String)
    Dim fileNumber As Integer
    fileNumber = FreeFile
    Open CurDir$ & "\ErrorLog.txt" For Append As #fileNumber
    Print #fileNumber, Now & vbTab & source & vbTab & number & vbTab & description
    Close #fileNumber
End Sub
