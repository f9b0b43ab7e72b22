' Stand-in for Digitalis.GUI.Controls.InteractiveToolTip (a balloon tooltip that hosts a control), which can't be
' had here: the content control is shown in a WinForms drop-down below (or beside) a point of a parent control, and
' hidden after Duration milliseconds unless the mouse is over it. Only the members the add-in calls.
' The content stays the caller's: shown in a balloon panel of the drop-down, it leaves it when hidden, as the caller
' sizes it by its children's Visible; the drop-down lives as long as the tooltip (Mono's ToolStripControlHost disposes
' its control with itself and keeps moving it afterwards). It is made visible rather than shown by Show, which would
' take the keyboard from the editor (Mono keeps it for the strip after Close).
Imports System.ComponentModel

Namespace Digitalis.GUI.Controls

    Public Delegate Sub InteractiveToolTipEventHandler(sender As Object, e As EventArgs)

    Public Class InteractiveToolTip
        Inherits Component

        Public Enum StemPosition
            Top = 0
            Bottom = 1
            Left = 2
            Right = 3
        End Enum

        Private ReadOnly _balloon As New Panel()
        Private ReadOnly _dropDown As ToolStripDropDown
        Private ReadOnly _timer As New Timer()
        Private _duration As Integer = 5000

        Public Event ToolTipShown As InteractiveToolTipEventHandler
        Public Event ToolTipHidden As InteractiveToolTipEventHandler

        Public Sub New()
            AddHandler _timer.Tick, AddressOf TimerTick
            ' A window's default font: the content, scaled by its font, keeps the size the caller gave it.
            _dropDown = New ToolStripDropDown() With {.AutoClose = False, .Padding = Padding.Empty, .Font = Control.DefaultFont}
            _dropDown.Items.Add(New ToolStripControlHost(_balloon) With {.AutoSize = False, .Margin = Padding.Empty, .Padding = Padding.Empty})
        End Sub

        Public Property UseAnimation As Boolean
        Public Property UseFading As Boolean

        ''' <summary>Milliseconds the tooltip stays; setting it while shown restarts the count with the new time.</summary>
        Public Property Duration As Integer
            Get
                Return _duration
            End Get
            Set(value As Integer)
                _duration = value
                If _timer.Enabled Then
                    _timer.Stop()
                    StartTimer()
                End If
            End Set
        End Property

        ''' <summary>Shows content at location (in parent's client coordinates); the stem side faces the point.</summary>
        Public Sub Show(content As Control, parent As Control, location As Point, stemPosition As StemPosition, duration As Integer)
            Hide()
            _duration = duration
            _balloon.Controls.Add(content)
            _dropDown.Items(0).Size = content.Size
            _balloon.Location = Point.Empty ' the host centres it in its bounds before they take the new size
            Dim screenPoint = If(parent IsNot Nothing, parent.PointToScreen(location), location)
            Dim size = content.Size
            Select Case stemPosition
                Case StemPosition.Top : screenPoint.Offset(-size.Width \ 2, 0)
                Case StemPosition.Bottom : screenPoint.Offset(-size.Width \ 2, -size.Height)
                Case StemPosition.Left : screenPoint.Offset(0, -size.Height \ 2)
                Case StemPosition.Right : screenPoint.Offset(-size.Width, -size.Height \ 2)
            End Select
            _dropDown.Location = screenPoint
            _dropDown.Visible = True
            RaiseEvent ToolTipShown(Me, EventArgs.Empty)
            StartTimer()
        End Sub

        Public Sub Hide()
            _timer.Stop()
            If _balloon.Controls.Count = 0 Then Return
            _dropDown.Visible = False
            _balloon.Controls.Clear()
            RaiseEvent ToolTipHidden(Me, EventArgs.Empty)
        End Sub

        Private Sub StartTimer()
            If _duration <= 0 Then Return
            _timer.Interval = _duration
            _timer.Start()
        End Sub

        Private Sub TimerTick(sender As Object, e As EventArgs)
            If _dropDown.Visible AndAlso _dropDown.Bounds.Contains(Cursor.Position) Then Return
            Hide()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Hide()
                _dropDown.Dispose()
                _timer.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
