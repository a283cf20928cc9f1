Imports System.Drawing.Drawing2D

''' <summary>
''' Warning swaps the chip's fill, border and text colours for fixed colours; Neutral takes them
''' from the current palette.
''' </summary>
Public Enum ChipState
   Neutral
   Warning
End Enum

''' <summary>A small pill of text in the top bar, amber when it asks for attention.</summary>
Public Class StatusChip
   Inherits Control

   Private _state As ChipState

   Public Sub New()
      SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
               ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
      Font = Theme.SmallFont
      Height = 26
   End Sub

   Public Property State As ChipState
      Get
         Return _state
      End Get
      Set(value As ChipState)
         _state = value
         ' The repaint makes a change of state show at once.
         Invalidate()
      End Set
   End Property

   Protected Overrides Sub OnTextChanged(e As EventArgs)
      MyBase.OnTextChanged(e)
      ' The width follows the text: its measured width plus 24 px, giving 12 on each side, while
      ' the height stays at 26. For example, text measuring 60 px gives a chip 84 px wide.
      Width = TextRenderer.MeasureText(Text, Font).Width + 24
      Invalidate()
   End Sub

   Protected Overrides Sub OnPaint(e As PaintEventArgs)
      Dim g = e.Graphics
      Dim pal = Theme.Current
      g.Clear(Theme.BackgroundBehind(Me))
      g.SmoothingMode = SmoothingMode.AntiAlias
      Dim warning = _state = ChipState.Warning
      Dim fill = If(warning, Color.FromArgb(&HFF, &HF1, &HD6), pal.SurfaceAlt)
      Dim fore = If(warning, Color.FromArgb(&H8A, &H4B, &H0), pal.Muted)
      ' A radius of half the height gives fully round ends; the 0.5 inset keeps the pen stroke
      ' inside the control.
      Using path = Theme.RoundedRect(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F), (Height - 1.5F) / 2)
         Using brush As New SolidBrush(fill)
            g.FillPath(brush, path)
         End Using
         Using pen As New Pen(If(warning, Color.FromArgb(&HF7, &H8C, &H1E), pal.Border))
            g.DrawPath(pen, path)
         End Using
      End Using
      TextRenderer.DrawText(g, Text, Font, ClientRectangle, fore,
                            TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
   End Sub
End Class
