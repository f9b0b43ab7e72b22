Attribute VB_Name = "Module1"
Option Explicit

' Totals the values of the Data sheet.
Public Function SumColumn(ByVal column As Long) As Double
    Dim cell As Range
    For Each cell In ThisWorkbook.Worksheets("Data").UsedRange.Columns(column).Cells
        If IsNumeric(cell.Value) Then SumColumn = SumColumn + cell.Value
    Next
End Function

Public Sub ShowTotal()
    MsgBox "Total: " & SumColumn(2)
End Sub
