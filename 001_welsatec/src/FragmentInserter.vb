Imports System.ComponentModel

''' <summary>
''' Binds the variable markers of a fragment that has more than one: for each marker the user
''' picks an existing variable of its type or types a new name. OK inserts the fragment with the
''' chosen names, declaring the new variables. In demo mode the form is not shown: the load handler
''' picks the defaults and GetCode gives the code for the preview.
''' </summary>
Public Class FragmentInserter
    Private ReadOnly _fragment As String
    Private ReadOnly _variableMarkers As List(Of String)
    Private ReadOnly _possibleVariables As Dictionary(Of String, List(Of Variable))
    Private ReadOnly _menuItem As ToolStripMenuItem
    Private ReadOnly _demo As Boolean
    Private ReadOnly _choices As New Dictionary(Of String, ComboBox)

    Friend Property ExistingVariables As List(Of Variable) = Nothing
    Friend Property HelpUrl As String = Nothing
    Friend Property FileFragment As String = Nothing

    Friend Sub New(fragment As String, variableMarkers As List(Of String), possibleVariables As Dictionary(Of String, List(Of Variable)),
                   menuItem As ToolStripMenuItem, demo As Boolean)
        InitializeComponent()
        _fragment = fragment
        _variableMarkers = If(variableMarkers, New List(Of String))
        _possibleVariables = If(possibleVariables, New Dictionary(Of String, List(Of Variable)))
        _menuItem = menuItem
        _demo = demo
    End Sub

    ''' <summary>
    ''' One row a marker: the marker's type (and role) and a list of the candidate variables.
    ''' </summary>
    Friend Sub FragmentInserter_Load(sender As Object, e As EventArgs) Handles Me.Load
        If _choices.Count > 0 Then Return
        Dim takenNames As New List(Of String)
        If ExistingVariables IsNot Nothing Then takenNames.AddRange(ExistingVariables.Select(Function(v) v.Name))
        tlpVariables.SuspendLayout()
        For Each marker As String In _variableMarkers
            If _choices.ContainsKey(marker) Then Continue For
            Dim candidates As List(Of Variable) = Nothing
            _possibleVariables.TryGetValue(marker, candidates)
            Dim combo As New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDown}
            If candidates IsNot Nothing Then combo.Items.AddRange(candidates.Select(Function(v) CObj(v.Name)).ToArray)
            ' A marker with a role ("<String:fileName>") proposes a new variable of that name unless
            ' one exists; a marker without one takes the first candidate.
            Dim hasRole As Boolean = marker.Contains(":")
            Dim roleVariable As Variable = Nothing
            If hasRole AndAlso candidates IsNot Nothing Then
                Dim role As String = marker.TrimStart("<"c).TrimEnd(">"c).Split(":"c)(1)
                roleVariable = candidates.FirstOrDefault(Function(v) v.Name.Equals(role, StringComparison.OrdinalIgnoreCase))
            End If
            If roleVariable IsNot Nothing Then
                combo.SelectedItem = roleVariable.Name
            ElseIf candidates Is Nothing OrElse candidates.Count = 0 OrElse hasRole Then
                Dim newName As String = ProposeName(marker, takenNames)
                If Not combo.Items.Contains(newName) Then combo.Items.Insert(0, newName)
                takenNames.Add(newName)
                combo.SelectedItem = newName
            Else
                combo.SelectedIndex = 0
            End If
            AddHandler combo.TextChanged, AddressOf Choice_Changed
            _choices.Add(marker, combo)
            tlpVariables.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            tlpVariables.Controls.Add(New System.Windows.Forms.Label With {.Text = marker.TrimStart("<"c).TrimEnd(">"c).Replace(":", " "), .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, tlpVariables.RowCount)
            tlpVariables.Controls.Add(combo, 1, tlpVariables.RowCount)
            tlpVariables.RowCount += 1
        Next
        tlpVariables.ResumeLayout()
        txtCode.Text = GetCode().Replace("<cursor>", "")
        If Not _demo Then Localizer.Instance.LocalizeControlCaptions(Me.Controls)
    End Sub

    ''' <summary>
    ''' The fragment with each marker replaced by the chosen variable name.
    ''' </summary>
    Friend Function GetCode() As String
        Dim code As String = _fragment
        For Each choice As KeyValuePair(Of String, ComboBox) In _choices
            Dim name As String = ChosenName(choice.Value)
            If name.Length > 0 Then code = code.Replace(choice.Key, name)
        Next
        Return code
    End Function

    Private Shared Function ChosenName(combo As ComboBox) As String
        Dim name As String = combo.Text.Trim
        ' Without a window handle (demo mode) the text may not follow the selection yet.
        If name.Length = 0 AndAlso combo.SelectedItem IsNot Nothing Then name = combo.SelectedItem.ToString
        Return name
    End Function

    ''' <summary>
    ''' The chosen names that are no existing variable, as variables of their marker's type:
    ''' "&lt;Excel.RangeArray:target&gt;" with "cells" gives cells, an array of Excel.Range.
    ''' </summary>
    Private Function NewVariables() As List(Of Variable)
        Dim variables As New List(Of Variable)
        For Each choice As KeyValuePair(Of String, ComboBox) In _choices
            Dim name As String = ChosenName(choice.Value)
            If name.Length = 0 OrElse IsExistingVariable(choice.Key, name) OrElse
                    choice.Key.Equals(FragmentCodeBuilder.ClassMarker, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim typeName As String = choice.Key.TrimStart("<"c).TrimEnd(">"c).Split(":"c)(0)
            Dim isArray As Boolean = typeName.EndsWith("Array") AndAlso typeName <> "Array"
            If isArray Then typeName = typeName.Substring(0, typeName.Length - "Array".Length)
            Dim variable As New Variable(name, typeName)
            variable.IsArray = isArray
            ' As FragmentCodeBuilder.Parse does: a variable the fragment assigns gets no assignment.
            Dim code As String = GetCode()
            variable.UseAssignment = Not (code.Contains("For Each " & name) OrElse code.Contains(name & " =") OrElse code.Contains(name & "="))
            variables.Add(variable)
        Next
        Return variables
    End Function

    Private Function IsExistingVariable(marker As String, name As String) As Boolean
        Dim candidates As List(Of Variable) = Nothing
        If _possibleVariables.TryGetValue(marker, candidates) AndAlso candidates.Any(Function(v) v.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) Then Return True
        Return ExistingVariables IsNot Nothing AndAlso ExistingVariables.Any(Function(v) v.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' A new variable's name: the marker's role ("&lt;Range:target&gt;" gives "target"), else the
    ''' name proposed for its type, made unique with a number.
    ''' </summary>
    Private Shared Function ProposeName(marker As String, takenNames As List(Of String)) As String
        Dim parts As String() = marker.TrimStart("<"c).TrimEnd(">"c).Split(":"c)
        Dim typeName As String = parts(0).Split("."c).Last
        Dim name As String = If(parts.Length > 1, parts(1), Nothing)
        If String.IsNullOrEmpty(name) Then
            name = New NewItemVariable With {.TypeName = typeName, .DeclaredVariables = New List(Of String)(takenNames)}.Name(False)
        End If
        If String.IsNullOrEmpty(name) Then name = Char.ToLower(typeName(0)) & typeName.Substring(1)
        Dim unique As String = name
        Dim counter As Integer = 1
        While takenNames.Contains(unique, StringComparer.OrdinalIgnoreCase)
            counter += 1
            unique = name & counter.ToString
        End While
        Return unique
    End Function

    Private Sub Choice_Changed(sender As Object, e As EventArgs)
        txtCode.Text = GetCode().Replace("<cursor>", "")
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        DialogResult = System.Windows.Forms.DialogResult.OK
        ClassFragments.InsertFragmentCode(GetCode(), TryCast(_menuItem, MenuItem), FileFragment, False, False, NewVariables())
        Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub FragmentInserter_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles Me.HelpButtonClicked
        If Not String.IsNullOrEmpty(HelpUrl) Then Process.Start(HelpUrl)
        e.Cancel = True
    End Sub
End Class
