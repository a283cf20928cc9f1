''' <summary>
''' A single grade in the thumbnail strip at the foot of the grading page: the
''' picture with a grade accent along its base. Selection is drawn as a primary
''' outline so it reads from across the room.
''' </summary>
Public Class GradeThumb
    Inherits Control

    Private _picture As Image
    Private _selected As Boolean
    Private _hover As Boolean
    ''' <summary>
    ''' Set once in the constructor. It drives the caption text, the accent colour and the
    ''' accessible name, and GradingPage reads it when the thumbnail is clicked.
    ''' </summary>
    Public ReadOnly Property Grade As Integer

    Public Sub New(grade As Integer)
        Me.Grade = grade
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        ' Not selectable, so clicking a thumbnail leaves keyboard focus on whichever control
        ' already had it.
        SetStyle(ControlStyles.Selectable, False)
        Cursor = Cursors.Hand
        ' Announced as a radio button, because GradingPage marks exactly one thumbnail in the
        ' strip as Selected.
        AccessibleRole = AccessibleRole.RadioButton
        AccessibleName = Conditions.GradeText(grade)
    End Sub

    Public Property Picture As Image
        Get
            Return _picture
        End Get
        Set(value As Image)
            _picture = value
            Invalidate()
        End Set
    End Property

    Public Property Selected As Boolean
        Get
            Return _selected
        End Get
        Set(value As Boolean)
            ' Repaints only on a real change, so the page can assign Selected on every thumbnail
            ' after each selection without redrawing all of them.
            If _selected <> value Then
                _selected = value
                Invalidate()
            End If
        End Set
    End Property

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _hover = True
        Invalidate()
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = False
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim pal As Palette = Theme.Current
        ' Clears to whatever lies behind the control, so the area outside the rounded corners
        ' blends into the parent.
        g.Clear(Theme.BackgroundBehind(Me))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim radius As Integer = LogicalToDeviceUnits(8)
        ' Inset by 1.5 on each side. At 100% the 3 px selected outline, centred on the path,
        ' reaches exactly to the control's edge and is not clipped.
        Dim cardRect As New RectangleF(1.5F, 1.5F, Width - 3, Height - 3)
        Using path = Theme.RoundedRect(cardRect, radius)
            Using brush As New SolidBrush(pal.Surface)
                g.FillPath(brush, path)
            End Using
        End Using

        Dim captionHeight As Integer = LogicalToDeviceUnits(30)
        Dim inset As Integer = LogicalToDeviceUnits(6)
        ' Leaves the 30-unit caption at the bottom and a 6-unit inset elsewhere. For example, a
        ' 150x140 thumbnail at 100% gives a picture area of 138x98.
        Dim picArea As Rectangle = New Rectangle(inset, inset, Width - inset * 2, Height - captionHeight - inset * 2)
        If _picture IsNot Nothing AndAlso picArea.Width > 0 AndAlso picArea.Height > 0 Then
            Dim ratio As Double = Math.Min(picArea.Width / _picture.Width, picArea.Height / _picture.Height)
            Dim w As Integer = CInt(_picture.Width * ratio)
            Dim h As Integer = CInt(_picture.Height * ratio)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            g.DrawImage(_picture, New Rectangle(picArea.X + (picArea.Width - w) \ 2,
                                                picArea.Y + (picArea.Height - h) \ 2, w, h))
        End If

        Dim colour As Color = Conditions.GradeColour(Grade)
        Dim captionRect As New RectangleF(cardRect.X, cardRect.Bottom - captionHeight, cardRect.Width, captionHeight)
        ' Flat top edge, then bottom corners using the card's radius, so the colour fills the base
        ' of the card without going past its rounded corners.
        Using path As New Drawing2D.GraphicsPath
            Dim d As Single = radius * 2
            path.AddLine(captionRect.X, captionRect.Y, captionRect.Right, captionRect.Y)
            path.AddArc(captionRect.Right - d, captionRect.Bottom - d, d, d, 0, 90)
            path.AddArc(captionRect.X, captionRect.Bottom - d, d, d, 90, 90)
            path.CloseFigure()
            Using brush As New SolidBrush(colour)
                g.FillPath(brush, path)
            End Using
        End Using

        Dim lum As Integer = (colour.R * 299 + colour.G * 587 + colour.B * 114) \ 1000
        TextRenderer.DrawText(g, Grade.ToString(Globalization.CultureInfo.CurrentCulture) & "  " & Conditions.GradeName(Grade), If(_selected, Theme.StrongFont, Theme.BodyFont), Rectangle.Round(captionRect),
                              If(lum > 150, Color.FromArgb(20, 20, 20), Color.White),
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)

        Using path = Theme.RoundedRect(cardRect, radius)
            ' Selected draws a primary outline 3 units wide; hover draws a muted 1 px outline;
            ' otherwise a 1 px border outline is drawn. It is painted last so it covers the edges
            ' of the caption fill.
            Using pen As New Pen(If(_selected, pal.Primary, If(_hover, pal.Muted, pal.Border)), If(_selected, LogicalToDeviceUnits(3), 1.0F))
                g.DrawPath(pen, path)
            End Using
        End Using
    End Sub

End Class
