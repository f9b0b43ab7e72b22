Option Compare Text

''' <summary>
''' Recordset code for DAO: the recordset is opened with CurrentDb.OpenRecordset (a snapshot to
''' read or browse, a dynaset to edit or add), then used in a With block, closed and released.
''' An existing Recordset variable of the procedure is reused, with its Set, Close and Nothing
''' lines when it already has them.
''' </summary>
Friend Class DaoRecordsetInserter
    Inherits RecordsetInserter

    Friend Const Library As String = "DAO"

    Public Sub New(tableName As String)
        Me.TableName = tableName
    End Sub

    ''' <summary>
    ''' Builds the code parts; with insert, the code is then inserted at the cursor.
    ''' </summary>
    Friend Shadows Sub Execute(insert As Boolean)
        Dim setExist, closeExist, nothingExist As Boolean
        Dim variableName As String = ExistingVariable(Me, Library, setExist, closeExist, nothingExist)
        ClearParts(Me)
        If String.IsNullOrEmpty(variableName) Then
            variableName = CStr(DefaultRecordsetVariableName(Library))
            DeclarationPart.Add("Dim " & variableName & " As " & Library & "." & RecordsetWord)
        End If
        If Not setExist Then
            Dim openType As String = If(Type = RecordsetType.Read OrElse Type = RecordsetType.Browse, "dbOpenSnapshot", "dbOpenDynaset")
            SetPart.Add("Set " & variableName & " = CurrentDb.OpenRecordset(""" & TableName & """, " & openType & ")")
        End If
        WithPart.AddRange(WithBlock(Me, variableName, False))
        If Not closeExist Then ClosePart.Add(variableName & CloseRecordsetLine)
        If Not nothingExist Then ClosePart.Add(String.Format(SetNothingLine, variableName))
        If insert Then Me.Insert()
    End Sub

    ''' <summary>
    ''' The Recordset variable already declared above the cursor in the current procedure, or
    ''' Nothing outside a procedure.
    ''' </summary>
    Friend Shared Function ExistingVariable(inserter As RecordsetInserter, library As String, ByRef setExist As Boolean, ByRef closeExist As Boolean, ByRef nothingExist As Boolean) As String
        If CodeContext.CurrentLine.Procedure Is Nothing Then Return Nothing
        Return inserter.FindVariable(RecordsetWord, library, setExist, closeExist, nothingExist)
    End Function

    Friend Shared Sub ClearParts(inserter As RecordsetInserter)
        inserter.DeclarationPart.Clear()
        inserter.SetPart.Clear()
        inserter.WithPart.Clear()
        inserter.ClosePart.Clear()
    End Sub

    ''' <summary>
    ''' The With block for the recordset type: Read prints the fields of the first record, Browse
    ''' of every record, Edit changes the first record and Add appends one; new values are the
    ''' defaults of the field types. DAO needs .Edit before a change, ADO does not.
    ''' </summary>
    Friend Shared Function WithBlock(inserter As RecordsetInserter, variableName As String, useAdo As Boolean) As List(Of String)
        Dim indent As String = CStr(inserter.Indent)
        Dim lines As New List(Of String) From {String.Format(WithLine, variableName)}
        Dim fieldReads As New List(Of String)
        Dim fieldWrites As New List(Of String)
        For Each field In inserter.Fields
            fieldReads.Add(String.Format(FieldLine, field.Key))
            Dim value As String = If(inserter.UsedADODataTypes, inserter.GetDefaultValueForADODataType(field.Value), inserter.GetDefaultValueForDAODataType(field.Value))
            If String.IsNullOrEmpty(value) Then value = """"""
            fieldWrites.Add(String.Format(FieldSetValueLine, field.Key, value))
        Next
        Dim printLine As String = DebugPrintLine & " " & String.Join(", ", fieldReads)
        Select Case inserter.Type
            Case RecordsetType.Read
                lines.Add(indent & "If Not .EOF Then")
                lines.Add(indent & indent & printLine)
                lines.Add(indent & EndIfLine)
            Case RecordsetType.Browse
                lines.Add(indent & DoWhileLine)
                lines.Add(indent & indent & printLine)
                lines.Add(indent & indent & MoveNextLine)
                lines.Add(indent & LoopLine)
            Case RecordsetType.Edit
                lines.Add(indent & "If Not .EOF Then")
                If Not useAdo Then lines.Add(indent & indent & ".Edit")
                lines.AddRange(fieldWrites.Select(Function(l) indent & indent & l))
                lines.Add(indent & indent & UpdateLine)
                lines.Add(indent & EndIfLine)
            Case RecordsetType.Add
                lines.Add(indent & AddNewLine)
                lines.AddRange(fieldWrites.Select(Function(l) indent & l))
                lines.Add(indent & UpdateLine)
        End Select
        lines.Add(EndWithLine)
        Return lines
    End Function

End Class
