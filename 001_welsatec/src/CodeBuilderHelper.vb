Option Compare Text

Imports System.Text.RegularExpressions

''' <summary>
''' The variables the code builders can use at the caret: the module-level variables of the
''' current module, the current procedure's arguments and its Dim/Static variables (all of them, or
''' those declared above the caret's line), and the choice or creation of a variable for an
''' argument. Members are reached as CodeBuilderHelper.X or bare.
''' </summary>
Friend Module CodeBuilderHelper

    Private ReadOnly DeclarationStart As New Regex("^(Dim|Private|Public|Global|Static)\s+(WithEvents\s+)?(.+)$", RegexOptions.IgnoreCase)
    Private ReadOnly NotVariable As New Regex("^(Const|Declare|Type|Enum|Event|Sub|Function|Property|Implements|PtrSafe)\b", RegexOptions.IgnoreCase)
    Private ReadOnly BlockStart As New Regex("^((Private|Public)\s+)?(Type|Enum)\s+\w", RegexOptions.IgnoreCase)
    Private ReadOnly BlockEnd As New Regex("^End\s+(Type|Enum)\b", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' The module-level variables of the current module (its declarations section), then, unless
    ''' moduleLevelOnly, the arguments and all the Dim/Static variables of the procedure at the
    ''' caret. moduleLevelOnly is what a procedure being scanned asks for, as it cannot read itself.
    ''' </summary>
    Friend Function GetExistingVariables(Optional moduleLevelOnly As Boolean = False) As List(Of Variable)
        Dim result As New List(Of Variable)
        If Not CodeContext.CodeContext.HasCurrentModule Then Return result
        result.AddRange(ModuleVariables(CodeContext.CodeContext.CurrentCodeModule))
        If Not moduleLevelOnly Then
            Dim procedure As Procedure = CodeContext.CurrentLine.Procedure
            If procedure IsNot Nothing Then
                result.AddRange(ArgumentVariables(procedure))
                result.AddRange(procedure.Variables)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' The module-level variables, the procedure's arguments and the variables it declares above
    ''' lineNumber. Without arguments: the procedure and line of the caret.
    ''' </summary>
    Friend Function GetVariablesAndArgsAboveCurrentLine(Optional procedure As Procedure = Nothing, Optional lineNumber As Integer = 0) As List(Of Variable)
        Dim result As New List(Of Variable)
        If Not CodeContext.CodeContext.HasCurrentModule Then Return result
        If procedure Is Nothing Then procedure = CodeContext.CurrentLine.Procedure
        If lineNumber = 0 Then lineNumber = CodeContext.CurrentLine.LineNumber
        result.AddRange(ModuleVariables(CodeContext.CodeContext.CurrentCodeModule))
        If procedure IsNot Nothing Then
            result.AddRange(ArgumentVariables(procedure))
            ' A procedure read from its text (the caret's CurrentProcedure) numbers its lines from
            ' its declaration line; one read from the module has the module's line numbers.
            Dim offset As Integer = If(TypeOf procedure Is CurrentProcedure, procedure.ProcBodyStartLine, 0)
            result.AddRange(procedure.Variables.Where(Function(v) v.Line + offset < lineNumber))
        End If
        Return result
    End Function

    ''' <summary>
    ''' The object variables (not arrays) among GetVariablesAndArgsAboveCurrentLine.
    ''' </summary>
    Friend Function GetObjectVariablesAboveCurrentLine() As List(Of Variable)
        Return GetVariablesAndArgsAboveCurrentLine().Where(Function(v) Not v.IsArray AndAlso VBAHelper.IsObjectType(v.Type, v.Library)).ToList()
    End Function

    ''' <summary>
    ''' True when variables hold one of the variable's name.
    ''' </summary>
    Friend Function VariableExists(variable As Variable, variables As List(Of Variable)) As Boolean
        If variable Is Nothing OrElse variables Is Nothing Then Return False
        Return variables.Any(Function(v) String.Equals(v.Name, variable.Name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The name of the variable of the type declared last (the nearest above the line); empty
    ''' when there is none.
    ''' </summary>
    Friend Function LastObjectVariableAboveCurrentLine(variables As List(Of Variable), typeName As String) As String
        If variables Is Nothing OrElse String.IsNullOrEmpty(typeName) Then Return String.Empty
        Dim found As Variable = variables.Where(Function(v) Not v.IsArray AndAlso String.Equals(v.Type, typeName, StringComparison.OrdinalIgnoreCase)).
                                          OrderBy(Function(v) v.Line).LastOrDefault()
        Return If(found Is Nothing, String.Empty, found.Name)
    End Function

    ''' <summary>
    ''' How many variables have the type (and array-ness) of sample; found returns the last of them.
    ''' </summary>
    Friend Function CountVarsLikeArg(sample As Variable, variables As List(Of Variable), ByRef found As Variable) As Integer
        If sample Is Nothing OrElse variables Is Nothing OrElse String.IsNullOrEmpty(sample.Type) Then Return 0
        Dim matches As List(Of Variable) = variables.Where(Function(v) v.IsArray = sample.IsArray AndAlso String.Equals(v.Type, sample.Type, StringComparison.OrdinalIgnoreCase)).ToList()
        If matches.Count > 0 Then found = matches.Last()
        Return matches.Count
    End Function

    ''' <summary>
    ''' The variable to write for an argument: the existing variable chosen for its type
    ''' (usedVariables, keyed by TypeX); only the type's prefix when several variables of the type
    ''' were found (askedTypes), so the user completes the name; otherwise a new variable named
    ''' from the prefix and the argument's name ("str" &amp; "Prompt"), added to variablesToDeclare
    ''' when variables are declared. Without a name only the prefix is given.
    ''' </summary>
    Friend Function FindOrCreateVariable(variable As Variable, askedTypes As List(Of String), addedTypes As List(Of String),
                                         usedVariables As Dictionary(Of String, Variable), declareVariables As Boolean,
                                         variablesToDeclare As List(Of Variable), functionName As String) As String
        Dim typeX As String = variable.TypeX
        If usedVariables IsNot Nothing AndAlso usedVariables.ContainsKey(typeX) Then Return usedVariables(typeX).Name
        If askedTypes IsNot Nothing AndAlso askedTypes.Contains(typeX) Then Return Helper.GetPrefix(variable.Type, variable.IsArray)
        If String.IsNullOrEmpty(variable.Name) Then Return Helper.GetPrefix(variable.Type, variable.IsArray)

        Dim prefix As String = Helper.GetPrefixOptional(variable.Type, variable.IsArray, False)
        Dim baseName As String = If(variable.Name.StartsWith(prefix), variable.Name, prefix & variable.Name)
        Dim name As String = baseName
        Dim number As Integer = 1
        ' A name already queued with another type gets a number: "strName", "strName2".
        While variablesToDeclare IsNot Nothing AndAlso variablesToDeclare.Any(Function(v) v.Name = name AndAlso (v.Type <> variable.Type OrElse v.IsArray <> variable.IsArray))
            number += 1
            name = baseName & number.ToString()
        End While
        If declareVariables AndAlso variablesToDeclare IsNot Nothing AndAlso Not variablesToDeclare.Any(Function(v) v.Name = name) Then
            variablesToDeclare.Add(New Variable(name, variable.Type, variable.IsArray) With {.UseAssignment = variable.UseAssignment, .Library = variable.Library})
            If addedTypes IsNot Nothing AndAlso Not addedTypes.Contains(typeX) Then addedTypes.Add(typeX)
        End If
        Return name
    End Function

    ''' <summary>
    ''' FindOrCreateVariable for a procedure's argument.
    ''' </summary>
    Friend Function FindOrCreateVariable(argument As Argument, askedTypes As List(Of String), addedTypes As List(Of String),
                                         usedVariables As Dictionary(Of String, Variable), declareVariables As Boolean,
                                         variablesToDeclare As List(Of Variable), functionName As String) As String
        Return FindOrCreateVariable(ArgumentVariable(argument), askedTypes, addedTypes, usedVariables, declareVariables, variablesToDeclare, functionName)
    End Function

    ''' <summary>
    ''' An argument as a variable; an argument without a type is a Variant, and a qualified type
    ''' ("Excel.Range") gives the variable its library.
    ''' </summary>
    Private Function ArgumentVariable(argument As Argument) As Variable
        Dim typeName As String = If(String.IsNullOrEmpty(argument.Type), "Variant", argument.Type)
        Dim result As Variable = If(typeName.Contains("."), New Variable(argument.Name, typeName), New Variable(argument.Name, typeName, False))
        result.IsArray = argument.IsArray
        result.UseAssignment = argument.UseAssignment
        Return result
    End Function

    Private Function ArgumentVariables(procedure As Procedure) As List(Of Variable)
        Dim result As New List(Of Variable)
        For Each argument As Argument In procedure.Arguments
            If String.IsNullOrEmpty(argument.Name) Then Continue For
            Dim v As Variable = ArgumentVariable(argument)
            v.IsArgument = True
            v.Line = procedure.ProcBodyStartLine
            result.Add(v)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The variables of a module's declarations section ("Private x As Long, y", "Public WithEvents
    ''' app As Application"), with their line numbers; the members of Type and Enum blocks, and
    ''' constants and declares, are not variables.
    ''' </summary>
    Private Function ModuleVariables(codeModule As CodeModule) As List(Of Variable)
        Dim result As New List(Of Variable)
        If codeModule Is Nothing Then Return result
        Dim count As Integer = codeModule.CountOfDeclarationLines
        If count < 1 Then Return result
        Dim lines As String() = codeModule.Lines(1, count).Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
        Dim inBlock As Boolean = False
        Dim i As Integer = 0
        While i < lines.Length
            Dim lineNumber As Integer = i + 1
            Dim line As String = Helper.ConcatenateLines(lines(i).Trim(), lines, i)
            i += 1
            For Each statement As String In Helper.SplitCodeLine(Helper.RemoveComment(line))
                If inBlock Then
                    If BlockEnd.IsMatch(statement) Then inBlock = False
                    Continue For
                End If
                If BlockStart.IsMatch(statement) Then
                    inBlock = True
                    Continue For
                End If
                Dim match As Match = DeclarationStart.Match(statement)
                If Not match.Success OrElse NotVariable.IsMatch(match.Groups(3).Value) Then Continue For
                For Each item As String In Helper.SplitCommaSeparatedText(match.Groups(3).Value)
                    If item.Length > 0 Then result.Add(New Variable(item, lineNumber, match.Groups(1).Value = "Static"))
                Next
            Next
        End While
        Return result
    End Function

End Module
