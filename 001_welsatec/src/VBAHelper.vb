Option Compare Text

Imports System.Text.RegularExpressions

''' <summary>
''' Facts about VBA's types and names: which types are objects, enums, numbers or simple values,
''' legal names, and the type lists the menus offer (the lists of Types). Members are reached as
''' VBAHelper.X or bare.
''' </summary>
Friend Module VBAHelper

    ''' <summary>
    ''' The words after which a "=" compares rather than assigns, as in "If x =" or "Do While x =".
    ''' </summary>
    Friend ReadOnly LogicalAndConditionOperators As New List(Of String) From {"If", "ElseIf", "And", "Or", "Not", "Xor", "Eqv", "Imp", "While", "Until"}

    ''' <summary>
    ''' The types whose values are written as literals, so an argument of such a type needs no
    ''' declared variable.
    ''' </summary>
    Friend ReadOnly ArgumentTypeWithoutDeclaringVariable As New List(Of String) From {"String", "Boolean", "Byte", "Integer", "Long", "LongLong", "LongPtr", "Single", "Double", "Currency", "Decimal", "Date"}

    Friend ReadOnly RealTypes As List(Of String) = Types.RealTypes
    Friend ReadOnly IntegralTypes As List(Of String) = Types.IntegralTypes
    Friend ReadOnly NumericTypes As List(Of String) = Types.NumericTypes
    Friend ReadOnly VariantTypes As List(Of String) = Types.VariantTypes

    Friend Function VBATypes() As List(Of String)
        Return Types.VBATypes()
    End Function

    Private ReadOnly _numericTypes As New List(Of String) From {"Byte", "Integer", "Long", "LongLong", "LongPtr", "Single", "Double", "Currency", "Decimal"}
    Private ReadOnly _simpleTypes As New List(Of String) From {"Boolean", "Byte", "Integer", "Long", "LongLong", "LongPtr", "Single", "Double", "Currency", "Decimal", "Date", "String", "Variant"}

    Private Function BareType(typeName As String) As String
        Dim name As String = typeName.Trim()
        If name.EndsWith("()") Then name = name.Substring(0, name.Length - 2)
        ' "String * 10" is a fixed-length String.
        If name.Contains("*") Then name = name.Substring(0, name.IndexOf("*"c)).Trim()
        Return name
    End Function

    ''' <summary>
    ''' True for VBA's number types (Byte ... Decimal).
    ''' </summary>
    Friend Function IsNumericType(typeName As String) As Boolean
        If String.IsNullOrEmpty(typeName) Then Return False
        Return _numericTypes.Contains(BareType(typeName), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' True for VBA's built-in value types: numbers, Boolean, Date, String and Variant.
    ''' </summary>
    Friend Function IsSimpleVbaType(typeName As String) As Boolean
        If String.IsNullOrEmpty(typeName) Then Return False
        Return _simpleTypes.Contains(BareType(typeName), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' True when the type is an enum of the library, or without a library one of the project's
    ''' or of a referenced library (EnumsInfo.GetEnum); enumInfo returns it. A qualified name
    ''' ("Excel.XlDirection") names its library itself.
    ''' </summary>
    Friend Function IsEnum(typeName As String, Optional library As String = Nothing, Optional ByRef enumInfo As EnumInfo = Nothing) As Boolean
        enumInfo = Nothing
        If String.IsNullOrEmpty(typeName) Then Return False
        Dim name As String = BareType(typeName)
        If IsSimpleVbaType(name) OrElse name = "Object" Then Return False
        If name.Contains(".") Then
            If String.IsNullOrEmpty(library) Then library = name.Substring(0, name.LastIndexOf("."c))
            name = name.Substring(name.LastIndexOf("."c) + 1)
        End If
        Try
            enumInfo = EnumsInfo.GetEnum(library, name)
            If enumInfo Is Nothing AndAlso Not String.IsNullOrEmpty(library) Then enumInfo = EnumsInfo.GetEnum(Nothing, name)
        Catch
            enumInfo = Nothing
        End Try
        Return enumInfo IsNot Nothing
    End Function

    ''' <summary>
    ''' True when a variable of the type holds an object (and so is assigned with Set): any type
    ''' that is not one of VBA's value types and not an enum. "Object", "Collection" and library
    ''' classes such as "Range" are objects; "Long", "Variant" and an enum are not.
    ''' </summary>
    Friend Function IsObjectType(typeName As String, Optional library As String = Nothing) As Boolean
        If String.IsNullOrEmpty(typeName) OrElse String.IsNullOrEmpty(typeName.Trim()) Then Return False
        Dim name As String = BareType(typeName)
        If IsSimpleVbaType(name) Then Return False
        If name = "Object" OrElse name = "Collection" Then Return True
        Return Not IsEnum(name, library)
    End Function

    ''' <summary>
    ''' A legal VBA name made from text: characters other than letters, digits and "_" become
    ''' "_", a name not starting with a letter gets an "x" in front, and the result is cut to
    ''' maxLength. "1st name!" gives "x1st_name_".
    ''' </summary>
    Friend Function NormalizeVBAName(name As String, maxLength As Integer) As String
        If String.IsNullOrEmpty(name) Then Return name
        Dim result As String = Regex.Replace(name.Trim(), "[^A-Za-z0-9_]", "_")
        If result.Length = 0 OrElse Not Char.IsLetter(result(0)) Then result = "x" & result
        If maxLength > 0 AndAlso result.Length > maxLength Then result = result.Substring(0, maxLength)
        Return result
    End Function

End Module
