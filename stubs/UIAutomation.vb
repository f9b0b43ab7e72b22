' Stand-in for UI Automation (System.Windows.Automation, UIAutomationClient/UIAutomationTypes), which Mono lacks: the
' focused element is the focused WinForms control, and a text box (TextBoxBase) gives the text pattern, its document
' range and the selection as text ranges over the box's text. Only what the add-in's Immediate window reader calls.
Imports System.Windows.Automation.Text

Namespace System.Windows.Automation

    Public Class AutomationPattern
        Friend Sub New(programmaticName As String)
            Me.ProgrammaticName = programmaticName
        End Sub

        Public ReadOnly Property ProgrammaticName As String
    End Class

    Public Class AutomationElement
        Private ReadOnly _control As Control

        Private Sub New(control As Control)
            _control = control
        End Sub

        ''' <summary>The control that has the keyboard focus in this program, down to the innermost active control.</summary>
        Public Shared ReadOnly Property FocusedElement As AutomationElement
            Get
                Dim focused As Control = Nothing
                For Each form As Form In Application.OpenForms
                    If form.ContainsFocus Then
                        focused = form
                        Exit For
                    End If
                Next
                Dim container = TryCast(focused, ContainerControl)
                While container IsNot Nothing AndAlso container.ActiveControl IsNot Nothing
                    focused = container.ActiveControl
                    container = TryCast(focused, ContainerControl)
                End While
                Return New AutomationElement(focused)
            End Get
        End Property

        ''' <summary>The text pattern of a text box; other elements don't support it (InvalidOperationException, as UI Automation).</summary>
        Public Function GetCurrentPattern(pattern As AutomationPattern) As Object
            Dim box = TryCast(_control, TextBoxBase)
            If pattern Is TextPattern.Pattern AndAlso box IsNot Nothing Then Return New TextPattern(box)
            Throw New InvalidOperationException("Unsupported pattern.")
        End Function
    End Class

    Public Class TextPattern
        Public Shared ReadOnly Pattern As New AutomationPattern("TextPatternIdentifiers.Pattern")

        Private ReadOnly _box As TextBoxBase

        Friend Sub New(box As TextBoxBase)
            _box = box
        End Sub

        Public ReadOnly Property DocumentRange As TextPatternRange
            Get
                Return New TextPatternRange(_box.Text, 0, _box.TextLength)
            End Get
        End Property

        Public Function GetSelection() As TextPatternRange()
            Return {New TextPatternRange(_box.Text, _box.SelectionStart, _box.SelectionStart + _box.SelectionLength)}
        End Function
    End Class

End Namespace

Namespace System.Windows.Automation.Text

    Public Enum TextPatternRangeEndpoint
        Start = 0
        [End] = 1
    End Enum

    Public Enum TextUnit
        Character = 0
        Format = 1
        Word = 2
        Line = 3
        Paragraph = 4
        Page = 5
        Document = 6
    End Enum

    ''' <summary>A span [start, end) of a text box's text.</summary>
    Public Class TextPatternRange
        Private ReadOnly _text As String
        Private _start As Integer
        Private _end As Integer

        Friend Sub New(text As String, start As Integer, [end] As Integer)
            _text = If(text, "")
            _start = start
            _end = [end]
        End Sub

        Private Function Endpoint(which As TextPatternRangeEndpoint) As Integer
            Return If(which = TextPatternRangeEndpoint.Start, _start, _end)
        End Function

        ''' <summary>Negative, zero or positive as this range's endpoint is before, at or after the target's.</summary>
        Public Function CompareEndpoints(endpoint As TextPatternRangeEndpoint, targetRange As TextPatternRange, targetEndpoint As TextPatternRangeEndpoint) As Integer
            Return Me.Endpoint(endpoint).CompareTo(targetRange.Endpoint(targetEndpoint))
        End Function

        Public Sub ExpandToEnclosingUnit(unit As TextUnit)
            Select Case unit
                Case TextUnit.Character
                    If _end = _start AndAlso _start < _text.Length Then _end = _start + 1
                Case TextUnit.Word
                    While _start > 0 AndAlso Not Char.IsWhiteSpace(_text(_start - 1))
                        _start -= 1
                    End While
                    While _end < _text.Length AndAlso Not Char.IsWhiteSpace(_text(_end))
                        _end += 1
                    End While
                Case TextUnit.Line, TextUnit.Paragraph
                    ' The line holding the start, without its line break.
                    _start = If(_start > 0, _text.LastIndexOf(ChrW(10), _start - 1) + 1, 0)
                    Dim lineEnd = _text.IndexOf(ChrW(10), _start)
                    _end = If(lineEnd < 0, _text.Length, lineEnd)
                    If _end > _start AndAlso _text(_end - 1) = ChrW(13) Then _end -= 1
                Case Else
                    _start = 0
                    _end = _text.Length
            End Select
        End Sub

        ''' <summary>The range's text, at most maxLength characters (-1: all).</summary>
        Public Function GetText(maxLength As Integer) As String
            Dim length = Math.Max(0, _end - _start)
            If maxLength >= 0 Then length = Math.Min(length, maxLength)
            Return _text.Substring(_start, length)
        End Function
    End Class

End Namespace
