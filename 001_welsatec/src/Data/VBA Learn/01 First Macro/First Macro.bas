Attribute VB_Name = "FirstMacro"
Option Explicit

' Exercise: put the caret inside HelloWorld and press F5, then change the message.
Public Sub HelloWorld()
    Dim message As String
    message = "Hello, World!"
    Debug.Print message
    MsgBox message, vbInformation, "First Macro"
End Sub
