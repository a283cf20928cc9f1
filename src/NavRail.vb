Imports System.Drawing.Drawing2D

''' <summary>
''' The navigation rail at the left of the main window: a button that collapses or expands it with
''' the program's mark, the page items at the top, the others at the bottom above the logo.
''' Collapsed, it shows only the glyphs (or the first letters where there is no icon font).
''' </summary>
Public Class NavRail
   Inherits Panel

   Private Const ExpandedWidth As Integer = 220
   Private Const CollapsedWidth As Integer = 60
   Private Const ItemHeight As Integer = 44
   Private Const LogoHeight As Integer = 64

   Private ReadOnly _toggle As New NavItem("", "", ChrW(&HE700), True)
   Private ReadOnly _items As New List(Of NavItem)
   Private ReadOnly _tip As New ToolTip
   Private _collapsed As Boolean
   Private _logo As Image

   Public Event ItemClicked(sender As Object, id As String)
   Public Event CollapsedChanged As EventHandler

   Public Sub New()
      SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
      Dock = DockStyle.Left
      Width = ExpandedWidth
      BackColor = Theme.Surface
      AddHandler _toggle.Click, Sub() Collapsed = Not Collapsed
      _tip.SetToolTip(_toggle, Lang.Tr("Collapse or expand the menu"))
      Controls.Add(_toggle)
   End Sub

   ''' <summary>The program's name beside the collapse button.</summary>
   Public Property MarkTitle As String
      Get
         Return _toggle.Text
      End Get
      Set(value As String)
         _toggle.Text = value
      End Set
   End Property

   ''' <summary>Adds an item; actions (atBottom or not) open a window and are never the selected
   ''' item.</summary>
   Public Sub AddItem(id As String, text As String, glyph As String, atBottom As Boolean, isAction As Boolean)
      Dim item As New NavItem(id, text, glyph, False) With {.AtBottom = atBottom, .IsAction = isAction}
      AddHandler item.Click, Sub() RaiseEvent ItemClicked(Me, id)
      _tip.SetToolTip(item, text)
      _items.Add(item)
      Controls.Add(item)
      PerformLayout()
   End Sub

   Public Property Logo As Image
      Get
         Return _logo
      End Get
      Set(value As Image)
         _logo = value
         Invalidate()
      End Set
   End Property

   Public Property Collapsed As Boolean
      Get
         Return _collapsed
      End Get
      Set(value As Boolean)
         If value = _collapsed Then Return
         _collapsed = value
         Width = If(value, CollapsedWidth, ExpandedWidth)
         For Each item In _items
            item.Invalidate()
         Next
         _toggle.Invalidate()
         RaiseEvent CollapsedChanged(Me, EventArgs.Empty)
      End Set
   End Property

   ''' <summary>The id of the page item drawn as selected; any other value selects none.</summary>
   Public Property SelectedId As String
      Get
         Return _items.Where(Function(i) i.Selected).Select(Function(i) i.Id).FirstOrDefault()
      End Get
      Set(value As String)
         For Each item In _items
            item.Selected = Not item.IsAction AndAlso item.Id = value
         Next
      End Set
   End Property

   Protected Overrides Sub OnLayout(e As LayoutEventArgs)
      MyBase.OnLayout(e)
      Dim inner = ClientSize.Width - 16
      _toggle.Bounds = New Rectangle(8, 8, inner, ItemHeight)
      Dim top = 8 + ItemHeight + 12
      Dim bottom = ClientSize.Height - 8 - If(_logo Is Nothing OrElse _collapsed, 0, LogoHeight)
      For Each item In _items.Where(Function(i) Not i.AtBottom)
         item.Bounds = New Rectangle(8, top, inner, ItemHeight)
         top += ItemHeight + 4
      Next
      For Each item In _items.Where(Function(i) i.AtBottom).Reverse()
         bottom -= ItemHeight
         item.Bounds = New Rectangle(8, bottom, inner, ItemHeight)
         bottom -= 4
      Next
   End Sub

   Protected Overrides Sub OnPaint(e As PaintEventArgs)
      MyBase.OnPaint(e)
      Dim g = e.Graphics
      Using pen As New Pen(Theme.Border)
         g.DrawLine(pen, Width - 1, 0, Width - 1, Height)
      End Using
      If _logo Is Nothing OrElse _collapsed Then Return
      ' The logo readable on a dark rail where the program's own logo is shown.
      Dim image = If(Theme.Current.IsDark AndAlso _logo Is Program.LogoImage, Program.LogoImageForDark, _logo)
      Dim area As New Rectangle(20, Height - LogoHeight, Width - 40, LogoHeight - 16)
      If area.Width <= 0 OrElse area.Height <= 0 OrElse image.Width = 0 OrElse image.Height = 0 Then Return
      Dim ratio = Math.Min(area.Width / image.Width, area.Height / image.Height)
      g.InterpolationMode = InterpolationMode.HighQualityBicubic
      g.DrawImage(image, New Rectangle(area.X, area.Y + (area.Height - CInt(image.Height * ratio)) \ 2,
                                       CInt(image.Width * ratio), CInt(image.Height * ratio)))
   End Sub

   Protected Overrides Sub Dispose(disposing As Boolean)
      If disposing Then _tip.Dispose()
      MyBase.Dispose(disposing)
   End Sub
End Class

''' <summary>One row of the rail (and a section tab of the settings page): glyph column, then the
''' text while the row is wide enough.</summary>
Friend NotInheritable Class NavItem
   Inherits Button

   Public ReadOnly Id As String
   Public AtBottom As Boolean
   Public IsAction As Boolean
   Private ReadOnly _glyph As String
   Private ReadOnly _isToggle As Boolean
   Private _selected As Boolean
   Private _hover As Boolean

   Public Sub New(id As String, text As String, glyph As String, isToggle As Boolean)
      Me.Id = id
      Me.Text = text
      _glyph = glyph
      _isToggle = isToggle
      SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
               ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
      Font = If(isToggle, Theme.StrongFont, Theme.BodyFont)
      Cursor = Cursors.Hand
      AccessibleName = text
   End Sub

   Public Property Selected As Boolean
      Get
         Return _selected
      End Get
      Set(value As Boolean)
         _selected = value
         Invalidate()
      End Set
   End Property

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
      Dim back = Theme.BackgroundBehind(Me)
      g.Clear(back)
      g.SmoothingMode = SmoothingMode.AntiAlias
      If _selected OrElse _hover Then
         ' Hovering shows the other of the two background colours.
         Using path = Theme.RoundedRect(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F), 8.0F),
               brush As New SolidBrush(If(_selected, pal.PrimarySoft, If(back = pal.Canvas, pal.Surface, pal.Canvas)))
            g.FillPath(brush, path)
         End Using
      End If
      If _selected Then
         Using bar As New SolidBrush(pal.Primary)
            g.FillRectangle(bar, 0, 10, 3, Height - 20)
         End Using
      End If
      Dim fore = If(_selected, pal.Primary, pal.Ink)
      ' Without the icon font the first letter stands for the glyph; the toggle then shows "≡".
      Dim glyphFont = If(Theme.IconFont, Theme.StrongFont)
      Dim glyph = If(Theme.IconFont IsNot Nothing, _glyph, If(_isToggle, "≡", Text.Substring(0, Math.Min(1, Text.Length))))
      TextRenderer.DrawText(g, glyph, glyphFont, New Rectangle(0, 0, 44, Height), fore,
                            TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
      If Width > 80 Then
         TextRenderer.DrawText(g, Text, If(_selected, Theme.StrongFont, Font), New Rectangle(48, 0, Width - 52, Height),
                               fore, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or
                               TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
      End If
      If Focused AndAlso ShowFocusCues Then
         ControlPaint.DrawFocusRectangle(g, New Rectangle(2, 2, Width - 4, Height - 4))
      End If
   End Sub
End Class
