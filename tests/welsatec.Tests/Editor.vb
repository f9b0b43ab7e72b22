Imports Extensibility

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The stand-in editor with one project, started as the host starts it: a fresh AppData/LocalAppData for the
''' process, the add-in created by its ProgId and connected.
''' </summary>
Public Module Editor
    Private ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "welsatec-tests-" & Guid.NewGuid().ToString("N"))
    Friend Vbe As VBE
    Friend AddIn As IDTExtensibility2

    Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Home, "roaming"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Home, "local"))
        Environment.SetEnvironmentVariable("HOME", Home)
    End Sub

    ''' <summary>A new editor holding Module1 with the given code, its pane active; the add-in connected.</summary>
    Friend Function Start(Optional code As String = "", Optional app As String = "Excel") As CodeModule
        [Stop]()
        Vbe = New VBE(app)
        Dim project = Vbe.VBProjects.Add()
        Dim component = project.VBComponents.Add(vbext_ComponentType.vbext_ct_StdModule)
        If code <> "" Then component.CodeModule.AddFromString(code)
        component.Activate()
        Dim busyBefore = BusyPoolThreads()
        AddIn = DirectCast(CreateObject("welsatec.Connect"), IDTExtensibility2)
        AddIn.OnConnection(Vbe, ext_ConnectMode.ext_cm_Startup, Nothing, {})
        AddIn.OnStartupComplete({})
        StripeBilling.Unpaid.Install()
        ' The workers the add-in starts for its class menus are done first: their menus are then built on this thread as
        ' soon as it handles its messages.
        Dim until = DateTime.Now.AddSeconds(10)
        While BusyPoolThreads() > busyBefore AndAlso DateTime.Now < until
            Threading.Thread.Sleep(20)
        End While
        Return component.CodeModule
    End Function

    Private Function BusyPoolThreads() As Integer
        Dim available, maximum, io As Integer
        Threading.ThreadPool.GetAvailableThreads(available, io)
        Threading.ThreadPool.GetMaxThreads(maximum, io)
        Return maximum - available
    End Function

    Friend Sub [Stop]()
        If AddIn Is Nothing Then Return
        ' A menu left open is closed first, as a click elsewhere closes it: its class menus left open after the stop
        ' would fail to paint (Mono) under a later modal box.
        QuickMenu.LastButtonMenu?.MenuStrip?.Close()
        AddIn.OnBeginShutdown({})
        AddIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, {})
        AddIn = Nothing
    End Sub

    ''' <summary>Puts the caret at line/column (1-based), as a click in the code pane does.</summary>
    Friend Sub Caret(line As Integer, column As Integer)
        Vbe.ActiveCodePane.SetSelection(line, column, line, column)
    End Sub

    ''' <summary>
    ''' What the user does in the next modal box (dialog, message box, input box) that opens on this thread: once the box
    ''' shows, reply is called with it. Disposing what it gives back takes the answer back.
    ''' </summary>
    Friend Function Answer(reply As Action(Of Form)) As IDisposable
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim box = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
                                   If box Is Nothing Then Return
                                   timer.Dispose()
                                   Try
                                       reply(box)
                                   Catch ex As Exception
                                       Console.WriteLine(ex) ' the box is closed, so that the test goes on to fail
                                       box.Enabled = True ' a box left disabled (Mono) does not close
                                       box.Close()
                                   End Try
                               End Sub
        timer.Start()
        Return timer
    End Function

    ''' <summary>Clicks the button with that text (a message box's "No", a dialog's "OK") in the box.</summary>
    Friend Sub Click(box As Control, button As String)
        For Each control As Control In box.Controls
            If TypeOf control Is Button AndAlso control.Text.Replace("&", "") = button Then
                DirectCast(control, Button).PerformClick()
                Return
            End If
            Click(control, button)
        Next
    End Sub

    ''' <summary>
    ''' Runs the action as outside a test runner (where, e.g., CodeInserter leaves the caret where it was and the menu
    ''' leaves Declare Property disabled): the flag that CodeContext.ExecutedFromTest keeps is cleared for the action.
    ''' </summary>
    Friend Sub AsInTheEditor(action As Action)
        Dim flag = GetType(AppSettings).Assembly.GetType("welsatec.CodeContext.CodeContext").
            GetField("_executedFromTest", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        Dim underTest = flag.GetValue(Nothing)
        flag.SetValue(Nothing, False)
        Try
            action()
        Finally
            flag.SetValue(Nothing, underTest)
        End Try
    End Sub

    ''' <summary>A message box's caption and text (Mono's box draws its text, held in msgbox_text).</summary>
    Friend Function Shown(box As Form) As String
        Return box.Text & ": " & CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(box))
    End Function

    Friend Function Text(cm As CodeModule) As String
        Return If(cm.CountOfLines = 0, "", cm.Lines(1, cm.CountOfLines))
    End Function

    Friend Function Lines(cm As CodeModule) As String()
        Return Text(cm).Split({vbCrLf}, StringSplitOptions.None)
    End Function
End Module
