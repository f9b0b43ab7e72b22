Imports System.ComponentModel

''' <summary>
''' Binds the variable markers of a fragment that has more than one: for each marker the user
''' picks an existing variable of its type or types a new name. OK inserts the fragment with the
''' chosen variables, declaring the new ones. In demo mode the form is not shown: the load handler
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
    ''' One row a marker: the marker's type (and role) and a list of the candidate variables,
    ''' with the first candidate chosen, or a new name when there is none.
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
            If candidates Is Nothing OrElse candidates.Count = 0 Then
                Dim newName As String = ProposeName(marker, takenNames)
                combo.Items.Add(newName)
                takenNames.Add(newName)
            End If
            combo.SelectedIndex = 0
            AddHandler combo.TextChanged, AddressOf Choice_Changed
            _choices.Add(marker, combo)
            tlpVariables.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            tlpVariables.Controls.Add(New System.Windows.Forms.Label With {.Text = marker.TrimStart("<"c).TrimEnd(">"c).Replace(":", " "), .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, tlpVariables.RowCount)
            tlpVariables.Controls.Add(combo, 1, tlpVariables.RowCount)
            tlpVariables.RowCount += 1
        Next
        tlpVariables.ResumeLayout()
        txtCode.Text = BuildCode(True).Replace("<cursor>", "")
        If Not _demo Then Localizer.Instance.LocalizeControlCaptions(Me.Controls)
    End Sub

    ''' <summary>
    ''' The fragment with each marker replaced by the chosen variable name.
    ''' </summary>
    Friend Function GetCode() As String
        Return BuildCode(_demo)
    End Function

    ''' <summary>
    ''' With plainNames every marker becomes the chosen name. Otherwise a name that is not an
    ''' existing variable becomes the marker "&lt;Type:name&gt;", so the fragment builder declares
    ''' it: "&lt;Range:target&gt;" with "rngTarget" typed gives "&lt;Range:rngTarget&gt;".
    ''' </summary>
    Private Function BuildCode(plainNames As Boolean) As String
        Dim code As String = _fragment
        For Each choice As KeyValuePair(Of String, ComboBox) In _choices
            Dim name As String = choice.Value.Text.Trim
            ' Without a window handle (demo mode) the text may not follow the selection yet.
            If name.Length = 0 AndAlso choice.Value.SelectedItem IsNot Nothing Then name = choice.Value.SelectedItem.ToString
            If name.Length = 0 Then Continue For
            If plainNames OrElse IsExistingVariable(choice.Key, name) OrElse
                    choice.Key.Equals(FragmentCodeBuilder.ClassMarker, StringComparison.OrdinalIgnoreCase) Then
                code = code.Replace(choice.Key, name)
            Else
                code = code.Replace(choice.Key, "<" & choice.Key.TrimStart("<"c).TrimEnd(">"c).Split(":"c)(0) & ":" & name & ">")
            End If
        Next
        Return code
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
        txtCode.Text = BuildCode(True).Replace("<cursor>", "")
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        DialogResult = System.Windows.Forms.DialogResult.OK
        ClassFragments.InsertFragmentCode(BuildCode(False), TryCast(_menuItem, MenuItem), FileFragment, False, False)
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
