Imports System.Drawing.Drawing2D

Public Enum ButtonKind
   ''' <summary>Filled in the primary colour: the main action of a page or dialog.</summary>
   Primary
   ''' <summary>Outlined on the surface: every other action.</summary>
   Secondary
End Enum

''' <summary>A flat, rounded button in the palette, with an icon-font glyph before its text where
''' the icon font is installed.</summary>
Public Class ModernButton
   Inherits Button

   Private _kind As ButtonKind
   Private _glyph As String = ""
   Private _hover As Boolean

   Public Shared Function Create(text As String, kind As ButtonKind, Optional glyph As String = "") As ModernButton
      Dim button As New ModernButton With {._kind = kind, ._glyph = If(glyph, "")}
      button.Text = text
      Return button
   End Function

   Private Sub New()
      SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
               ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
      FlatStyle = FlatStyle.Flat
      Font = Theme.StrongFont
      Cursor = Cursors.Hand
   End Sub

   ''' <summary>The glyph is shown only where the icon font exists.</summary>
   Private ReadOnly Property ShownGlyph As String
      Get
         Return If(Theme.IconFont Is Nothing, "", _glyph)
      End Get
   End Property

   Protected Overrides Sub OnTextChanged(e As EventArgs)
      MyBase.OnTextChanged(e)
      ' The button keeps the size of its text: 18 px each side, 36 px high.
      Dim width = TextRenderer.MeasureText(Text, Font).Width + 36
      If ShownGlyph <> "" Then width += TextRenderer.MeasureText(ShownGlyph, Theme.IconFont).Width + 4
      Size = New Size(width, 36)
   End Sub

   Protected Overrides Sub OnMouseEnter(e As EventArgs)
      _hover = True : Invalidate()
      MyBase.OnMouseEnter(e)
   End Sub

   Protected Overrides Sub OnMouseLeave(e As EventArgs)
      _hover = False : Invalidate()
      MyBase.OnMouseLeave(e)
   End Sub

   Protected Overrides Sub OnPaint(e As PaintEventArgs)
      Dim g = e.Graphics
      Dim pal = Theme.Current
      g.Clear(Theme.BackgroundBehind(Me))
      g.SmoothingMode = SmoothingMode.AntiAlias

      Dim primary = _kind = ButtonKind.Primary
      Dim fill = If(primary, pal.Primary, If(_hover, pal.PrimarySoft, pal.Surface))
      ' Hovering lightens a filled button a little.
      If primary AndAlso _hover Then fill = ControlPaint.Light(fill, 0.2F)
      If Not Enabled Then fill = pal.SurfaceAlt
      Dim fore = If(Not Enabled, pal.Muted, If(primary, Color.White, pal.Ink))
      Using path = Theme.RoundedRect(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F), 6.0F)
         Using brush As New SolidBrush(fill)
            g.FillPath(brush, path)
         End Using
         Using pen As New Pen(If(primary AndAlso Enabled, fill, pal.Border))
            g.DrawPath(pen, path)
         End Using
      End Using

      ' Glyph and text are centred together.
      Dim textSize = TextRenderer.MeasureText(g, Text, Font)
      Dim glyphWidth = If(ShownGlyph = "", 0, TextRenderer.MeasureText(g, ShownGlyph, Theme.IconFont).Width + 4)
      Dim x = (Width - textSize.Width - glyphWidth) \ 2
      If glyphWidth > 0 Then
         TextRenderer.DrawText(g, ShownGlyph, Theme.IconFont, New Rectangle(x, 0, glyphWidth, Height), fore,
                               TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
      End If
      TextRenderer.DrawText(g, Text, Font, New Rectangle(x + glyphWidth, 0, textSize.Width + 2, Height), fore,
                            TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.NoPrefix)
      If Focused AndAlso ShowFocusCues Then
         ControlPaint.DrawFocusRectangle(g, New Rectangle(3, 3, Width - 6, Height - 6))
      End If
   End Sub
End Class
