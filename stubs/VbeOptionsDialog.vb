' Stand-in for the VBA editor's Tools > Options dialog (what control 522 opens), which can't be had here: modeless, in
' its plainest form. The Editor tab holds Auto Syntax Check (where the focus starts), the General tab the Error
' Trapping options; OK writes them where the editor keeps them, HKCU\Software\Microsoft\VBA\<major>.<minor>\Common
' (SyntaxChecking, BreakOnAllErrors, BreakOnServerErrors = Break in Class Module). Like the editor, the dialog takes
' the keyboard focus when it opens and handles its dialog keys (Tab, arrows, Enter) itself, also when no message loop
' runs (SendKeys then delivers its keys through Application.DoEvents, which on Mono skips the dialog-key step).
Imports System.Runtime.InteropServices

Namespace Stubs

    Friend Class VbeOptionsDialog
        Inherits Form
        Implements IMessageFilter

        Private ReadOnly _key As String
        Private ReadOnly _syntaxChecking As New CheckBox With {.Text = "Auto Syntax Check", .Location = New Point(12, 12), .AutoSize = True}
        Private ReadOnly _trapping As New OptionGroup With {.Text = "Error Trapping", .Location = New Point(12, 12), .Size = New Size(240, 100)}

        ''' <summary>Opens the dialog for the editor of that version ("7.01" keeps its options under VBA\7.1).</summary>
        Friend Shared Sub Open(version As String)
            Dim dialog As New VbeOptionsDialog(version)
            dialog.Show()
            dialog.TakeFocus()
        End Sub

        Private Sub New(version As String)
            Dim parts = version.Split("."c)
            _key = String.Format("HKEY_CURRENT_USER\Software\Microsoft\VBA\{0}.{1}\Common", parts(0), CInt(parts(1)))
            Text = "Options"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            ClientSize = New Size(420, 300)
            Dim tabs As New TabControl With {.Location = New Point(6, 6), .Size = New Size(408, 250)}
            For Each page In {"Editor", "Editor Format", "General", "Docking"}
                tabs.TabPages.Add(page)
            Next
            tabs.TabPages(0).Controls.Add(_syntaxChecking)
            _syntaxChecking.Checked = Setting("SyntaxChecking", 1) = 1
            For Each caption In {"Break on All Errors", "Break in Class Module", "Break on Unhandled Errors"}
                _trapping.Controls.Add(New RadioButton With {.Text = caption, .Location = New Point(12, 20 + 24 * _trapping.Controls.Count), .AutoSize = True})
            Next
            DirectCast(_trapping.Controls(If(Setting("BreakOnAllErrors", 0) = 1, 0, If(Setting("BreakOnServerErrors", 0) = 1, 1, 2))), RadioButton).Checked = True
            tabs.TabPages(2).Controls.Add(_trapping)
            Dim ok As New Button With {.Text = "OK", .Location = New Point(170, 266)}
            Dim cancel As New Button With {.Text = "Cancel", .Location = New Point(252, 266)}
            Dim help As New Button With {.Text = "Help", .Location = New Point(334, 266)} ' the stand-in has no help to show
            Controls.AddRange({tabs, ok, cancel, help})
            AcceptButton = ok
            CancelButton = cancel
            AddHandler ok.Click, AddressOf OkClick
            AddHandler cancel.Click, Sub() Close()
            ActiveControl = _syntaxChecking
            Application.AddMessageFilter(Me)
        End Sub

        Private Function Setting(name As String, defaultValue As Integer) As Integer
            Return CInt(If(Microsoft.Win32.Registry.GetValue(_key, name, defaultValue), defaultValue))
        End Function

        Private Sub OkClick(sender As Object, e As EventArgs)
            Dim chosen = _trapping.Controls.OfType(Of RadioButton)().ToList().FindIndex(Function(r) r.Checked)
            Microsoft.Win32.Registry.SetValue(_key, "SyntaxChecking", If(_syntaxChecking.Checked, 1, 0), Microsoft.Win32.RegistryValueKind.DWord)
            Microsoft.Win32.Registry.SetValue(_key, "BreakOnAllErrors", If(chosen = 0, 1, 0), Microsoft.Win32.RegistryValueKind.DWord)
            Microsoft.Win32.Registry.SetValue(_key, "BreakOnServerErrors", If(chosen = 1, 1, 0), Microsoft.Win32.RegistryValueKind.DWord)
            Close()
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            Application.RemoveMessageFilter(Me)
            MyBase.OnFormClosed(e)
        End Sub

        ''' <summary>The key messages for this dialog's controls get the dialog-key step first (what the editor's loop does).</summary>
        Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            Const WM_KEYFIRST = &H100, WM_KEYLAST = &H108
            If m.Msg < WM_KEYFIRST OrElse m.Msg > WM_KEYLAST Then Return False
            Dim target = Control.FromHandle(m.HWnd)
            If target Is Nothing OrElse target.FindForm() IsNot Me Then Return False
            Return target.PreProcessControlMessage(m) = PreProcessControlState.MessageProcessed
        End Function

        ''' <summary>
        ''' Gives this window the keyboard focus (on X11, where SendKeys sends to the focused window when no window manager
        ''' names an active one; Windows activates a shown form itself). When it closes, the focus follows the pointer
        ''' again, an X server's start state.
        ''' </summary>
        Private Sub TakeFocus()
            If Environment.OSVersion.Platform <> PlatformID.Unix Then Return
            Dim display = XOpenDisplay(IntPtr.Zero)
            If display = IntPtr.Zero Then Return
            Dim focus As IntPtr, revertTo As Integer
            For attempt = 1 To 100 ' a window takes the focus only once the X server shows it (Show maps it later)
                Application.DoEvents()
                XSetInputFocus(display, Handle, RevertToPointerRoot, IntPtr.Zero)
                XSync(display, False)
                XGetInputFocus(display, focus, revertTo)
                If focus = Handle Then Exit For
                Threading.Thread.Sleep(10)
            Next
            XCloseDisplay(display)
        End Sub

        Private Const RevertToPointerRoot As Integer = 1
        <DllImport("libX11")> Private Shared Function XOpenDisplay(name As IntPtr) As IntPtr
        End Function
        <DllImport("libX11")> Private Shared Function XSetInputFocus(display As IntPtr, window As IntPtr, revertTo As Integer, time As IntPtr) As Integer
        End Function
        <DllImport("libX11")> Private Shared Function XCloseDisplay(display As IntPtr) As Integer
        End Function
        <DllImport("libX11")> Private Shared Function XSync(display As IntPtr, discard As Boolean) As Integer
        End Function
        <DllImport("libX11")> Private Shared Function XGetInputFocus(display As IntPtr, ByRef focus As IntPtr, ByRef revertTo As Integer) As Integer
        End Function

        ''' <summary>A group of options: Up and Down choose the option above or below, stopping at the first and the last.</summary>
        Private Class OptionGroup
            Inherits GroupBox

            Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
                Dim current = Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Focused)
                If current Is Nothing OrElse (keyData <> Keys.Up AndAlso keyData <> Keys.Down) Then Return MyBase.ProcessDialogKey(keyData)
                Dim index = Math.Max(0, Math.Min(Controls.Count - 1, Controls.IndexOf(current) + If(keyData = Keys.Down, 1, -1)))
                Controls(index).Select()
                DirectCast(Controls(index), RadioButton).Checked = True
                Return True
            End Function
        End Class
    End Class

End Namespace
