Option Compare Text

''' <summary>
''' Recordset code for ADO: a new ADODB.Recordset opened on CurrentProject.Connection (forward-only
''' and read-only to read or browse, keyset and optimistic to edit or add; a table by name, a query
''' through its SELECT), then used in a With block, closed and released.
''' </summary>
Friend Class AdoRecordsetInserter
    Inherits RecordsetInserter

    Friend Const Library As String = "ADODB"

    Public Sub New(tableName As String)
        Me.TableName = tableName
    End Sub

    ''' <summary>
    ''' Builds the code parts; with insert, the code is then inserted at the cursor.
    ''' </summary>
    Friend Shadows Sub Execute(insert As Boolean)
        Dim setExist, closeExist, nothingExist As Boolean
        Dim variableName As String = DaoRecordsetInserter.ExistingVariable(Me, Library, setExist, closeExist, nothingExist)
        DaoRecordsetInserter.ClearParts(Me)
        If String.IsNullOrEmpty(variableName) Then
            variableName = CStr(DefaultRecordsetVariableName(Library))
            DeclarationPart.Add("Dim " & variableName & " As " & Library & "." & RecordsetWord)
        End If
        If Not setExist Then
            SetPart.Add("Set " & variableName & " = New " & Library & "." & RecordsetWord)
            Dim readOnlyAccess As Boolean = Type = RecordsetType.Read OrElse Type = RecordsetType.Browse
            Dim cursor As String = If(readOnlyAccess, "adOpenForwardOnly, adLockReadOnly", "adOpenKeyset, adLockOptimistic")
            Dim source As String = If(IsTable, """" & TableName & """", """SELECT * FROM [" & TableName & "]""")
            Dim command As String = If(IsTable, "adCmdTable", "adCmdText")
            SetPart.Add(variableName & ".Open " & source & ", CurrentProject.Connection, " & cursor & ", " & command)
        End If
        WithPart.AddRange(DaoRecordsetInserter.WithBlock(Me, variableName, True))
        If Not closeExist Then ClosePart.Add(variableName & CloseRecordsetLine)
        If Not nothingExist Then ClosePart.Add(String.Format(SetNothingLine, variableName))
        If insert Then Me.Insert()
    End Sub

End Class
