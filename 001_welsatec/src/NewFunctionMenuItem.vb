Option Compare Text

Imports System.Text.RegularExpressions
Imports welsatec.IconHandling

''' <summary>
''' The "New Function..." entry of a value menu: the value is a call to a function that does not
''' exist yet. DefineFunctionName asks for its name (and, for Numeric or Variant, its type); the
''' call is inserted, then CreateFunction adds an empty Function of that name and type at the end
''' of the module.
''' </summary>
Friend Class NewFunctionMenuItem
    Inherits MenuItem

    Private _returnType As String = Nothing

    ''' <summary>
    ''' The name with its parentheses, e.g. "GetTotal()"; Nothing until DefineFunctionName.
    ''' </summary>
    Friend Property FunctionName As String = Nothing

    Friend Sub New(typeName As String)
        MyBase.New()
        IsValueMenuItem = True
        _returnType = typeName
        Me.TypeName = typeName
        Text = "New " & If(String.IsNullOrEmpty(typeName) OrElse typeName = "Variant", "", typeName & " ") & "&Function" & Ellipsis
        Image = IconSelector.Icon(Nothing, "Function")
    End Sub

    ''' <summary>
    ''' Returns False when the user cancels or gives a name that is not a VBA name. An argument
    ''' value being filled gets the call as its value.
    ''' </summary>
    Friend Function DefineFunctionName() As Boolean
        Dim newName As String
        If String.IsNullOrEmpty(_returnType) OrElse _returnType = "Numeric" OrElse _returnType = "Variant" Then
            Using dialog As New NewType("Function", _returnType)
                If dialog.ShowDialog() = DialogResult.OK Then
                    newName = dialog.NewName
                    If Not String.IsNullOrEmpty(dialog.Type) Then _returnType = dialog.Type
                Else
                    newName = Nothing
                End If
            End Using
        Else
            newName = InputBox("Give name", Text.Replace("&", "").TrimEnd("."c), "Get" & _returnType)
        End If
        Try
            CodeContext.CodeContext.CurrentCodePane.Window.SetFocus()
        Catch
        End Try
        If String.IsNullOrEmpty(newName) Then Return False
        newName = newName.Trim
        If Not Regex.IsMatch(newName, "^[A-Za-z][A-Za-z0-9_]*$") OrElse newName.Length > 255 Then
            MessageBox.Show("'" & newName & "' is not a valid function name.", AppSettings.AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        FunctionName = newName & "()"
        If ArgumentValue IsNot Nothing Then ArgumentValue = New Tuple(Of String, String)(ArgumentValue.Item1, FunctionName)
        Return True
    End Function

    ''' <summary>
    ''' Appends the empty function to the current module, unless the module already has a
    ''' procedure of that name.
    ''' </summary>
    Friend Sub CreateFunction()
        If String.IsNullOrEmpty(FunctionName) Then Exit Sub
        Dim name As String = FunctionName.Substring(0, FunctionName.IndexOf("("c))
        Dim codeModule As Microsoft.Vbe.Interop.CodeModule = CodeContext.CodeContext.CurrentCodeModule
        If codeModule Is Nothing Then Exit Sub
        For i As Integer = 1 To codeModule.CountOfLines
            If Regex.IsMatch(codeModule.Lines(i, 1), "^\s*((Public|Private|Friend)\s+)?(Static\s+)?(Function|Sub|Property\s+(Get|Let|Set))\s+" & name & "\b", RegexOptions.IgnoreCase) Then Exit Sub
        Next
        Dim returnType As String = If(String.IsNullOrEmpty(_returnType) OrElse _returnType = "Numeric", "Variant", _returnType)
        Dim lines As String = vbCrLf &
                              "Function " & name & "() As " & returnType & vbCrLf &
                              vbTab & name & " = " & vbCrLf &
                              "End Function"
        codeModule.InsertLines(codeModule.CountOfLines + 1, lines)
    End Sub
End Class

''' <summary>
''' An entry of the Finder's menus. When its drop-down holds a single entry, opening it only gives
''' its entries their ellipsis or placeholder (see MenuItem.MenuItemDropDownOpened).
''' </summary>
Friend Class FindMenuItem
    Inherits MenuItem
End Class
