Imports System.Drawing.Drawing2D

''' <summary>
''' The slim bar above the pages: at the left the heading of what is on view (a coloured badge,
''' a title and a subtitle; a click raises HeadingClicked), at the right the controls and the chip
''' that the main window adds.
''' </summary>
Public Class TopBar
   Inherits Panel

   Private ReadOnly _heading As New Heading
   Private ReadOnly _tools As New FlowLayoutPanel With {
      .Dock = DockStyle.Right, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
      .WrapContents = False, .Padding = New Padding(0, 14, 16, 0)}

   Public Event HeadingClicked As EventHandler

   Public Sub New()
      SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
      Dock = DockStyle.Top
      Height = 60
      BackColor = Theme.Current.HeaderBack
      _heading.Dock = DockStyle.Fill
      AddHandler _heading.Click, Sub() RaiseEvent HeadingClicked(Me, EventArgs.Empty)
      Controls.Add(_heading)
      Controls.Add(_tools)
   End Sub

   Public Sub SetHeading(title As String, subtitle As String, badgeText As String, badgeColour As Color)
      _heading.Text = title
      _heading.Subtitle = subtitle
      _heading.BadgeText = badgeText
      _heading.BadgeColour = badgeColour
      _heading.AccessibleName = title & ", " & subtitle
      _heading.Invalidate()
   End Sub

   Public Sub AddControl(control As Control)
      _tools.Controls.Add(control)
   End Sub

   ''' <summary>Adds a chip after the controls, set apart from them.</summary>
   Public Sub AddChip(chip As StatusChip)
      chip.Margin = New Padding(10, 3, 0, 0)
      _tools.Controls.Add(chip)
   End Sub

   Protected Overrides Sub OnPaint(e As PaintEventArgs)
      MyBase.OnPaint(e)
      Using pen As New Pen(Theme.Border)
         e.Graphics.DrawLine(pen, 0, Height - 1, Width, Height - 1)
      End Using
   End Sub

   Private NotInheritable Class Heading
      Inherits Control

      Public Subtitle As String = ""
      Public BadgeText As String = ""
      Public BadgeColour As Color

      Public Sub New()
         SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
                  ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
         SetStyle(ControlStyles.Selectable, False)
         Cursor = Cursors.Hand
      End Sub

      Protected Overrides Sub OnPaint(e As PaintEventArgs)
         Dim g = e.Graphics
         Dim pal = Theme.Current
         g.Clear(pal.HeaderBack)
         g.SmoothingMode = SmoothingMode.AntiAlias
         Dim badge = 34
         Dim by = (Height - badge) \ 2
         Using brush As New SolidBrush(BadgeColour)
            g.FillEllipse(brush, 20, by, badge, badge)
         End Using
         ' The same brightness rule as the grade badges: dark text on light colours.
         Dim luma = (BadgeColour.R * 299 + BadgeColour.G * 587 + BadgeColour.B * 114) \ 1000
         TextRenderer.DrawText(g, BadgeText, Theme.StrongFont, New Rectangle(20, by, badge, badge),
                               If(luma > 150, Color.FromArgb(20, 20, 20), Color.White),
                               TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
         ' The subtitle in the header's text colour, three quarters of the way to the background.
         Dim back = pal.HeaderBack, fore = pal.HeaderFore
         Dim soft = Color.FromArgb((fore.R * 3 + back.R) \ 4, (fore.G * 3 + back.G) \ 4, (fore.B * 3 + back.B) \ 4)
         Dim tx = 20 + badge + 12
         Dim flags = TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix
         TextRenderer.DrawText(g, Text, Theme.SectionFont, New Rectangle(tx, Height \ 2 - 24, Width - tx, 24), fore,
                               flags Or TextFormatFlags.Bottom)
         TextRenderer.DrawText(g, Subtitle, Theme.SmallFont, New Rectangle(tx, Height \ 2 + 1, Width - tx, 20), soft, flags)
      End Sub
   End Class
End Class
