' Stand-in for Infragistics' status bar (Infragistics.Win.UltraWinStatusBar): keyed panels of text and a
' progress bar, drawn side by side.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Win.UltraWinStatusBar

    Public Enum PanelStyle
        Text
        ProgressBar
    End Enum

    Public Class ProgressBarInfo
        Friend Owner As UltraStatusPanel
        Private _value As Integer

        Public Property Value As Integer
            Get
                Return _value
            End Get
            Set(value As Integer)
                _value = Math.Max(0, Math.Min(100, value))
                Owner.Changed()
            End Set
        End Property
    End Class

    Public Class UltraStatusPanel
        Friend Bar As UltraStatusBar
        Private _text As String = String.Empty
        Private _visible As Boolean = True

        Public Sub New()
            ProgressBarInfo = New ProgressBarInfo With {.Owner = Me}
        End Sub

        Public Property Key As String
        Public Property Width As Integer = 100
        Public Property Style As PanelStyle
        Public ReadOnly Property ProgressBarInfo As ProgressBarInfo

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                Changed()
            End Set
        End Property

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = If(value, String.Empty)
                Changed()
            End Set
        End Property

        Friend Sub Changed()
            Bar?.Invalidate()
        End Sub
    End Class

    Public Class PanelsCollection
        Inherits KeyedCollection(Of String, UltraStatusPanel)
        Friend Bar As UltraStatusBar

        Protected Overrides Function GetKeyForItem(item As UltraStatusPanel) As String
            Return item.Key
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As UltraStatusPanel)
            item.Bar = Bar
            MyBase.InsertItem(index, item)
        End Sub

        Public Sub AddRange(panels() As UltraStatusPanel)
            For Each panel In panels
                Add(panel)
            Next
        End Sub
    End Class

    Public Class UltraStatusBar
        Inherits Control
        Implements ISupportInitialize

        Public ReadOnly Property Panels As New PanelsCollection With {.Bar = Me}

        Public Sub New()
            Dock = DockStyle.Bottom
            DoubleBuffered = True
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim x As Integer = 2
            For Each panel In Panels
                If Not panel.Visible Then Continue For
                Dim area As New Rectangle(x, 2, If(panel.Style = PanelStyle.ProgressBar, Width - x - 4, panel.Width), Height - 5)
                If panel.Style = PanelStyle.ProgressBar Then
                    e.Graphics.DrawRectangle(SystemPens.ControlDark, area)
                    e.Graphics.FillRectangle(SystemBrushes.Highlight, area.X + 1, area.Y + 1, (area.Width - 1) * panel.ProgressBarInfo.Value \ 100, area.Height - 1)
                Else
                    TextRenderer.DrawText(e.Graphics, panel.Text, Font, area, ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
                End If
                x += area.Width + 4
            Next
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
