Option Compare Text

Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>
''' Shared helpers of the add-in: error reports, COM release, window calls, code-line text
''' handling, type prefixes (prefix.txt), menu paths, and the VBA project operations the tool
''' windows share. Members are reached as Helper.X or bare.
''' </summary>
Friend Module Helper

#Region "Errors and logs"

    ''' <summary>
    ''' One report for both parts: Licensing3's Helper.ReportError (dialog and log file through
    ''' the ExceptionManager). A cancel is not reported there, and a repeat of the last error is
    ''' ignored. additionalMessageText is added to the extra information.
    ''' </summary>
    Friend Sub ReportError(ex As Exception,
                           Optional strWhatHappened As String = "There was an error in {0}. This may be due to a programming bug.",
                           Optional strWhatUserCanDo As String = "",
                           Optional strHowUserAffected As String = "The action you requested was not performed.",
                           Optional strExtraInfo As String = "",
                           Optional additionalMessageText As String = "")
        If Not String.IsNullOrEmpty(additionalMessageText) Then
            strExtraInfo = If(String.IsNullOrEmpty(strExtraInfo), additionalMessageText, strExtraInfo & "; " & additionalMessageText)
        End If
        Licensing3.Helper.ReportError(ex, strWhatHappened, strWhatUserCanDo, strHowUserAffected, strExtraInfo)
    End Sub

    ''' <summary>
    ''' Appends (or with append False, writes) one line to a log file that exists: creating the
    ''' file switches the log on. With addTime the line starts with the time.
    ''' </summary>
    Friend Sub WriteDebugInfo(fileName As String, text As String, addTime As Boolean, append As Boolean)
        Try
            If String.IsNullOrEmpty(fileName) OrElse Not File.Exists(fileName) Then Return
            Dim line As String = If(addTime, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " ", "") & text & Environment.NewLine
            If append Then
                File.AppendAllText(fileName, line)
            Else
                File.WriteAllText(fileName, line)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Appends a line to the trace-closing log (AppSettings.TraceClosingFile); callers write only
    ''' in trace-closing mode.
    ''' </summary>
    Friend Sub WriteTraceClosingText(text As String, addTime As Boolean)
        Try
            Dim line As String = If(addTime, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " ", "") & text & Environment.NewLine
            File.AppendAllText(AppSettings.TraceClosingFile(), line)
        Catch
        End Try
    End Sub

#End Region

#Region "COM"

    ''' <summary>
    ''' Releases o only when it is a COM object (a runtime callable wrapper); managed objects are
    ''' left alone. Returns the wrapper's remaining reference count, 0 when nothing was released.
    ''' </summary>
    Friend Function MarshalReleaseComObject(o As Object) As Integer
        If o IsNot Nothing AndAlso Marshal.IsComObject(o) Then
            Return Marshal.ReleaseComObject(o)
        End If
        Return 0
    End Function

#End Region

#Region "Windows"

    Private Declare Auto Function FindWindowExNative Lib "user32.dll" Alias "FindWindowEx" (hwndParent As IntPtr, hwndChildAfter As IntPtr, lpszClass As String, lpszWindow As String) As IntPtr
    Private Declare Function GetForegroundWindowNative Lib "user32.dll" Alias "GetForegroundWindow" () As IntPtr
    Private Declare Function SetForegroundWindowNative Lib "user32.dll" Alias "SetForegroundWindow" (hWnd As IntPtr) As Boolean
    Private Declare Function LockWindowUpdateNative Lib "user32.dll" Alias "LockWindowUpdate" (hWndLock As IntPtr) As Boolean
    Private Declare Auto Function GetClassNameNative Lib "user32.dll" Alias "GetClassName" (hWnd As IntPtr, lpClassName As System.Text.StringBuilder, nMaxCount As Integer) As Integer
    Private Declare Sub keybd_event Lib "user32.dll" (bVk As Byte, bScan As Byte, dwFlags As Integer, dwExtraInfo As IntPtr)
    Private Declare Auto Function SystemParametersInfo Lib "user32.dll" (uiAction As Integer, uiParam As Integer, ByRef pvParam As Integer, fWinIni As Integer) As Boolean
    <DllImport("oleacc.dll")>
    Private Function AccessibleObjectFromWindowNative(hwnd As IntPtr, dwObjectID As UInteger, ByRef riid As Guid, <MarshalAs(UnmanagedType.IDispatch)> ByRef ppvObject As Object) As Integer
    End Function

    Private Const VK_UP As Byte = &H26
    Private Const VK_DOWN As Byte = &H28
    Private Const KEYEVENTF_KEYUP As Integer = &H2
    Private Const SPI_GETSNAPTODEFBUTTON As Integer = &H5F
    Private Const SPI_SETSNAPTODEFBUTTON As Integer = &H60
    Private Const SPIF_SENDCHANGE As Integer = &H2

    Friend Function FindWindowEx(hwndParent As IntPtr, hwndChildAfter As IntPtr, lpszClass As String, lpszWindow As String) As IntPtr
        Return FindWindowExNative(hwndParent, hwndChildAfter, lpszClass, lpszWindow)
    End Function

    Friend Function AccessibleObjectFromWindow(hwnd As IntPtr, dwObjectID As Integer, ByRef riid As Guid, ByRef ppvObject As Object) As Integer
        Return AccessibleObjectFromWindowNative(hwnd, CUInt(dwObjectID And &HFFFFFFFFL), riid, ppvObject)
    End Function

    ''' <summary>
    ''' The window class name of hWnd; empty when it cannot be read.
    ''' </summary>
    Friend Function ClassName(hWnd As IntPtr) As String
        Dim sb As New System.Text.StringBuilder(256)
        Dim length As Integer = GetClassNameNative(hWnd, sb, sb.Capacity)
        Return sb.ToString(0, Math.Max(0, length))
    End Function

    ''' <summary>
    ''' Without user32 the active form of this process stands for the foreground window.
    ''' </summary>
    Friend Function GetForegroundWindow() As IntPtr
        Try
            Return GetForegroundWindowNative()
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
            ' Without a window manager no form is active: the one holding the focus is in front.
            Dim active As Form = If(Form.ActiveForm, Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.ContainsFocus))
            If active IsNot Nothing Then Return active.Handle
            Return IntPtr.Zero
        End Try
    End Function

    ''' <summary>
    ''' Without user32 the form owning hWnd is activated.
    ''' </summary>
    Friend Function SetForegroundWindow(hWnd As IntPtr) As Boolean
        Try
            Return SetForegroundWindowNative(hWnd)
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
            Dim form As Form = TryCast(Control.FromHandle(hWnd), Form)
            If form Is Nothing Then Return False
            form.Activate()
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Stops (or with IntPtr.Zero restarts) redrawing of a window. Without user32 nothing is
    ''' locked and False is returned.
    ''' </summary>
    Friend Function LockWindowUpdate(hWndLock As IntPtr) As Boolean
        Try
            Return LockWindowUpdateNative(hWndLock)
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Presses the Down arrow key; without user32 the key goes through SendKeys.
    ''' </summary>
    Friend Sub KeyDown()
        PressKey(VK_DOWN, "{DOWN}")
    End Sub

    ''' <summary>
    ''' Presses the Up arrow key; without user32 the key goes through SendKeys.
    ''' </summary>
    Friend Sub KeyUp()
        PressKey(VK_UP, "{UP}")
    End Sub

    Private Sub PressKey(virtualKey As Byte, sendKeysText As String)
        Try
            keybd_event(virtualKey, 0, 0, IntPtr.Zero)
            keybd_event(virtualKey, 0, KEYEVENTF_KEYUP, IntPtr.Zero)
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
            Try
                SendKeys.Send(sendKeysText)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The Windows "snap to default button" mouse setting; False when it cannot be read.
    ''' </summary>
    Friend Function GetSnapToDefault() As Boolean
        Try
            Dim value As Integer = 0
            If SystemParametersInfo(SPI_GETSNAPTODEFBUTTON, 0, value, 0) Then Return value <> 0
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Switches the "snap to default button" mouse setting; nothing happens where it cannot be set.
    ''' </summary>
    Friend Sub ChangeSnapToDefault(snap As Boolean)
        Try
            Dim unused As Integer = 0
            SystemParametersInfo(SPI_SETSNAPTODEFBUTTON, If(snap, 1, 0), unused, SPIF_SENDCHANGE)
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
        End Try
    End Sub

    ''' <summary>
    ''' The caption of the host application's main window, as "Book1.xlsm - Excel".
    ''' </summary>
    Friend Function ApplicationTitle() As String
        Dim application As Object = CodeContext.Office.ThisApplication?.Application
        If application Is Nothing Then Return String.Empty
        Return CStr(application.Caption)
    End Function

#End Region

#Region "Files and folders"

    ''' <summary>
    ''' Lets the user pick a folder, starting in initialFolder when it is given. The Windows folder
    ''' picker is tried first; where it cannot be created, WinForms' FolderBrowserDialog is shown.
    ''' Returns an empty string when cancelled.
    ''' </summary>
    Friend Function SelectFolder(initialFolder As String) As String
        Try
            Using picker As New FolderPicker()
                If Not String.IsNullOrEmpty(initialFolder) Then picker.InitialFolder = initialFolder
                If picker.ShowDialog(IntPtr.Zero) = DialogResult.OK Then Return picker.ResultPath
                Return String.Empty
            End Using
        Catch
        End Try
        Using dialog As New FolderBrowserDialog()
            If Not String.IsNullOrEmpty(initialFolder) AndAlso Directory.Exists(initialFolder) Then dialog.SelectedPath = initialFolder
            If dialog.ShowDialog() = DialogResult.OK Then Return dialog.SelectedPath
        End Using
        Return String.Empty
    End Function

    ''' <summary>
    ''' True when a file can be created and deleted in the folder.
    ''' </summary>
    Friend Function IsDirectoryWritable(folder As String) As Boolean
        Try
            Dim probe As String = Path.Combine(folder, Path.GetRandomFileName())
            Using File.Create(probe, 1, FileOptions.DeleteOnClose)
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates and returns a new empty folder under the user's temp folder.
    ''' </summary>
    Friend Function CreateTempFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), AppSettings.AppProduct & "_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Removes the characters a file name may not hold, e.g. "a/b:c" gives "abc".
    ''' </summary>
    Friend Function RemoveIllegalCharacters(fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then Return fileName
        Dim invalid = Path.GetInvalidFileNameChars()
        Return New String(fileName.Where(Function(c) Not invalid.Contains(c)).ToArray())
    End Function

#End Region

#Region "Code lines"

    ''' <summary>
    ''' Characters after which inserted code needs a space, as in "x =" before "Value".
    ''' </summary>
    Friend ReadOnly CharsRequiringSpaces As Char() = {"="c, ","c, "&"c, "+"c, "-"c, "*"c, "/"c, "\"c, "^"c, "<"c, ">"c}

    ''' <summary>
    ''' The position of the comment mark (') of a line, outside string literals; -1 when none.
    ''' </summary>
    Private Function CommentStart(line As String) As Integer
        Dim inString As Boolean = False
        For i As Integer = 0 To line.Length - 1
            Dim c As Char = line(i)
            If c = """"c Then
                inString = Not inString
            ElseIf c = "'"c AndAlso Not inString Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The line without its comment. A quote inside a string literal is kept: s = "it's" stays
    ''' whole. A comment line gives an empty string.
    ''' </summary>
    Friend Function RemoveComment(line As String) As String
        If String.IsNullOrEmpty(line) Then Return line
        Dim index As Integer = CommentStart(line)
        If index >= 0 Then line = line.Substring(0, index)
        If Regex.IsMatch(line, "^\s*Rem(\s|$)", RegexOptions.IgnoreCase) Then Return String.Empty
        Return line
    End Function

    ''' <summary>
    ''' How often part occurs in text (non-overlapping).
    ''' </summary>
    Friend Function CountCharacter(text As String, part As String) As Integer
        If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(part) Then Return 0
        Dim count As Integer = 0
        Dim index As Integer = text.IndexOf(part, StringComparison.Ordinal)
        While index >= 0
            count += 1
            index = text.IndexOf(part, index + part.Length, StringComparison.Ordinal)
        End While
        Return count
    End Function

    ''' <summary>
    ''' Splits a line into its statements at the ":" separators outside strings; a named
    ''' argument's ":=" does not split. "a = 1: b = 2" gives "a = 1" and "b = 2".
    ''' </summary>
    Friend Function SplitCodeLine(line As String) As List(Of String)
        Dim result As New List(Of String)
        If String.IsNullOrEmpty(line) Then Return result
        Dim inString As Boolean = False
        Dim start As Integer = 0
        For i As Integer = 0 To line.Length - 1
            Dim c As Char = line(i)
            If c = """"c Then
                inString = Not inString
            ElseIf c = ":"c AndAlso Not inString AndAlso Not (i + 1 < line.Length AndAlso line(i + 1) = "="c) Then
                AddStatement(result, line.Substring(start, i - start))
                start = i + 1
            End If
        Next
        AddStatement(result, line.Substring(start))
        Return result
    End Function

    Private Sub AddStatement(statements As List(Of String), statement As String)
        If Not String.IsNullOrEmpty(statement.Trim()) Then statements.Add(statement.Trim())
    End Sub

    ''' <summary>
    ''' Joins the lines continued with " _" that start at lines(index). index ends on the last
    ''' line joined. "Function F(a, _" and "b)" give "Function F(a, b)".
    ''' </summary>
    Friend Function ConcatenateLines(line As String, lines As String(), ByRef index As Integer) As String
        Dim result As String = If(line, String.Empty)
        While result.TrimEnd().EndsWith(" _") AndAlso index < lines.Length - 1
            result = result.TrimEnd()
            result = result.Substring(0, result.Length - 1)
            index += 1
            result &= lines(index).Trim()
        End While
        Return result
    End Function

    ''' <summary>
    ''' Splits a list at the commas that are outside parentheses and strings, and trims each item.
    ''' "a As Long, Optional b = ""x,y"", c(1, 2)" gives three items.
    ''' </summary>
    Friend Function SplitCommaSeparatedText(text As String) As String()
        Dim result As New List(Of String)
        If String.IsNullOrEmpty(text) Then Return result.ToArray()
        Dim depth As Integer = 0
        Dim inString As Boolean = False
        Dim start As Integer = 0
        For i As Integer = 0 To text.Length - 1
            Select Case text(i)
                Case """"c
                    inString = Not inString
                Case "("c
                    If Not inString Then depth += 1
                Case ")"c
                    If Not inString Then depth -= 1
                Case ","c
                    If Not inString AndAlso depth = 0 Then
                        result.Add(text.Substring(start, i - start).Trim())
                        start = i + 1
                    End If
            End Select
        Next
        result.Add(text.Substring(start).Trim())
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Gives the code line the spacing the editor gives it: outside strings and comments, one
    ''' space after each comma and around each "=" (not in ":=", "&lt;=", "&gt;="). "a=b,c" gives
    ''' "a = b, c".
    ''' </summary>
    Friend Function CorrectCodeLine(line As String) As String
        If String.IsNullOrEmpty(line) Then Return line
        Dim commentIndex As Integer = CommentStart(line)
        Dim code As String = If(commentIndex >= 0, line.Substring(0, commentIndex), line)
        Dim comment As String = If(commentIndex >= 0, line.Substring(commentIndex), String.Empty)
        Dim sb As New System.Text.StringBuilder()
        Dim inString As Boolean = False
        For i As Integer = 0 To code.Length - 1
            Dim c As Char = code(i)
            Dim nextChar As Char = If(i + 1 < code.Length, code(i + 1), ControlChars.NullChar)
            If c = """"c Then
                inString = Not inString
                sb.Append(c)
            ElseIf inString Then
                sb.Append(c)
            ElseIf c = ","c Then
                sb.Append(c)
                If nextChar <> " "c AndAlso nextChar <> ControlChars.NullChar Then sb.Append(" "c)
            ElseIf c = "="c Then
                Dim prevChar As Char = If(sb.Length > 0, sb(sb.Length - 1), ControlChars.NullChar)
                If prevChar = ":"c OrElse prevChar = "<"c OrElse prevChar = ">"c Then
                    sb.Append(c)
                Else
                    If prevChar <> " "c AndAlso prevChar <> ControlChars.NullChar Then sb.Append(" "c)
                    sb.Append(c)
                    If nextChar <> " "c AndAlso nextChar <> ControlChars.NullChar Then sb.Append(" "c)
                End If
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString() & comment
    End Function

    ''' <summary>
    ''' Reduces runs of spaces to one space on each line, outside strings and comments; the
    ''' indentation at the start of a line is kept.
    ''' </summary>
    Friend Function RemoveMultipleSpaces(text As String) As String
        If String.IsNullOrEmpty(text) Then Return text
        Dim lines As String() = text.Split({vbCrLf, vbLf}, StringSplitOptions.None)
        For n As Integer = 0 To lines.Length - 1
            Dim line As String = lines(n)
            Dim indent As String = line.Substring(0, line.Length - line.TrimStart(" "c, ControlChars.Tab).Length)
            Dim rest As String = line.Substring(indent.Length)
            Dim commentIndex As Integer = CommentStart(rest)
            Dim code As String = If(commentIndex >= 0, rest.Substring(0, commentIndex), rest)
            Dim comment As String = If(commentIndex >= 0, rest.Substring(commentIndex), String.Empty)
            Dim sb As New System.Text.StringBuilder()
            Dim inString As Boolean = False
            For Each c As Char In code
                If c = """"c Then inString = Not inString
                If c = " "c AndAlso Not inString AndAlso sb.Length > 0 AndAlso sb(sb.Length - 1) = " "c Then Continue For
                sb.Append(c)
            Next
            lines(n) = indent & sb.ToString() & comment
        Next
        Return String.Join(vbNewLine, lines)
    End Function

    ''' <summary>
    ''' The type a VBA type-declaration character stands for: "$" String, "%" Integer, "&amp;" Long,
    ''' "^" LongLong, "!" Single, "#" Double, "@" Currency. Anything else gives Variant.
    ''' </summary>
    Friend Function TypeFromSign(sign As String) As String
        Select Case sign
            Case "$" : Return "String"
            Case "%" : Return "Integer"
            Case "&" : Return "Long"
            Case "^" : Return "LongLong"
            Case "!" : Return "Single"
            Case "#" : Return "Double"
            Case "@" : Return "Currency"
            Case Else : Return "Variant"
        End Select
    End Function

    ''' <summary>
    ''' The VBA type for an ADO field type (ADODB.DataTypeEnum).
    ''' </summary>
    Friend Function ADODBDataType2VBAType(dataType As Integer) As String
        Select Case dataType
            Case 2 : Return "Integer"                          ' adSmallInt
            Case 3, 10, 18 : Return "Long"                     ' adInteger, adError, adUnsignedSmallInt
            Case 4 : Return "Single"                           ' adSingle
            Case 5, 19, 14, 131, 139 : Return "Double"         ' adDouble, adUnsignedInt, adDecimal, adNumeric, adVarNumeric
            Case 6 : Return "Currency"                         ' adCurrency
            Case 7, 64, 133, 134, 135 : Return "Date"          ' adDate, adFileTime, adDBDate, adDBTime, adDBTimeStamp
            Case 8, 72, 129, 130, 200, 201, 202, 203 : Return "String" ' adBSTR, adGUID, adChar, adWChar, adVarChar, adLongVarChar, adVarWChar, adLongVarWChar
            Case 9, 13 : Return "Object"                       ' adIDispatch, adIUnknown
            Case 11 : Return "Boolean"                         ' adBoolean
            Case 16, 17 : Return "Byte"                        ' adTinyInt, adUnsignedTinyInt
            Case Else : Return "Variant"                       ' adVariant, adBigInt, adBinary, adVarBinary, ...
        End Select
    End Function

#End Region

#Region "Prefixes"

    ''' <summary>
    ''' The prefix of a type from prefix.txt (AppSettings.AppPrefixFile): one "Type = prefix" line
    ''' a type, ";" starting a comment line, as in the preference files. A library-qualified type
    ''' ("Excel.Range") is also looked up by its last part. With isArray the ArrayPrefix preference
    ''' ("arr") goes first. An unlisted type gives an empty string (or only the array prefix).
    ''' </summary>
    Friend Function GetPrefix(typeName As String, Optional isArray As Boolean = False) As String
        Dim prefix As String = String.Empty
        If Not String.IsNullOrEmpty(typeName) Then
            Try
                Dim prefixes As New Dictionary(Of String, String)(Preferences.GetPreferencesFromFile(AppSettings.AppPrefixFile()), StringComparer.OrdinalIgnoreCase)
                Dim name As String = typeName.Trim()
                If name.EndsWith("()") Then
                    name = name.Substring(0, name.Length - 2)
                    isArray = True
                End If
                If Not prefixes.TryGetValue(name, prefix) AndAlso name.Contains(".") Then
                    prefixes.TryGetValue(name.Substring(name.LastIndexOf("."c) + 1), prefix)
                End If
            Catch
            End Try
        End If
        If prefix Is Nothing Then prefix = String.Empty
        If isArray Then prefix = Preferences.GetPreferenceValue(Preferences.ArrayPrefix) & prefix
        Return prefix
    End Function

    ''' <summary>
    ''' GetPrefix, but only when prefixes are switched on: the PrefixVariableNames preference, or
    ''' PrefixParameterNames for a parameter. Otherwise an empty string.
    ''' </summary>
    Friend Function GetPrefixOptional(typeName As String, Optional isArray As Boolean = False, Optional isParameter As Boolean = False) As String
        Dim preference As String = If(isParameter, Preferences.PrefixParameterNames, Preferences.PrefixVariableNames)
        If Not Preferences.PreferenceIsTrue(preference) Then Return String.Empty
        Return GetPrefix(typeName, isArray)
    End Function

    ''' <summary>
    ''' Whether a boolean preference is on (Preferences.PreferenceIsTrue).
    ''' </summary>
    Friend Function PreferenceIsTrue(preferenceName As String) As Boolean
        Return Preferences.PreferenceIsTrue(preferenceName)
    End Function

#End Region

#Region "Menus"

    ''' <summary>
    ''' The scope keyword of a menu button with a trailing space ("Private "), from its own Scope,
    ''' its menu item's or the nearest parent control's; empty when none gives one.
    ''' </summary>
    Friend Function GetScope(button As CommandBarControl) As String
        Dim scope As String = Nothing
        Dim control As Object = button
        While TypeOf control Is CommandBarControl AndAlso String.IsNullOrEmpty(scope)
            Dim cbc As CommandBarControl = DirectCast(control, CommandBarControl)
            scope = cbc.Scope
            If String.IsNullOrEmpty(scope) AndAlso cbc.MenuItem IsNot Nothing Then scope = cbc.MenuItem.Scope
            control = cbc.Parent
        End While
        If String.IsNullOrEmpty(scope) Then Return String.Empty
        Return scope.Trim() & " "
    End Function

    Private Function CaptionText(caption As String) As String
        Return If(caption, String.Empty).Replace("&", String.Empty).Trim()
    End Function

    ''' <summary>
    ''' The outermost control above a button (the toolbar menu it was opened from).
    ''' </summary>
    Friend Function RootMenuControl(button As CommandBarControl) As CommandBarControl
        Dim control As CommandBarControl = button
        While TypeOf control?.Parent Is CommandBarControl
            control = DirectCast(control.Parent, CommandBarControl)
        End While
        Return control
    End Function

    ''' <summary>
    ''' The fragments folder of a menu control: FragmentsFolder, then the captions from the root
    ''' menu down to the control ("VBA Code\VBA\Strings"). A popup with a FragmentFolder stands
    ''' for that folder under FragmentsFolder. A button (Add Snippet, Open Library) stands for the
    ''' folder of its menu when the library has that folder, else for the library's root.
    ''' </summary>
    Friend Function CommandBarControlPath(control As CommandBarControl) As String
        If TypeOf control Is CommandBarButton OrElse TypeOf control.Inherited Is CommandBarButton Then
            Dim menu As CommandBarControl = TryCast(control.Parent, CommandBarControl)
            Dim menuFolder As String = If(menu Is Nothing, Nothing, CommandBarControlPath(menu))
            Return If(menuFolder IsNot Nothing AndAlso Directory.Exists(menuFolder), menuFolder, AppSettings.FragmentsFolder)
        End If
        Dim parts As New List(Of String)
        Dim current As Object = control
        While TypeOf current Is CommandBarControl
            Dim cbc As CommandBarControl = DirectCast(current, CommandBarControl)
            Dim popup As CommandBarPopup = TryCast(If(TypeOf cbc.Inherited Is CommandBarPopup, cbc.Inherited, cbc), CommandBarPopup)
            If popup IsNot Nothing AndAlso Not String.IsNullOrEmpty(popup.FragmentFolder) Then
                parts.Insert(0, popup.FragmentFolder)
                Exit While
            End If
            parts.Insert(0, CaptionText(cbc.Caption))
            current = cbc.Parent
        End While
        parts.Insert(0, AppSettings.FragmentsFolder)
        Return Path.Combine(parts.ToArray())
    End Function

    ''' <summary>
    ''' The fragments folder of a menu item: FragmentsFolder, then the texts of the items from the
    ''' top of the menu down to this one. An item with a FragmentFolder stands for that folder.
    ''' </summary>
    Friend Function MenuItemPath(item As ToolStripItem) As String
        Dim parts As New List(Of String)
        Dim current As ToolStripItem = item
        While current IsNot Nothing
            Dim mi As MenuItem = TryCast(current, MenuItem)
            If mi IsNot Nothing AndAlso Not String.IsNullOrEmpty(mi.FragmentFolder) Then
                parts.Insert(0, mi.FragmentFolder)
                Return Path.Combine(parts.ToArray())
            End If
            parts.Insert(0, CaptionText(current.Text))
            current = current.OwnerItem
        End While
        parts.Insert(0, AppSettings.FragmentsFolder)
        Return Path.Combine(parts.ToArray())
    End Function

    ''' <summary>
    ''' The captions from the root menu (first) down to the button (last), for finding the item
    ''' again by its menu texts.
    ''' </summary>
    Friend Function MenuControlPath(button As CommandBarControl) As List(Of String)
        Dim result As New List(Of String)
        Dim current As Object = button
        While TypeOf current Is CommandBarControl
            Dim cbc As CommandBarControl = DirectCast(current, CommandBarControl)
            result.Insert(0, If(cbc.MenuItem IsNot Nothing, cbc.MenuItem.Text, cbc.Caption))
            current = cbc.Parent
        End While
        result.Insert(0, If(TryCast(current, MenuControl)?.Caption, String.Empty))
        Return result
    End Function

    ''' <summary>
    ''' The texts from the menu the item was opened from (first) down to the item (last).
    ''' </summary>
    Friend Function MenuControlPath(button As MenuItem) As List(Of String)
        Dim result As New List(Of String)
        Dim current As ToolStripItem = button
        Dim top As ToolStripItem = button
        While current IsNot Nothing
            result.Insert(0, current.Text)
            top = current
            current = current.OwnerItem
        End While
        result.Insert(0, If(top.Owner IsNot Nothing, top.Owner.Text, String.Empty))
        Return result
    End Function

    ''' <summary>
    ''' The experience level a menu button needs (1 basic, 2 intermediate, 3 advanced): the Learn
    ''' VBA samples (the root menu whose folder is the samples folder) are basic, all other items
    ''' advanced.
    ''' </summary>
    Friend Function MenuItemRequiredLevel(button As CommandBarControl) As Integer
        Try
            Dim rootPath As String = CommandBarControlPath(RootMenuControl(button))
            If String.Equals(rootPath, AppSettings.SamplesFolder(), StringComparison.OrdinalIgnoreCase) Then Return 1
        Catch
        End Try
        Return 3
    End Function

    ''' <summary>
    ''' The application menu (Excel, Word ...) a control lies in; see ApplicationExt.GetAppPopUp.
    ''' </summary>
    Friend Function GetAppPopUp(control As CommandBarControl) As String
        Return ApplicationExt.GetAppPopUp(control)
    End Function

    ''' <summary>
    ''' Hides the separators that would show at the top or bottom of a menu or next to another
    ''' separator, and shows the others again.
    ''' </summary>
    Friend Sub HideSeparators(items As ToolStripItemCollection)
        Dim lastShown As ToolStripItem = Nothing
        For Each item As ToolStripItem In items
            If TypeOf item Is ToolStripSeparator Then
                item.Available = lastShown IsNot Nothing AndAlso Not TypeOf lastShown Is ToolStripSeparator
                If item.Available Then lastShown = item
            ElseIf item.Available Then
                lastShown = item
            End If
        Next
        If TypeOf lastShown Is ToolStripSeparator Then lastShown.Available = False
    End Sub

    ''' <summary>
    ''' Makes a TDerived from a TBase: a new TDerived gets the values of all the fields the TBase
    ''' instance holds (those of TBase and its bases), so the specialised control takes over what
    ''' the general one has parsed.
    ''' </summary>
    Friend Function Construct(Of TBase, TDerived As TBase)(source As TBase) As TDerived
        Dim result As TDerived = DirectCast(Activator.CreateInstance(GetType(TDerived), True), TDerived)
        Dim t As Type = GetType(TBase)
        While t IsNot Nothing AndAlso t IsNot GetType(Object)
            For Each field As FieldInfo In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                field.SetValue(result, field.GetValue(source))
            Next
            t = t.BaseType
        End While
        Return result
    End Function

#End Region

#Region "Classes"

    ''' <summary>
    ''' Global objects of the Office hosts that are used without "Application.", plus the global
    ''' collections of the current host.
    ''' </summary>
    Friend ReadOnly Property ClassesHideParentApplication As List(Of String)
        Get
            Dim result As New List(Of String) From {"DoCmd", "Screen", "CurrentProject", "CurrentData", "DBEngine", "Forms", "Reports", "TempVars",
                                                     "Documents", "Selection", "Presentations", "ActivePresentation", "ActiveDocument"}
            Dim app As ApplicationExt = CodeContext.Office.ThisApplication
            If app IsNot Nothing AndAlso app.AppGlobalCollections IsNot Nothing Then result.AddRange(app.AppGlobalCollections)
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Objects that are reached through the Application object.
    ''' </summary>
    Friend ReadOnly ClassesUseViaApplication As New List(Of String) From {"WorksheetFunction", "FileDialog", "CommandBars", "COMAddIns", "AddIns", "Dialogs", "LanguageSettings", "Assistance"}

    ''' <summary>
    ''' The names of the active project's components of one type (class modules, UserForms ...).
    ''' </summary>
    Friend Function GetClasses(componentType As vbext_ComponentType) As List(Of String)
        Dim result As New List(Of String)
        Dim components As VBComponents = CodeContext.CodeContext.CurrentVBE.ActiveVBProject.VBComponents
        Try
            For i As Integer = 1 To components.Count
                Dim component As VBComponent = components.Item(i)
                Try
                    If component.Type = componentType Then result.Add(component.Name)
                Finally
                    MarshalReleaseComObject(component)
                End Try
            Next
        Finally
            MarshalReleaseComObject(components)
        End Try
        Return result
    End Function

#End Region

#Region "VBA project"

    ''' <summary>
    ''' Which of a procedure's kinds (Sub/Function, or Property Get/Let/Set) the line lies in;
    ''' the first kind the module has when the line lies in none.
    ''' </summary>
    Friend Function CorrectProcType(codeModule As CodeModule, procName As String, line As Integer) As vbext_ProcKind
        Dim firstFound As vbext_ProcKind = vbext_ProcKind.vbext_pk_Proc
        Dim found As Boolean = False
        For Each kind As vbext_ProcKind In {vbext_ProcKind.vbext_pk_Proc, vbext_ProcKind.vbext_pk_Get, vbext_ProcKind.vbext_pk_Let, vbext_ProcKind.vbext_pk_Set}
            Try
                Dim start As Integer = codeModule.ProcStartLine(procName, kind)
                Dim count As Integer = codeModule.ProcCountLines(procName, kind)
                If start > 0 Then
                    If line >= start AndAlso line < start + count Then Return kind
                    If Not found Then
                        firstFound = kind
                        found = True
                    End If
                End If
            Catch
            End Try
        Next
        Return firstFound
    End Function

    ''' <summary>
    ''' The name of the procedure at the caret of a code pane, with " (Property Get)" and the like
    ''' for properties when withKind is set (as the Code Explorer names them). Empty outside any
    ''' procedure.
    ''' </summary>
    Friend Function GetProcName(codePane As CodePane, withKind As Boolean) As String
        Dim startLine, startColumn, endLine, endColumn As Integer
        codePane.GetSelection(startLine, startColumn, endLine, endColumn)
        Dim codeModule As CodeModule = codePane.CodeModule
        Dim kind As vbext_ProcKind = vbext_ProcKind.vbext_pk_Proc
        Dim name As String = codeModule.ProcOfLine(startLine, kind)
        If String.IsNullOrEmpty(name) Then Return String.Empty
        If Not withKind Then Return name
        Select Case CorrectProcType(codeModule, name, startLine)
            Case vbext_ProcKind.vbext_pk_Get : Return name & " (Property Get)"
            Case vbext_ProcKind.vbext_pk_Let : Return name & " (Property Let)"
            Case vbext_ProcKind.vbext_pk_Set : Return name & " (Property Set)"
            Case Else : Return name
        End Select
    End Function

    ''' <summary>
    ''' Clears the current code line (keepIndent leaves its indentation) and, with refresh, reads
    ''' the code context again.
    ''' </summary>
    Friend Sub ClearCurrentLine(keepIndent As Boolean, refresh As Boolean)
        Dim lineNumber As Integer = CodeContext.CurrentLine.LineNumber
        If lineNumber < 1 Then Return
        Dim codeModule As CodeModule = CodeContext.CodeContext.CurrentCodeModule
        Dim text As String = codeModule.Lines(lineNumber, 1)
        codeModule.ReplaceLine(lineNumber, If(keepIndent, text.Substring(0, text.Length - text.TrimStart().Length), String.Empty))
        If refresh Then CodeContext.CodeContext.Refresh(True, True, False, True)
    End Sub

    ''' <summary>
    ''' Imports a module file (.bas/.cls/.frm) into the active project and activates it;
    ''' moduleName returns its name. A module of that name already in the project is only
    ''' activated, so a library module is imported once.
    ''' </summary>
    Friend Sub ImportModule(fileName As String, Optional ByRef moduleName As String = Nothing)
        Dim components As VBComponents = CodeContext.CodeContext.CurrentVBE.ActiveVBProject.VBComponents
        Dim component As VBComponent = Nothing
        Try
            Dim vbName As Match = Regex.Match(File.ReadAllText(fileName), "^Attribute VB_Name = ""([^""]+)""", RegexOptions.Multiline)
            If vbName.Success Then
                For i As Integer = 1 To components.Count
                    Dim existing As VBComponent = components.Item(i)
                    If String.Equals(existing.Name, vbName.Groups(1).Value, StringComparison.OrdinalIgnoreCase) Then
                        component = existing
                        Exit For
                    End If
                    MarshalReleaseComObject(existing)
                Next
            End If
            If component Is Nothing Then component = components.Import(fileName)
            moduleName = component.Name
            component.Activate()
        Finally
            MarshalReleaseComObject(component)
            MarshalReleaseComObject(components)
        End Try
    End Sub

    ''' <summary>
    ''' Renames every use of a name in a component's code: whole words only, outside strings and
    ''' comments. "Calc" to "Total" changes "x = Calc(1)" but not "Calculate" or "Calc" in a string.
    ''' </summary>
    Friend Sub ReplaceName(component As VBComponent, oldName As String, newName As String)
        Dim codeModule As CodeModule = component.CodeModule
        Try
            Dim pattern As New Regex("\b" & Regex.Escape(oldName) & "\b", RegexOptions.IgnoreCase)
            For lineNumber As Integer = 1 To codeModule.CountOfLines
                Dim line As String = codeModule.Lines(lineNumber, 1)
                If line.IndexOf(oldName, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                Dim commentIndex As Integer = CommentStart(line)
                Dim code As String = If(commentIndex >= 0, line.Substring(0, commentIndex), line)
                ' Even-numbered parts lie outside string literals.
                Dim parts As String() = code.Split(""""c)
                For i As Integer = 0 To parts.Length - 1 Step 2
                    parts(i) = pattern.Replace(parts(i), newName)
                Next
                Dim newLine As String = String.Join("""", parts) & If(commentIndex >= 0, line.Substring(commentIndex), String.Empty)
                If newLine <> line Then codeModule.ReplaceLine(lineNumber, newLine)
            Next
        Finally
            MarshalReleaseComObject(codeModule)
        End Try
    End Sub

    ''' <summary>
    ''' Adds to procedures the public procedures of a module file, each with the file as its
    ''' Source ("file:" &amp; path). Private and Friend procedures are left out.
    ''' </summary>
    Friend Sub GetPublicProceduresFromFile(file As FileInfo, procedures As List(Of Procedure))
        Dim lines As String() = IO.File.ReadAllLines(file.FullName)
        Dim declaration As New Regex("^(Public\s+)?(Static\s+)?(Function|Sub|Property\s+(Get|Let|Set))\s+\w", RegexOptions.IgnoreCase)
        For i As Integer = 0 To lines.Length - 1
            Dim line As String = lines(i).Trim()
            If Not declaration.IsMatch(line) Then Continue For
            line = ConcatenateLines(line, lines, i)
            line = RemoveComment(Regex.Replace(line, "\s+", " ")).Trim()
            If Not line.Contains("(") Then Continue For
            Dim procedure As New Procedure(line) With {.Source = "file:" & file.FullName}
            procedures.Add(procedure)
        Next
    End Sub

#End Region

End Module
