Option Compare Text

Imports System.Text.RegularExpressions

''' <summary>
''' The preferences dialog: a check box for each boolean preference and a text box for each string
''' preference, each control named after its preference. OK saves the changed ones through
''' Preferences.SetPreference.
''' </summary>
Friend Class PreferencesForm

    Public Sub New()

        'This call is required by the designer.
        InitializeComponent()
        InitSettings()
    End Sub

    Private Sub InitSettings()
        Dim names As New List(Of String)(Preferences.BooleanPreferences.Keys)
        If Not names.Contains(QuickProcedureSkipNameInputbox.Name) Then names.Add(QuickProcedureSkipNameInputbox.Name)
        names.Sort()
        For Each name As String In names
            Dim found As Control() = Settings.Controls.Find(name, False)
            Dim box As CheckBox
            If found.Length > 0 Then
                box = CType(found(0), CheckBox)
            Else
                box = New CheckBox With {.Name = name, .Text = Caption(name), .AutoSize = True}
                Settings.Controls.Add(box)
            End If
            box.Checked = Preferences.PreferenceIsTrue(name)
            ' Keeps the designer's check box in the sorted order.
            Settings.Controls.SetChildIndex(box, Settings.Controls.Count - 1)
        Next

        Dim stringNames As New List(Of String)(Preferences.StringPreferences.Keys)
        stringNames.Sort()
        For Each name As String In stringNames
            Settings.Controls.Add(New System.Windows.Forms.Label With {.Text = Caption(name) & ":", .AutoSize = True})
            Settings.Controls.Add(New TextBox With {.Name = name, .Text = Preferences.GetPreferenceValue(name), .Width = 360})
        Next
    End Sub

    ''' <summary>
    ''' "ShowCodeExplorer" gives "Show Code Explorer".
    ''' </summary>
    Private Shared Function Caption(name As String) As String
        Return Regex.Replace(name, "(?<=[a-z0-9])(?=[A-Z])", " ")
    End Function

    Private Sub PreferencesForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Localizer.Instance.LocalizeControlCaptions(Me.Controls, Nothing)
    End Sub

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        ' Only changed values are saved, so the switches with side effects (tool windows,
        ' DisableHotkeys) act only when the user changed them.
        For Each ctrl As Control In Settings.Controls
            If TypeOf ctrl Is CheckBox Then
                Dim box As CheckBox = CType(ctrl, CheckBox)
                If box.Checked <> Preferences.PreferenceIsTrue(box.Name) Then Preferences.SetPreference(box.Name, box.Checked, True)
            ElseIf TypeOf ctrl Is TextBox Then
                If ctrl.Text <> Preferences.GetPreferenceValue(ctrl.Name) Then Preferences.SetPreference(ctrl.Name, ctrl.Text, True)
            End If
        Next
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
