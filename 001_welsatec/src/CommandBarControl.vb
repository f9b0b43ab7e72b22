Option Compare Text
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml.Linq

''' <summary>
''' One control of a menu built from the menu XML. New(element, parent, index) reads the
''' attributes every control shares, then makes the specialised control that the element's name
''' asks for (a copy of this one made by Helper.Construct, kept in Inherited) and lets it parse
''' the element. The menu item it creates is kept in MenuItem here too.
''' Element names: cbb button, cbp popup, cbpe popup from an sf= file (a menu file, or a class file
''' &lt;Lib&gt;\&lt;Class&gt;.xml for a class menu), cbcb checkbox, cbl list box, cbpProject (the
''' project's modules), cbpLibraryTypes (usage=), cbpVariableClass (the variables in scope) and
''' cbpLibraryExplorer (the code library).
''' Common attributes: cap caption, bg begin group, ttt tooltip text, if icon file ("-" for none),
''' Style (an MsoButtonStyle number), HelpUrl, OnlyOnce (a preference set after the first click,
''' which hides the control from then on) and Scope. A "vis" child lists "vi" rules that must all
''' hold for the control to show (names of RuleAllow flags, "Not " before one negates it,
''' NoSignal hides it in signal menus).
''' </summary>
Friend Class CommandBarControl
    Inherits MenuControl
    Implements IDisposable

    Private Shared _simpler As Simpler = Nothing
    Private Shared _availableInOfficeVersion As AvailableInOfficeVersion = Nothing

    Private _element As XElement = Nothing
    Private _menuItem As MenuItem = Nothing
    ''' <summary>
    ''' True for a control made by New(element, parent, index), which stands for its Inherited.
    ''' </summary>
    Private _madeFromElement As Boolean = False

    ''' <summary>
    ''' The menu item. A control made from an element gives that of its Inherited, which can
    ''' replace its item later (a class menu popup does).
    ''' </summary>
    Friend Property MenuItem As MenuItem
        Get
            If _madeFromElement AndAlso Inherited IsNot Nothing Then Return Inherited.MenuItem
            Return _menuItem
        End Get
        Set(value As MenuItem)
            _menuItem = value
        End Set
    End Property
    ''' <summary>
    ''' The specialised control made from this one; Nothing for a control that is itself one.
    ''' </summary>
    Friend Property Inherited As CommandBarControl = Nothing
    Friend Property Controls As List(Of CommandBarControl) = New List(Of CommandBarControl)
    Friend Property BeginGroup As Boolean = False
    Friend Property Scope As String = Nothing
    Friend Property ParentClass As String = Nothing
    ''' <summary>
    ''' Position in the parent's items; a negative value appends.
    ''' </summary>
    Friend Property Index As Integer = -1
    Friend Property IsSignal As Boolean = False
    ''' <summary>
    ''' True when the control is not to be shown at all: it was hidden by the user level or the
    ''' Office version, or its OnlyOnce preference is already set. No menu item is made then.
    ''' </summary>
    Friend Property Skip As Boolean = False
    Friend Property UseFragments As Boolean = True
    Friend Property OnlyOnce As String = Nothing
    Friend Property HelpUrl As String = Nothing
    Friend Property ToolTipText As String = Nothing
    Friend Property Image As Image = Nothing
    ''' <summary>
    ''' The outcome of the last EvaluateRules.
    ''' </summary>
    Friend Property Visible As Boolean = True

    Public Sub New()
    End Sub

    Friend Sub New(element As XElement, parent As Object, index As Integer)
        Me.Parent = parent
        Me.Index = index
        _element = element
        GetCommonMenuControlProperties(element)

        Select Case element.Name.LocalName
            Case "cbb"
                Inherited = Helper.Construct(Of CommandBarControl, CommandBarButton)(Me)
            Case "cbp"
                Inherited = Helper.Construct(Of CommandBarControl, CommandBarPopup)(Me)
            Case "cbpe"
                Inherited = Helper.Construct(Of CommandBarControl, CommandBarPopupExternal)(Me)
            Case "cbpProject"
                Inherited = Helper.Construct(Of CommandBarControl, CommandBarPopupProject)(Me)
            Case "cbpLibraryTypes"
                Inherited = Helper.Construct(Of CommandBarControl, CommandbarPopupLibraryTypes)(Me)
            Case "cbpVariableClass"
                Inherited = Helper.Construct(Of CommandBarControl, CommandbarPopupVariableClass)(Me)
            Case "cbpLibraryExplorer"
                Inherited = Helper.Construct(Of CommandBarControl, CommandbarPopupLibraryExplorer)(Me)
            Case "cbcb"
                Inherited = Helper.Construct(Of CommandBarControl, CommandBarCheckbox)(Me)
            Case "cbl"
                Inherited = Helper.Construct(Of CommandBarControl, CommandBarListBox)(Me)
        End Select
        If Inherited Is Nothing Then
            Skip = True
            Return
        End If

        If TypeOf Inherited Is CommandBarPopup Then
            With DirectCast(Inherited, CommandBarPopup)
                If element.Attribute("sf") IsNot Nothing Then .SourceFile = element.Attribute("sf").Value
                If element.Attribute(Attributes.AttributeFragmentFolder) IsNot Nothing Then .FragmentFolder = element.Attribute(Attributes.AttributeFragmentFolder).Value
                If element.Attribute("Procedures") IsNot Nothing Then .Procedures = element.Attribute("Procedures").Value
                If element.Attribute(Attributes.AttributeDefaults) IsNot Nothing Then .Defaults = element.Attribute(Attributes.AttributeDefaults).Value
                If element.Attribute(Attributes.AttributeLists) IsNot Nothing Then .Lists = element.Attribute(Attributes.AttributeLists).Value
            End With
        End If

        Skip = IsHidden()
        If Skip Then
            Inherited = Nothing
            Return
        End If

        ' Parse is Friend in some controls and Public in others, hence the late call.
        Inherited.GetType.InvokeMember("Parse", BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance,
                                       Nothing, Inherited, New Object() {element})
        Caption = Inherited.Caption
        _madeFromElement = True
    End Sub

    ''' <summary>
    ''' Reads the attributes every control shares. The icon falls back to the caption's name.
    ''' </summary>
    Friend Sub GetCommonMenuControlProperties(element As XElement)
        Caption = If(AttributeValue(element, "cap", Attributes.AttributeCaption), AttributeValue(element, "n"))
        If Caption Is Nothing Then Caption = ""
        Dim beginGroupText As String = AttributeValue(element, "bg", Attributes.AttributeBeginGroup)
        BeginGroup = beginGroupText IsNot Nothing AndAlso (beginGroupText = "True" OrElse beginGroupText = "1")
        ToolTipText = AttributeValue(element, "ttt", Attributes.AttributeToolTipText)
        HelpUrl = AttributeValue(element, Attributes.AttributeHelpUrl)
        OnlyOnce = AttributeValue(element, Attributes.AttributeOnlyOnce)
        Scope = AttributeValue(element, "Scope")
        Dim styleText As String = AttributeValue(element, Attributes.AttributeStyle)
        Dim styleNumber As Integer
        If styleText IsNot Nothing AndAlso Integer.TryParse(styleText, styleNumber) Then
            Style = CType(styleNumber, MsoButtonStyle)
        ElseIf styleText IsNot Nothing Then
            [Enum].TryParse(styleText, True, Style)
        End If
        Dim iconFile As String = AttributeValue(element, "if", Attributes.AttributeIcon)
        If iconFile = "-" Then
            Image = Nothing
        Else
            Image = IconHandling.IconSelector.Icon(iconFile, Caption)
        End If
    End Sub

    Private Shared Function AttributeValue(element As XElement, ParamArray names As String()) As String
        For Each name As String In names
            If element.Attribute(name) IsNot Nothing Then Return element.Attribute(name).Value
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A control once clicked with OnlyOnce set, or one left out by the user's level or the
    ''' Office version.
    ''' </summary>
    Private Function IsHidden() As Boolean
        If Not String.IsNullOrEmpty(OnlyOnce) AndAlso Preferences.GetPreferenceValue(OnlyOnce) = "1" Then Return True
        Try
            If _simpler Is Nothing Then _simpler = New Simpler()
            If _simpler.HideMenu(Me) Then Return True
        Catch
        End Try
        Try
            If _availableInOfficeVersion Is Nothing Then _availableInOfficeVersion = New AvailableInOfficeVersion()
            If _availableInOfficeVersion.HideMenu(Me) Then Return True
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Shows the control only when each of its "vi" rules holds. With initialize the rule flags are
    ''' first worked out again for the current cursor position.
    ''' </summary>
    Friend Sub EvaluateRules(initialize As Boolean)
        If initialize Then RuleAllow.Initialize()
        Dim result As Boolean = True
        If _element IsNot Nothing Then
            For Each rule As XElement In _element.Elements("vis").Elements("vi")
                If Not RuleHolds(rule.Value.Trim) Then
                    result = False
                    Exit For
                End If
            Next
        End If
        Visible = result
        If Inherited IsNot Nothing Then Inherited.Visible = result
        If MenuItem IsNot Nothing Then MenuItem.Visible = result
    End Sub

    Private Function RuleHolds(rule As String) As Boolean
        If String.IsNullOrEmpty(rule) Then Return True
        If rule = "NoSignal" Then Return Not IsSignal
        Dim negate As Boolean = False
        If rule.StartsWith("Not ") Then
            negate = True
            rule = rule.Substring(4).Trim
        End If
        If rule.StartsWith("Allow") Then rule = rule.Substring("Allow".Length)
        Dim flag As PropertyInfo = GetType(RuleAllow).GetProperty(rule, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase)
        ' A rule that names no flag does not hide the control.
        If flag Is Nothing OrElse flag.PropertyType IsNot GetType(Boolean) Then Return True
        Return CBool(flag.GetValue(Nothing)) Xor negate
    End Function

    ''' <summary>
    ''' Fills the shared menu tooltip with this control's code preview, text and help link, and
    ''' shows it when show is True and there is something to show.
    ''' </summary>
    Friend Overridable Sub ShowToolTip(show As Boolean)
        If MenuItem Is Nothing Then Exit Sub
        Dim tip As MenuToolTip = AppToolbar.MenuToolTip
        tip.Hide()
        tip.Clear()
        tip.MenuItem = MenuItem
        ' The deepest Inherited is the control that does the work (a button's action).
        Dim source As CommandBarControl = Me
        While source.Inherited IsNot Nothing
            source = source.Inherited
        End While
        Try
            If TypeOf source Is ICommandBarButtonWithGetCode Then
                tip.Code = DirectCast(source, ICommandBarButtonWithGetCode).GetCode(True)
            ElseIf TypeOf source Is CommandBarButtonInsertFragment Then
                tip.Code = DirectCast(source, CommandBarButtonInsertFragment).GetCode(True)
            End If
        Catch ex As Exception
            tip.Code = ""
        End Try
        If tip.Code Is Nothing Then tip.Code = ""
        tip.Source = ApplicationExt.GetAppPopUp(Me)
        tip.Keys.Clear()
        tip.Keys.Add(MenuItem.Text.Replace("&", "").TrimEnd("."c))
        tip.GetData()
        If Not String.IsNullOrEmpty(source.ToolTipText) Then tip.Text = source.ToolTipText
        If Not String.IsNullOrEmpty(source.HelpUrl) Then tip.HelpUrl = source.HelpUrl
        If show AndAlso tip.HasData Then tip.Show(MenuItem)
    End Sub

    ''' <summary>
    ''' Takes the menu item out of the menu that holds it and disposes it.
    ''' </summary>
    Friend Sub DisposeMenuItem()
        If MenuItem Is Nothing Then Exit Sub
        If MenuItem.Owner IsNot Nothing Then MenuItem.Owner.Items.Remove(MenuItem)
        MenuItem.Dispose()
    End Sub

#Region "IDisposable"
    Private _disposed As Boolean = False

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed AndAlso disposing Then
            If Inherited IsNot Nothing Then
                Inherited.Dispose()
                Inherited = Nothing
            ElseIf Controls IsNot Nothing Then
                For Each c As CommandBarControl In Controls
                    c.Dispose()
                Next
                Controls = Nothing
            End If
            Parent = Nothing
        End If
        _disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class

''' <summary>
''' A control whose code can be previewed in the menu tooltip.
''' </summary>
Friend Interface ICommandBarButtonWithGetCode
    Function GetCode(demo As Boolean) As String
End Interface
