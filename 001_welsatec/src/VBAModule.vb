Option Compare Text

Imports Microsoft.Vbe.Interop

''' <summary>
''' The procedures of one module of the VBA project, in the order of the module. Each property
''' accessor (Get, Let, Set) is a procedure of its own. fastScan reads only the declarations.
''' </summary>
Friend Class VBAModule
    Friend Property Procedures As New List(Of Procedure)

    Friend Sub New(component As VBComponent, fastScan As Boolean)
        Dim codeModule As CodeModule = component.CodeModule
        Dim count As Integer = codeModule.CountOfLines
        Dim lineNumber As Integer = codeModule.CountOfDeclarationLines + 1
        Dim seen As New List(Of String)
        While lineNumber <= count
            Dim kind As vbext_ProcKind = vbext_ProcKind.vbext_pk_Proc
            Dim procName As String = Nothing
            Try
                procName = codeModule.ProcOfLine(lineNumber, kind)
            Catch
            End Try
            If String.IsNullOrEmpty(procName) Then
                lineNumber += 1
                Continue While
            End If
            Dim key = procName & "|" & CInt(kind).ToString()
            If Not seen.Contains(key) Then
                seen.Add(key)
                Procedures.Add(New Procedure(codeModule, procName, fastScan, kind))
            End If
            ' Jumps to the line after the procedure; a failure moves on by one line.
            Dim nextLine As Integer = lineNumber + 1
            Try
                nextLine = Math.Max(nextLine, codeModule.ProcStartLine(procName, kind) + codeModule.ProcCountLines(procName, kind))
            Catch
            End Try
            lineNumber = nextLine
        End While
    End Sub

    ''' <summary>
    ''' The constants of a Const statement such as "Private Const A As Long = 1, B = ""x""".
    ''' </summary>
    Friend Shared Function ParseConstants(line As String, lineNumber As Integer) As List(Of Constant)
        Dim result As New List(Of Constant)
        If String.IsNullOrEmpty(line) Then Return result
        Dim text = line.Trim()
        For Each scopeWord In {"Public ", "Private ", "Global "}
            If text.StartsWith(scopeWord) Then
                text = text.Substring(scopeWord.Length).TrimStart()
                Exit For
            End If
        Next
        If Not text.StartsWith("Const ") Then Return result
        text = text.Substring("Const ".Length)
        For Each part In SplitDeclarations(text)
            If part.Trim().Length > 0 Then result.Add(New Constant(part.Trim(), lineNumber))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Splits at the commas that are outside string literals and brackets.
    ''' </summary>
    Private Shared Function SplitDeclarations(text As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth = 0
        Dim inString = False
        Dim start = 0
        For i As Integer = 0 To text.Length - 1
            Select Case text(i)
                Case """"c : inString = Not inString
                Case "("c : If Not inString Then depth += 1
                Case ")"c : If Not inString Then depth -= 1
                Case ","c
                    If Not inString AndAlso depth = 0 Then
                        parts.Add(text.Substring(start, i - start))
                        start = i + 1
                    End If
            End Select
        Next
        parts.Add(text.Substring(start))
        Return parts
    End Function
End Class
