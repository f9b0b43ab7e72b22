Option Compare Text
Imports System.Windows.Forms
Imports System.Xml.Linq

''' <summary>
''' A toolbar button whose click opens a ContextMenuStrip below it, holding the menu the element's
''' children describe. The menu is built on the first click; the visibility rules of its controls
''' are evaluated on every click.
''' </summary>
Friend Class CommandBarButtonMenu
    Inherits CommandBarControlMSO

    Private _menuElement As XElement = Nothing
    Private _built As Boolean = False

    Friend Property MenuStrip As ContextMenuStrip = Nothing
    Friend Property Controls As New List(Of CommandBarControl)

    ''' <summary>
    ''' The menus share one tooltip window.
    ''' </summary>
    Friend ReadOnly Property MenuToolTip As MenuToolTip
        Get
            Return AppToolbar.MenuToolTip
        End Get
    End Property

    Friend Overridable Sub Parse(element As XElement)
        _menuElement = element
        MenuStrip = New ContextMenuStrip()
        AddHandler MenuStrip.Opened, AddressOf MenuStrip_Opened
        AddHandler MenuStrip.Closed, AddressOf MenuStrip_Closed
        If AppToolbar.Menu Is Nothing Then AppToolbar.Menu = Me
        CreateOfficeButton()
    End Sub

    ''' <summary>
    ''' The element whose children make up the menu.
    ''' </summary>
    Protected Overridable Function MenuElement() As XElement
        Return _menuElement
    End Function

    Protected Overrides Sub OnClick()
        ShowContextMenuStrip()
    End Sub

    Friend Sub ShowContextMenuStrip()
        Try
            ' The caret may have moved by mouse since the context was last read.
            CodeContext.CodeContext.Refresh(True, True, False)
            RuleAllow.Initialize()
        Catch
            ' Without an open code pane the rules keep their reset values.
        End Try
        QuickMenu.LastButtonMenu = Me
        If Not _built Then Build()
        For Each control As CommandBarControl In Controls
            Try
                control.EvaluateRules(False)
            Catch
            End Try
        Next
        Helper.HideSeparators(MenuStrip.Items)
        Dim location As Point = Cursor.Position
        Try
            If OfficeButton IsNot Nothing Then location = New Point(OfficeButton.Left, OfficeButton.Top + OfficeButton.Height)
        Catch
        End Try
        MenuStrip.Show(location)
    End Sub

    Private Sub Build()
        Dim element As XElement = MenuElement()
        If element IsNot Nothing Then
            For Each child As XElement In element.Elements
                If AppToolbar.Terminated Then Exit For
                If child.Name = "vis" OrElse child.Name = "eis" Then Continue For
                Dim control As New CommandBarControl(child, Me, -1)
                If Not control.Skip Then Controls.Add(control)
            Next
        End If
        _built = True
    End Sub

    Private Sub MenuStrip_Opened(sender As Object, e As EventArgs)
        AppToolbar.MenuOpened = True
    End Sub

    Private Sub MenuStrip_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs)
        AppToolbar.MenuOpened = False
        AppToolbar.MenuToolTip.Hide()
    End Sub

    ''' <summary>
    ''' Told when the code up to the cursor could not be read because the module holds two
    ''' procedures of the same name.
    ''' </summary>
    Friend Shared Sub ProcedureNameDuplicated()
        MessageBox.Show("The module contains more than one procedure with this name." & vbCrLf &
                        "Rename one of them to use this menu here.", AppSettings.AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            For Each control As CommandBarControl In Controls
                control.Dispose()
            Next
            Controls.Clear()
            If MenuStrip IsNot Nothing Then
                RemoveHandler MenuStrip.Opened, AddressOf MenuStrip_Opened
                RemoveHandler MenuStrip.Closed, AddressOf MenuStrip_Closed
                MenuStrip.Dispose()
                MenuStrip = Nothing
            End If
            If AppToolbar.Menu Is Me Then AppToolbar.Menu = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>
''' A toolbar button whose menu is read from the file named by its sf attribute, under the add-in
''' folder. sf="Application" stands for the running Office application's own menu file
''' (&lt;Application&gt;.xml); its caption is then the application's name.
''' </summary>
Friend Class CommandBarButtonMenuExternal
    Inherits CommandBarButtonMenu

    Friend _sourceFileName As String = Nothing

    Friend Overrides Sub Parse(element As XElement)
        _sourceFileName = element.Attribute("sf")?.Value
        If _sourceFileName = "Application" AndAlso CodeContext.Office.ThisApplication IsNot Nothing Then
            If String.IsNullOrEmpty(Caption) Then Caption = "&" & CodeContext.Office.ThisApplication.Name
        End If
        MyBase.Parse(element)
    End Sub

    Protected Overrides Function ConfigurationName() As String
        Return If(_sourceFileName, "")
    End Function

    Protected Overrides Function MenuElement() As XElement
        Dim file As String = _sourceFileName
        If String.IsNullOrEmpty(file) Then Return Nothing
        If file = "Application" Then file = CodeContext.Office.ThisApplication.Name & ".xml"
        If Not IO.Path.HasExtension(file) Then file &= ".xml"
        Dim path As String = IO.Path.Combine(AppSettings.BaseFolder, file)
        If Not IO.File.Exists(path) Then
            MessageBox.Show("Required file '" & path & "' is missing.", AppSettings.AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End If
        Return XDocument.Load(path).Root
    End Function
End Class
