Option Compare Text
Imports System.Reflection
Imports System.Xml.Linq

''' <summary>
''' One control on the add-in's Office toolbar, made from a child of the toolbar XML's root.
''' New(element, parent) reads the caption (cap), icon (if, "-" for none), Style and tooltip (ttt),
''' applies the user's toolbar configuration (a preference named after the button: Hide, Icon, or
''' a caption of its own) and makes the specialised control in Inherited:
''' cbp a button whose menu holds the element's children (CommandBarButtonMenu), cbpe a button
''' whose menu comes from the sf= file (CommandBarButtonMenuExternal), cbb a button that runs its
''' action directly (CommandBarButtonMSO), QuickMenu the button listing the recently used items.
''' </summary>
Friend Class CommandBarControlMSO
    Inherits MenuControl
    Implements IDisposable

    Private _officeButton As Microsoft.Office.Core.CommandBarButton = Nothing

    Friend Property Inherited As CommandBarControlMSO = Nothing
    Friend Property ToolTipText As String = Nothing
    Friend Property Image As Image = Nothing
    ''' <summary>
    ''' False when the user's configuration hides the button; no Office control is made then.
    ''' </summary>
    Friend Property Visible As Boolean = True

    Friend ReadOnly Property OfficeButton As Microsoft.Office.Core.CommandBarButton
        Get
            Return _officeButton
        End Get
    End Property

    Public Sub New()
    End Sub

    Friend Sub New(element As XElement, parent As CommandBar)
        Me.Parent = parent
        Caption = If(element.Attribute("cap")?.Value, element.Attribute(Attributes.AttributeCaption)?.Value)
        If Caption Is Nothing Then Caption = ""
        ToolTipText = If(element.Attribute("ttt")?.Value, element.Attribute(Attributes.AttributeToolTipText)?.Value)
        Dim iconFile As String = element.Attribute("if")?.Value
        If iconFile <> "-" Then Image = IconHandling.IconSelector.Icon(iconFile, Caption)
        Dim styleNumber As Integer
        If element.Attribute(Attributes.AttributeStyle) IsNot Nothing AndAlso Integer.TryParse(element.Attribute(Attributes.AttributeStyle).Value, styleNumber) Then
            Style = CType(styleNumber, MsoButtonStyle)
        End If

        Select Case element.Name.LocalName
            Case "cbp"
                Inherited = Helper.Construct(Of CommandBarControlMSO, CommandBarButtonMenu)(Me)
            Case "cbpe"
                Inherited = Helper.Construct(Of CommandBarControlMSO, CommandBarButtonMenuExternal)(Me)
            Case "cbb"
                Inherited = Helper.Construct(Of CommandBarControlMSO, CommandBarButtonMSO)(Me)
            Case "QuickMenu"
                CreateOfficeButton()
                If OfficeButton IsNot Nothing Then AppToolbar.QuickMenu?.SetButton(OfficeButton)
                AppToolbar.ToolbarButtons.Add(Me)
        End Select
        If Inherited IsNot Nothing Then
            Inherited.GetType.InvokeMember("Parse", BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance,
                                           Nothing, Inherited, New Object() {element})
            Caption = Inherited.Caption
            Style = Inherited.Style
            AppToolbar.ToolbarButtons.Add(Inherited)
        End If
    End Sub

    ''' <summary>
    ''' The name under which the toolbar configuration stores this button's display.
    ''' </summary>
    Protected Overridable Function ConfigurationName() As String
        Return Caption.Replace("&", "")
    End Function

    ''' <summary>
    ''' Applies the stored display of the button and puts it on the toolbar.
    ''' </summary>
    Protected Sub CreateOfficeButton()
        Dim display As String = Preferences.GetPreferenceValue(ConfigurationName())
        If display = Preferences.DisplayValue.Hide.ToString Then
            Visible = False
            Exit Sub
        ElseIf display = Preferences.DisplayValue.Icon.ToString Then
            Style = MsoButtonStyle.msoButtonIcon
        ElseIf Not String.IsNullOrEmpty(display) Then
            Caption = display
        End If
        Dim bar As Microsoft.Office.Core.CommandBar = DirectCast(Parent, CommandBar).OfficeCommandBar
        _officeButton = DirectCast(bar.Controls.Add(Microsoft.Office.Core.MsoControlType.msoControlButton, , , , True), Microsoft.Office.Core.CommandBarButton)
        _officeButton.Caption = Localizer.Instance.LocalizeToolbarCaption(Caption)
        _officeButton.Style = CType(CInt(Style), Microsoft.Office.Core.MsoButtonStyle)
        If Not String.IsNullOrEmpty(ToolTipText) Then _officeButton.TooltipText = ToolTipText
        If Image IsNot Nothing Then
            Try
                _officeButton.Picture = ConvertImage.Convert(Image)
            Catch
                ' Without a picture the button shows its caption only.
            End Try
        End If
        AddHandler _officeButton.Click, AddressOf OfficeButton_Click
    End Sub

    Private Sub OfficeButton_Click(ctrl As Microsoft.Office.Core.CommandBarButton, ByRef cancelDefault As Boolean)
        Try
            OnClick()
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in WelsaTec. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
        End Try
    End Sub

    Protected Overridable Sub OnClick()
    End Sub

#Region "IDisposable"
    Private _disposed As Boolean = False

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed AndAlso disposing Then
            If Inherited IsNot Nothing Then
                Inherited.Dispose()
                Inherited = Nothing
            End If
            If _officeButton IsNot Nothing Then
                RemoveHandler _officeButton.Click, AddressOf OfficeButton_Click
                Helper.MarshalReleaseComObject(_officeButton)
                _officeButton = Nothing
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
''' A toolbar button that runs its element's action (as a menu button would) when clicked.
''' </summary>
Friend Class CommandBarButtonMSO
    Inherits CommandBarControlMSO

    Private _control As CommandBarControl = Nothing

    Friend Sub Parse(element As XElement)
        _control = New CommandBarControl(element, Me, -1)
        CreateOfficeButton()
    End Sub

    Protected Overrides Sub OnClick()
        Dim button As CommandBarControl = If(_control Is Nothing, Nothing, _control.Inherited)
        If button Is Nothing OrElse button.Inherited Is Nothing Then Exit Sub
        CodeContext.CodeContext.Refresh(True, True, False)
        button.Inherited.GetType.InvokeMember("Execute", BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance,
                                              Nothing, button.Inherited, Nothing)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _control IsNot Nothing Then
            _control.Dispose()
            _control = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
