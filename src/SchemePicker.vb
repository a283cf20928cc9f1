Imports System.Drawing.Drawing2D

''' <summary>The compact choice of the three colour schemes in the top bar: one round swatch each,
''' the scheme in use ringed. A click only raises SchemeChosen; the window is then built again in
''' the new scheme, so the picker never changes its own selection.</summary>
Public Class SchemePicker
   Inherits FlowLayoutPanel

   Private ReadOnly _tip As New ToolTip

   Public Event SchemeChosen(sender As Object, scheme As ColourScheme)

   Public Sub New(current As ColourScheme)
      AutoSize = True
      AutoSizeMode = AutoSizeMode.GrowAndShrink
      WrapContents = False
      For Each scheme As ColourScheme In [Enum].GetValues(GetType(ColourScheme))
         Dim swatch As New Swatch(scheme, scheme = current)
         _tip.SetToolTip(swatch, SchemeTile.SchemeName(scheme))
         AddHandler swatch.Click, Sub(s, e) RaiseEvent SchemeChosen(Me, DirectCast(s, Swatch).Scheme)
         Controls.Add(swatch)
      Next
   End Sub

   Protected Overrides Sub Dispose(disposing As Boolean)
      If disposing Then _tip.Dispose()
      MyBase.Dispose(disposing)
   End Sub

   Private NotInheritable Class Swatch
      Inherits Button

      Public ReadOnly Scheme As ColourScheme
      Private ReadOnly _selected As Boolean

      Public Sub New(scheme As ColourScheme, selected As Boolean)
         Me.Scheme = scheme
         _selected = selected
         SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
                  ControlStyles.OptimizedDoubleBuffer, True)
         Size = New Size(26, 26)
         Margin = New Padding(2, 0, 2, 0)
         Cursor = Cursors.Hand
         AccessibleName = SchemeTile.SchemeName(scheme)
      End Sub

      Protected Overrides Sub OnPaint(e As PaintEventArgs)
         Dim g = e.Graphics
         g.Clear(Theme.BackgroundBehind(Me))
         g.SmoothingMode = SmoothingMode.AntiAlias
         Dim preview = Theme.PaletteFor(Scheme)
         ' The canvas of the scheme on the left half, its header colour on the right half.
         Dim circle As New Rectangle(4, 4, Width - 9, Height - 9)
         Using canvas As New SolidBrush(preview.Canvas), header As New SolidBrush(preview.HeaderBack)
            g.FillPie(canvas, circle, 90, 180)
            g.FillPie(header, circle, 270, 180)
         End Using
         Using edge As New Pen(preview.Border)
            g.DrawEllipse(edge, circle)
         End Using
         If _selected Then
            Using ring As New Pen(Theme.Primary, 2.0F)
               g.DrawEllipse(ring, 1, 1, Width - 3, Height - 3)
            End Using
         End If
      End Sub
   End Class
End Class
