Option Compare Text

Imports System.Text

''' <summary>
''' One member of an enum. Value is the text after "=" (Nothing when none is given).
''' </summary>
Public Class EnumMember
    Public Property Name As String
    Public Property Value As String
End Class

''' <summary>
''' An enum of a library or of the VBA project, and the VBA code the enum builder inserts for it:
''' the declaration and the helper functions &lt;Enum&gt;_ToString, String_To&lt;Enum&gt; and
''' IsValueIn&lt;Enum&gt;. Prefix is put before every member name that does not already start
''' with it. FirstLast adds the hidden members [_First] and [_Last] after the members, so they
''' do not change the numbering.
''' </summary>
Public Class EnumInfo
    Public Property Name As String = String.Empty
    Public Property Prefix As String = String.Empty
    Public Property IsPrivate As Boolean = False
    Public Property AddPublic As Boolean = False
    Public Property FirstLast As Boolean = False
    Public Property Members As New List(Of EnumMember)

    Private Const FirstMember As String = "[_First]"
    Private Const LastMember As String = "[_Last]"

    Private Function PrefixedName(member As EnumMember) As String
        Dim memberName = member.Name.Trim()
        If Not String.IsNullOrEmpty(Prefix) AndAlso Not memberName.StartsWith(Prefix) Then memberName = Prefix & memberName
        Return memberName
    End Function

    Private Function MemberNames() As List(Of String)
        Return Members.Where(Function(m) Not String.IsNullOrEmpty(m.Name) AndAlso m.Name.Trim().Length > 0).Select(Function(m) PrefixedName(m)).ToList()
    End Function

    ''' <summary>
    ''' "Private " or "Public " as chosen, else "" (an enum is Public by default). Functions
    ''' follow the enum: Private with a private enum, else Public.
    ''' </summary>
    Private Function EnumScope() As String
        If IsPrivate Then Return "Private "
        If AddPublic Then Return "Public "
        Return String.Empty
    End Function

    Private Function FunctionScope() As String
        Return If(IsPrivate, "Private ", "Public ")
    End Function

    Public Function DeclareEnum() As String
        Dim sb As New StringBuilder
        sb.AppendLine(EnumScope() & "Enum " & Name)
        For Each member As EnumMember In Members
            If String.IsNullOrEmpty(member.Name) OrElse member.Name.Trim().Length = 0 Then Continue For
            Dim line = vbTab & PrefixedName(member)
            If member.Value IsNot Nothing AndAlso member.Value.Trim().Length > 0 Then line &= " = " & member.Value.Trim()
            sb.AppendLine(line)
        Next
        Dim names = MemberNames()
        If FirstLast AndAlso names.Count > 0 Then
            sb.AppendLine(vbTab & FirstMember & " = " & names.First)
            sb.AppendLine(vbTab & LastMember & " = " & names.Last)
        End If
        sb.Append("End Enum")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Function &lt;Enum&gt;_ToString(value As &lt;Enum&gt;) As String: the member name of a value.
    ''' </summary>
    Public Function CreateFunctionEnum_ToString() As String
        Dim functionName = Name & "_ToString"
        Dim sb As New StringBuilder
        sb.AppendLine(FunctionScope() & "Function " & functionName & "(ByVal value As " & Name & ") As String")
        sb.AppendLine(vbTab & "Select Case value")
        For Each memberName In MemberNames()
            sb.AppendLine(vbTab & vbTab & "Case " & memberName & ": " & functionName & " = """ & memberName & """")
        Next
        sb.AppendLine(vbTab & "End Select")
        sb.Append("End Function")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Function String_To&lt;Enum&gt;(value As String) As &lt;Enum&gt;: the value of a member name;
    ''' an unknown name raises error 5 (invalid procedure call or argument).
    ''' </summary>
    Public Function CreateFunctionString_ToEnum() As String
        Dim functionName = "String_To" & Name
        Dim sb As New StringBuilder
        sb.AppendLine(FunctionScope() & "Function " & functionName & "(ByVal value As String) As " & Name)
        sb.AppendLine(vbTab & "Select Case value")
        For Each memberName In MemberNames()
            sb.AppendLine(vbTab & vbTab & "Case """ & memberName & """: " & functionName & " = " & memberName)
        Next
        sb.AppendLine(vbTab & vbTab & "Case Else: Err.Raise 5, """ & functionName & """, ""Not a member of " & Name & ": "" & value")
        sb.AppendLine(vbTab & "End Select")
        sb.Append("End Function")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Function IsValueIn&lt;Enum&gt;(value As Long) As Boolean: True for a value of one of the members.
    ''' </summary>
    Public Function CreateFunctionIsValueInEnum() As String
        Dim functionName = "IsValueIn" & Name
        Dim names = MemberNames()
        Dim sb As New StringBuilder
        sb.AppendLine(FunctionScope() & "Function " & functionName & "(ByVal value As Long) As Boolean")
        If names.Count > 0 Then
            sb.AppendLine(vbTab & "Select Case value")
            sb.AppendLine(vbTab & vbTab & "Case " & String.Join(", ", names) & ": " & functionName & " = True")
            sb.AppendLine(vbTab & "End Select")
        End If
        sb.Append("End Function")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Select Case expression with a Case for each member, the caret in the first: one Case listing
    ''' them all with singleCase; each assigning returnTo (the function's name) unless it is
    ''' Nothing; each on one line with compact; and a Case Else holding caseElseCode unless Nothing.
    ''' </summary>
    Public Function CreateSelectCase(expression As String, singleCase As Boolean, returnTo As String, compact As Boolean, caseElseCode As String) As List(Of String)
        Dim lines As New List(Of String) From {"Select Case " & expression}
        Dim cases = If(singleCase, New List(Of String) From {String.Join(", ", MemberNames())}, MemberNames())
        For Each caseList In cases
            Dim body = If(returnTo Is Nothing, "", returnTo & " = ") & If(lines.Count = 1, "<cursor>", "")
            If compact Then
                lines.Add(vbTab & "Case " & caseList & ": " & body)
            Else
                lines.Add(vbTab & "Case " & caseList)
                lines.Add(vbTab & vbTab & body)
            End If
        Next
        If caseElseCode IsNot Nothing Then
            If compact Then
                lines.Add(vbTab & "Case Else: " & caseElseCode)
            Else
                lines.Add(vbTab & "Case Else")
                lines.Add(vbTab & vbTab & caseElseCode)
            End If
        End If
        lines.Add("End Select")
        Return lines
    End Function

    ''' <summary>
    ''' A loop over the values of the enum: from [_First] to [_Last] when the enum has them, else
    ''' over an array of its members. The cursor is placed in the loop body.
    ''' </summary>
    Public Function CreateFragmentIteratingOverValues() As String
        Dim sb As New StringBuilder
        If FirstLast Then
            sb.AppendLine("Dim value As Long")
            sb.AppendLine("For value = " & Name & "." & FirstMember & " To " & Name & "." & LastMember)
            sb.AppendLine(vbTab & "<cursor>")
            sb.Append("Next value")
        Else
            sb.AppendLine("Dim value As Variant")
            sb.AppendLine("For Each value In Array(" & String.Join(", ", MemberNames()) & ")")
            sb.AppendLine(vbTab & "<cursor>")
            sb.Append("Next value")
        End If
        Return sb.ToString()
    End Function

End Class
