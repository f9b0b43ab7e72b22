Imports System.CodeDom.Compiler
Imports System.Reflection

''' <summary>
''' Evaluates the expression of a fragment's &lt;eval:expression&gt; tag, e.g.
''' &lt;eval:DateTime.Today.ToString("yyyy-MM-dd")&gt;. The expression is compiled as the body of
''' a function returning Object, in Visual Basic where that compiler is present, else in C#, so an
''' expression written in the common subset of both works everywhere. Compiled expressions are
''' kept, so each one is compiled once.
''' </summary>
Friend Class EvalProvider

    Private Shared ReadOnly _compiled As New Dictionary(Of String, MethodInfo)

    ''' <summary>
    ''' Returns the value of the expression. A syntax error throws an InvalidOperationException
    ''' holding the compiler's first message.
    ''' </summary>
    Friend Shared Function Eval(expression As String) As Object
        Dim method As MethodInfo = Nothing
        If Not _compiled.TryGetValue(expression, method) Then
            method = Compile(expression)
            _compiled(expression) = method
        End If
        Return method.Invoke(Nothing, Nothing)
    End Function

    Private Shared Function Compile(expression As String) As MethodInfo
        Dim sources As New List(Of Tuple(Of String, String)) From {
            Tuple.Create("VisualBasic", "Imports System" & vbCrLf & "Public Class EvalClass" & vbCrLf &
                         "Public Shared Function Eval() As Object" & vbCrLf & "Return " & expression & vbCrLf &
                         "End Function" & vbCrLf & "End Class"),
            Tuple.Create("CSharp", "using System; public static class EvalClass { public static object Eval() { return " &
                         expression & "; } }")}
        Dim message As String = Nothing
        For Each source In sources
            Try
                Using provider As CodeDomProvider = CodeDomProvider.CreateProvider(source.Item1)
                    Dim parameters As New CompilerParameters With {.GenerateInMemory = True, .GenerateExecutable = False}
                    parameters.ReferencedAssemblies.Add("System.dll")
                    Dim results As CompilerResults = provider.CompileAssemblyFromSource(parameters, source.Item2)
                    If results.Errors.HasErrors Then
                        message = results.Errors(0).ErrorText
                    Else
                        Return results.CompiledAssembly.GetType("EvalClass").GetMethod("Eval")
                    End If
                End Using
            Catch ex As Exception
                ' The compiler of this language is not installed; the next one is tried.
                message = ex.Message
            End Try
        Next
        Throw New InvalidOperationException(message)
    End Function

End Class
