Option Compare Text

''' <summary>
''' Builds the declaration of a new instance of a class, e.g. for Name "Collection":
''' "Dim colItems As Collection: Set colItems = New Collection". The variable name is proposed by
''' NewItemVariable and does not clash with the variables already declared.
''' </summary>
Friend Class NewInstanceCreator

    ''' <summary>
    ''' The class name, from the menu element's "n" attribute.
    ''' </summary>
    Friend Property Name As String = String.Empty

    ''' <summary>
    ''' The declaration line, indented like the current code line.
    ''' </summary>
    Friend ReadOnly Property DeclareLine As String
        Get
            Dim existing = CodeBuilderHelper.GetExistingVariables(False)
            Dim newVariable As New NewItemVariable With {
                .TypeName = Name,
                .IsReturnTypeVariable = False,
                .DeclaredVariables = If(existing Is Nothing, New List(Of String), existing.Select(Function(v) v.Name).ToList())
            }
            Dim variableName As String = newVariable.Name(False)
            If String.IsNullOrEmpty(variableName) Then variableName = "obj" & Name
            Dim indent As String = String.Empty
            If CodeContext.CodeContext.HasCurrentModule AndAlso CodeContext.CurrentLine.Text IsNot Nothing Then
                indent = Space(CodeContext.CurrentLine.Text.Length - CodeContext.CurrentLine.Text.TrimStart().Length)
            End If
            Return indent & "Dim " & variableName & " As " & Name & ": Set " & variableName & " = New " & Name
        End Get
    End Property

End Class
