Imports System.Runtime.InteropServices
Imports Microsoft.Vbe.Interop

''' <summary>
''' The key handler: watches the keys typed into the editor's code pane and Immediate window and
''' raises the VariableMenu menu that the key and the preferences call for. Connect starts it
''' (unless DisableHotkeys is set) and stops it on disconnection. In the editor's process it hooks
''' the thread's message queue (WH_GETMESSAGE); where user32 is missing it filters the WinForms
''' message loop instead. Both hand it the same messages: WM_KEYDOWN, then WM_CHAR (the character
''' goes into the pane), then WM_KEYUP, when the pane holds the character and a menu can show.
''' </summary>
Friend Class KeyboardHook
    Implements IMessageFilter

    Private Const WM_NULL As Integer = 0
    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_KEYUP As Integer = &H101
    Private Const WM_CHAR As Integer = &H102
    Private Const WH_GETMESSAGE As Integer = 3
    Private Const PM_REMOVE As Integer = 1

    Private Delegate Function HookProc(code As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr

    <StructLayout(LayoutKind.Sequential)>
    Private Structure MSG
        Public hwnd As IntPtr
        Public message As Integer
        Public wParam As IntPtr
        Public lParam As IntPtr
        Public time As Integer
        Public x As Integer
        Public y As Integer
    End Structure

    <DllImport("user32.dll")>
    Private Shared Function SetWindowsHookEx(idHook As Integer, lpfn As HookProc, hMod As IntPtr, dwThreadId As Integer) As IntPtr
    End Function
    <DllImport("user32.dll")>
    Private Shared Function UnhookWindowsHookEx(hhk As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")>
    Private Shared Function CallNextHookEx(hhk As IntPtr, nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function
    <DllImport("kernel32.dll")>
    Private Shared Function GetCurrentThreadId() As Integer
    End Function

    ''' <summary>The signal words whose menu a preference switches; other signals always open.</summary>
    Private Shared ReadOnly SignalPreferences As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"dim", Preferences.DimTriggersMenu}, {"if", Preferences.IfTriggersMenu}, {"do", Preferences.DoTriggersMenu},
        {"for", Preferences.DoTriggersMenu}, {"fun", Preferences.FunctionTriggersMenu}, {"function", Preferences.FunctionTriggersMenu},
        {"sub", Preferences.SubTriggersMenu}, {"pri", Preferences.PrivateTriggersMenu}, {"private", Preferences.PrivateTriggersMenu},
        {"pu", Preferences.PublicTriggersMenu}, {"public", Preferences.PublicTriggersMenu},
        {"prop", Preferences.PropertyTriggersMenu}, {"property", Preferences.PropertyTriggersMenu}}
    ''' <summary>The builder that a signal opens ("OpenBuilder X"), and the preference that allows it.</summary>
    Private Shared ReadOnly BuilderPreferences As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"ConstantBuilder", Preferences.ConstantBuilderTrigger}, {"EnumBuilder", Preferences.EnumBuilderTrigger},
        {"MessageBoxBuilder", Preferences.MessageboxBuilderTrigger}, {"InputBoxBuilder", Preferences.InputboxBuilderTrigger},
        {"SelectCaseBuilder", Preferences.SelectCaseBuilderTrigger}, {"TypeBuilder", Preferences.TypeBuilderTrigger}}

    Private Shared _current As KeyboardHook = Nothing
    Private _hook As IntPtr = IntPtr.Zero
    Private _hookProc As HookProc = Nothing
    ''' <summary>The character typed by the key that is still down; acted on when the key is let go.</summary>
    Private _typed As Char = Nothing

    Friend Shared Sub Start()
        If _current IsNot Nothing Then Return
        _current = New KeyboardHook()
        Try
            _current._hookProc = AddressOf _current.GetMessageHook
            _current._hook = SetWindowsHookEx(WH_GETMESSAGE, _current._hookProc, IntPtr.Zero, GetCurrentThreadId())
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
        End Try
        If _current._hook = IntPtr.Zero Then Application.AddMessageFilter(_current)
    End Sub

    Friend Shared Sub [Stop]()
        If _current Is Nothing Then Return
        If _current._hook <> IntPtr.Zero Then
            UnhookWindowsHookEx(_current._hook)
        Else
            Application.RemoveMessageFilter(_current)
        End If
        _current = Nothing
    End Sub

    ''' <summary>The thread's messages as the editor takes them from its queue; a taken key becomes WM_NULL.</summary>
    Private Function GetMessageHook(code As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        If code >= 0 AndAlso wParam.ToInt32() = PM_REMOVE Then
            Dim msg As MSG = DirectCast(Marshal.PtrToStructure(lParam, GetType(MSG)), MSG)
            Dim m As Message = Message.Create(msg.hwnd, msg.message, msg.wParam, msg.lParam)
            If PreFilterMessage(m) Then
                msg.message = WM_NULL
                Marshal.StructureToPtr(msg, lParam, False)
            End If
        End If
        Return CallNextHookEx(_hook, code, wParam, lParam)
    End Function

    ''' <summary>True takes the key from the editor.</summary>
    Friend Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        If m.Msg <> WM_KEYDOWN AndAlso m.Msg <> WM_CHAR AndAlso m.Msg <> WM_KEYUP Then Return False
        Try
            Dim window As Window = EditorWindow(m.HWnd)
            If window Is Nothing Then Return False
            Dim immediate As Boolean = (window.Type = vbext_WindowType.vbext_wt_Immediate)
            Select Case m.Msg
                Case WM_KEYDOWN
                    ' A key taken here is not translated, so no character follows it.
                    _typed = Nothing
                    Return KeyDown(CType(m.WParam.ToInt32(), Keys) And Keys.KeyCode, immediate)
                Case WM_CHAR
                    _typed = ChrW(m.WParam.ToInt32())
                Case WM_KEYUP
                    Dim typed As Char = _typed
                    _typed = Nothing
                    If typed <> Nothing Then CharTyped(typed, immediate)
            End Select
        Catch ex As Exception
            Helper.ReportError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The editor's code window or Immediate window when it is active and the key goes to it. The
    ''' add-in's own windows (dialogs, tool windows, menus) are WinForms controls; the editor's panes
    ''' are not, unless a host shows them with WinForms: then the key must go to the pane's control.
    ''' </summary>
    Private Shared Function EditorWindow(hwnd As IntPtr) As Window
        If Connect.CurrentVBE Is Nothing Then Return Nothing
        Dim window As Window = Connect.CurrentVBE.ActiveWindow
        If window Is Nothing OrElse (window.Type <> vbext_WindowType.vbext_wt_CodeWindow AndAlso window.Type <> vbext_WindowType.vbext_wt_Immediate) Then Return Nothing
        If window.Type = vbext_WindowType.vbext_wt_CodeWindow AndAlso Connect.CurrentVBE.ActiveCodePane Is Nothing Then Return Nothing
        If Control.FromHandle(hwnd) IsNot Nothing AndAlso window.HWnd <> CInt(hwnd.ToInt64() And Integer.MaxValue) Then Return Nothing
        Return window
    End Function

    ''' <summary>Keys acted on before they reach the pane: Ctrl/Shift+Space and P, F, S. True when a menu showed.</summary>
    Private Function KeyDown(key As Keys, immediate As Boolean) As Boolean
        Dim modifiers As Keys = Control.ModifierKeys
        If key = Keys.Space AndAlso (modifiers = Keys.Control OrElse modifiers = Keys.Shift) Then
            Dim preference As String = If(modifiers = Keys.Control, Preferences.UseIntelliSenseByControlSpace, Preferences.UseIntelliSenseByShiftSpace)
            If Not Preferences.PreferenceIsTrue(preference) Then Return False
            Refresh()
            If immediate Then Return Show(Function(menu) menu.ShowImmediateMenuItems())
            ' The menu is for the caret's line: a selection over several lines has none.
            If Not CurrentModule.HasCurrentLine Then Return False
            Return Show(Function(menu) menu.ShowSelectedVariableMenuItems(preference))
        End If
        If Not immediate AndAlso (key = Keys.P OrElse key = Keys.F OrElse key = Keys.S) AndAlso (modifiers = Keys.None OrElse modifiers = Keys.Shift) Then
            Dim preference As String = If(key = Keys.P, Preferences.ProcedureTriggersMenu, If(key = Keys.F, Preferences.FunctionTriggersMenu, Preferences.SubTriggersMenu))
            ' A procedure is declared on an empty line outside the procedures.
            If Not Preferences.PreferenceIsTrue(preference) OrElse CaretLine().Trim.Length > 0 Then Return False
            Refresh()
            If CodeContext.CursorPosition.CursorPositionInModule = CodeContext.CodeContext.cpimCursorPositionInModule.cpimInsideProcedure Then Return False
            Return Show(Function(menu) menu.ShowProcedureMenu(key))
        End If
        Return False
    End Function

    ''' <summary>Characters acted on once they are in the pane: ".", "=", and a space after a signal word.</summary>
    Private Sub CharTyped(typed As Char, immediate As Boolean)
        Select Case typed
            Case "."c
                If Not Preferences.PreferenceIsTrue(Preferences.DotTriggersMembersMenu) Then Return
                Refresh()
                If immediate Then
                    Show(Function(menu) menu.ShowImmediateMenuItems())
                Else
                    Show(Function(menu) menu.ShowSelectedVariableMenuItems(Preferences.DotTriggersMembersMenu, afterDotInput:=True))
                End If
            Case "="c
                If immediate Then Return
                Refresh()
                Show(Function(menu) menu.ShowAssignOrCompareMenuItems(CodeContext.CodeContext.LeftPart))
            Case " "c
                If immediate Then Return
                ' A signal word alone on its line, the caret after it.
                Dim word As String = CaretLine().Trim
                If Not CodeContext.CodeContext.Signals.ContainsKey(word) AndAlso Not word.Equals("Debug.Print", StringComparison.OrdinalIgnoreCase) Then Return
                Refresh()
                If CodeContext.CodeContext.LeftPart.Trim <> word Then Return
                If CodeContext.CodeContext.Signals.ContainsKey(word) Then
                    Dim preference As String = Nothing
                    If Not String.IsNullOrEmpty(CodeContext.CodeContext.SignalBuilder) Then
                        BuilderPreferences.TryGetValue(CodeContext.CodeContext.SignalBuilder.Split(" "c).Last, preference)
                    Else
                        SignalPreferences.TryGetValue(word, preference)
                    End If
                    If preference Is Nothing OrElse Preferences.PreferenceIsTrue(preference) Then Show(Function(menu) menu.ShowSignalMenu(word))
                ElseIf word.Equals("Debug.Print", StringComparison.OrdinalIgnoreCase) AndAlso Preferences.PreferenceIsTrue(Preferences.DebugPrintTrigger) Then
                    Show(Function(menu) menu.ShowSelectedVariableMenuItems())
                End If
        End Select
    End Sub

    ''' <summary>The line of the active code pane that holds the caret, read before the whole context is.</summary>
    Private Shared Function CaretLine() As String
        Dim pane As CodePane = Connect.CurrentVBE.ActiveCodePane
        Dim startLine, startColumn, endLine, endColumn As Integer
        pane.GetSelection(startLine, startColumn, endLine, endColumn)
        If startLine > pane.CodeModule.CountOfLines Then Return ""
        Return pane.CodeModule.Lines(startLine, 1)
    End Function

    ''' <summary>The context of the caret as the pane now holds it, and the rules of the menu items there.</summary>
    Private Shared Sub Refresh()
        CodeContext.CodeContext.Refresh(True, True, False)
        RuleAllow.Initialize()
    End Sub

    ''' <summary>Shows a menu of a new VariableMenu (each keeps its own strip); it is in use until it closes.</summary>
    Private Shared Function Show(showMenu As Func(Of VariableMenu, Boolean)) As Boolean
        CodeContext.CodeContext.MenuItemExecuted = False
        CodeContext.CodeContext.IntellisenseIsUsed = True
        Dim shown As Boolean = showMenu(New VariableMenu())
        If Not shown Then CodeContext.CodeContext.IntellisenseIsUsed = False
        Return shown
    End Function
End Class
