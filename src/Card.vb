Imports System.Drawing.Drawing2D

''' <summary>A rounded surface panel with a thin border, on the canvas of a page.</summary>
Public Class Card
   Inherits Panel

   Public Sub New()
      SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
      BackColor = Theme.Surface
   End Sub

   Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
      PaintCard(Me, e.Graphics)
   End Sub

   ''' <summary>Clears to the colour behind the control and draws the rounded, bordered surface.</summary>
   Friend Shared Sub PaintCard(control As Control, g As Graphics)
      g.Clear(Theme.BackgroundBehind(control))
      g.SmoothingMode = SmoothingMode.AntiAlias
      Using path = Theme.RoundedRect(New RectangleF(0.5F, 0.5F, control.Width - 1.5F, control.Height - 1.5F), 10.0F)
         Using brush As New SolidBrush(Theme.Surface)
            g.FillPath(brush, path)
         End Using
         Using pen As New Pen(Theme.Border)
            g.DrawPath(pen, path)
         End Using
      End Using
   End Sub
End Class

''' <summary>A card that stacks its controls top-down and sizes itself to them; the content is
''' contentWidth wide, with 24 px of padding on each side.</summary>
Public Class SettingsCard
   Inherits FlowLayoutPanel

   Public Sub New(contentWidth As Integer)
      SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
      FlowDirection = FlowDirection.TopDown
      WrapContents = False
      AutoSize = True
      AutoSizeMode = AutoSizeMode.GrowAndShrink
      Padding = New Padding(24, 20, 24, 14)
      Margin = New Padding(0, 0, 0, 16)
      MinimumSize = New Size(contentWidth + 48, 0)
      BackColor = Theme.Surface
   End Sub

   Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
      Card.PaintCard(Me, e.Graphics)
   End Sub
End Class
