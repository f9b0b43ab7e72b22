Imports System.Reflection

' Preferences (the user's files in AppData and the defaults merged in at start), experience levels (Simpler), dialog
' localisation (Localizer) and the module added to a project opened without one. Each test gives back the
' preference files and dictionaries as it found them.
Public Class PreferencesTests
    Implements IDisposable

    Private ReadOnly _booleans As Dictionary(Of String, Boolean)
    Private ReadOnly _strings As Dictionary(Of String, String)
    Private ReadOnly _booleanFile As String
    Private ReadOnly _stringFile As String

    ''' <summary>
    ''' Editor.Start runs before the snapshot, so it holds the preferences as the started add-in
    ''' sees them; ReadAllText throws if either preference file is missing at that point.
    ''' </summary>
    Public Sub New()
        Editor.Start()
        _booleans = New Dictionary(Of String, Boolean)(Preferences.BooleanPreferences)
        _strings = New Dictionary(Of String, String)(Preferences.StringPreferences)
        _booleanFile = File.ReadAllText(Preferences.BoolPreferencesFile)
        _stringFile = File.ReadAllText(Preferences.StringPreferencesFile)
    End Sub

    ''' <summary>
    ''' Files are written back from the text saved in New, and the dictionaries are replaced by the
    ''' snapshots rather than refilled, so keys a test added or cleared vanish with its dictionary
    ''' objects.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
        File.WriteAllText(Preferences.BoolPreferencesFile, _booleanFile)
        File.WriteAllText(Preferences.StringPreferencesFile, _stringFile)
        Preferences.BooleanPreferences = _booleans
        Preferences.StringPreferences = _strings
    End Sub

    <Fact>
    Public Sub SetPreference_SavesTheFile_SoInitializeReadsTheValuesBack()
        ' A Boolean preference is saved as VB's True, -1, which the file check below relies on.
        Preferences.SetPreference(Preferences.AddFragmentTitle, True)
        Preferences.SetPreference("Level", "2")

        ' Emptying both dictionaries before Initialize proves the values come back from the files,
        ' not from memory.
        Preferences.BooleanPreferences.Clear()
        Preferences.StringPreferences.Clear()
        Preferences.Initialize()

        Assert.True(Preferences.PreferenceIsTrue(Preferences.AddFragmentTitle))
        Assert.Equal("2", Preferences.GetPreferenceValue("Level"))
        Assert.Contains("AddFragmentTitle=-1", File.ReadAllLines(Preferences.BoolPreferencesFile))
    End Sub

    <Fact>
    Public Sub Compare_AddsOnlyTheKeysTheUserFileLacks_KeepingTheUsersValues()
        ' The GUID in "N" format (32 hex digits, no hyphens) gives each run its own defaults
        ' folder.
        Dim defaults = Path.Combine(Path.GetTempPath(), "welsatec-defaults-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(defaults)
        Dim userValue = Preferences.PreferenceIsTrue(Preferences.AddFragmentTitle)
        ' The default holds the opposite of the user's value (user True gives
        ' "AddFragmentTitle=0"), so an overwrite by Compare would fail the first assertion.
        File.WriteAllLines(Path.Combine(defaults, Preferences.BooleanPreferencesFileName),
                           {"AddFragmentTitle=" & If(userValue, "0", "-1"), "ShowWelcome=-1"})
        File.WriteAllLines(Path.Combine(defaults, Preferences.StringPreferencesFileName), {"Level=1", "Greeting=Hello"})
        Try
            Preferences.Compare(Path.Combine(defaults, Preferences.BooleanPreferencesFileName))
            Preferences.Compare(Path.Combine(defaults, Preferences.StringPreferencesFileName))
        Finally
            ' The folder is deleted even if Compare throws; the assertions only read what Compare
            ' left in memory and in the user files.
            Directory.Delete(defaults, True)
        End Try

        Assert.Equal(userValue, Preferences.PreferenceIsTrue(Preferences.AddFragmentTitle))
        Assert.True(Preferences.PreferenceIsTrue("ShowWelcome"))
        ' The default "Level=1" must not replace the user's level; this needs "Level" in the
        ' snapshot, or the lookup throws KeyNotFoundException.
        Assert.Equal(_strings("Level"), Preferences.GetPreferenceValue("Level"))
        Assert.Equal("Hello", Preferences.GetPreferenceValue("Greeting"))
        Assert.Contains("ShowWelcome=-1", File.ReadAllLines(Preferences.BoolPreferencesFile))
        Assert.Contains("Greeting=Hello", File.ReadAllLines(Preferences.StringPreferencesFile))
    End Sub

    ''' <summary>
    ''' The level of the Excel menus is preference ExcelSimpler; AppData\ExcelSimpler\All.txt lists the items a level
    ''' can leave out and &lt;level&gt;.txt those it keeps. The menus ask one Simpler, made when the first menu is built
    ''' (CommandBarControl), so the test lets the next menu make it anew, and again after.
    ''' </summary>
    <Fact>
    Public Sub Level_HidesTheMenuItemsItsSimplerFileLeavesOut()
        ' The shared Simpler is cleared before the menu opens so it is built again from the new
        ' files, and cleared after so later tests don't inherit the Beginner level.
        Dim simpler = GetType(CommandBarControl).GetField("_simpler", BindingFlags.Static Or BindingFlags.NonPublic)
        Dim folder = Path.Combine(AppSettings.AppDataFolder(), "ExcelSimpler")
        Directory.CreateDirectory(folder)
        File.WriteAllLines(Path.Combine(folder, "All.txt"), {"Application", "Workbook", "Worksheet", "Range"})
        File.WriteAllLines(Path.Combine(folder, "Beginner.txt"), {"Worksheet", "Range"})
        Preferences.SetPreference("ExcelSimpler", "Beginner")
        simpler.SetValue(Nothing, Nothing)
        Try
            Bar().Controls("Excel").Execute()

            ' Intersect keeps the menu's order and Captions lists only available items, so this
            ' checks that Application and Workbook are hidden and Worksheet comes before Range.
            Assert.Equal({"Worksheet", "Range"},
                         Captions(QuickMenu.LastButtonMenu.MenuStrip.Items).Intersect({"Application", "Workbook", "Worksheet", "Range"}))
        Finally
            Directory.Delete(folder, True)
            simpler.SetValue(Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>The dialogs are translated from AppPath\lan-XX.txt (lan-DE.txt ships) when LocalizedDialogues is on;
    ''' the dialog's Load does it.</summary>
    <Fact>
    Public Sub LocalizedDialogues_TranslateTheCaptionsFromTheLanFile_WithTheirAccessKeys()
        ' Set before the dialog exists, since its Load reads the preference.
        Preferences.SetPreference(Preferences.LocalizedDialogues, True)

        Using dialog As New DialogConstantCreator()
            ' Show raises Load, which translates the captions.
            dialog.Show()

            ' The ampersands must survive translation, so the access keys remain.
            Assert.Equal({"&Name", "&Typ", "&Wert", "&Bereich", "Abbrechen", "OK", "Public"},
                         {dialog.LabelName.Text, dialog.LabelType.Text, dialog.LabelValue.Text, dialog.LabelScope.Text,
                          dialog.ButtonCancel.Text, dialog.ButtonOK.Text, dialog.RadioButtonPublic.Text})
            dialog.Close()
        End Using
    End Sub

    <Fact>
    Public Sub OpeningAProjectWithoutModules_AddsModule1_OnlyWhenThePreferenceIsOn()
        Preferences.SetPreference(Preferences.AddModuleOnOpenIfNonePresent, True)
        ' Adding a project stands in for opening one without modules.
        Dim opened = Editor.Vbe.VBProjects.Add()

        Assert.Equal({"Module1"}, opened.VBComponents.Cast(Of VBComponent).Select(Function(c) c.Name))
        ' VBComponents is one-based.
        Assert.Equal(vbext_ComponentType.vbext_ct_StdModule, opened.VBComponents.Item(1).Type)

        Preferences.SetPreference(Preferences.AddModuleOnOpenIfNonePresent, False)

        ' With the preference off, a new project stays empty.
        Assert.Equal(0, Editor.Vbe.VBProjects.Add().VBComponents.Count)
    End Sub

    <Fact>
    Public Sub ToolbarConfiguration_HidesOrRenamesTheButtons_FromTheNextStart()
        ' The handler answers the next box: column 0 names the button, column 1 hides it, column 2
        ' renames it; the restart notice's answer is queued before OK is clicked, because that
        ' notice is the next box to come.
        Editor.Answer(Sub(box)
                          Dim rows = DirectCast(box, DialogToolbarConfiguration).grdToolbar.Rows.Cast(Of DataGridViewRow)()
                          rows.Single(Function(r) CStr(r.Cells(0).Value) = "Comment").Cells(1).Value = "Hide"
                          rows.Single(Function(r) CStr(r.Cells(0).Value) = "Uncomment").Cells(2).Value = "Uncomment Lines"
                          Editor.Answer(Sub(restart) Editor.Click(restart, "OK"))
                          Editor.Click(box, "OK")
                      End Sub)

        Menus.Item("Code", "Settings", "Toolbar...").PerformClick()
        ' A function, so the captions are read afresh from the bar each time it is called.
        Dim captions = Function() Menus.Bar().Controls.Cast(Of Microsoft.Office.Core.CommandBarControl)().Select(Function(c) c.Caption).ToList()
        ' The current bar is unchanged; the new configuration applies only from the next start.
        Assert.Contains("C&omment", captions())
        ' Starting again rebuilds the bar from the saved configuration.
        Editor.Start()

        Assert.DoesNotContain("C&omment", captions())
        Assert.Contains("Uncomment Lines", captions())
    End Sub
End Class
