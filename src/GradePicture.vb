''' <summary>
''' Presents one grade of a clinical condition in full: the grading picture fills
''' the canvas at high quality, with a caption band below it.
''' Mouse wheel steps between grades, backed up by the keyboard in GradingPage.
''' </summary>
Public Class GradePicture
    Inherits Control

    Private _image As Image
    Private _name As String = ""
    Private _grade As Integer
    ''' <summary>
    ''' Wheel delta not yet turned into a step. It is carried between events so that small deltas
    ''' add up to a full notch of 120.
    ''' </summary>
    Private _wheel As Integer

    ''' <summary>Raised when the mouse wheel asks to step to an adjacent grade.</summary>
    Public Event GradeStep(sender As Object, delta As Integer)

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.Selectable Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        BackColor = Theme.Surface
        TabStop = False
        Cursor = Cursors.Hand
    End Sub

    ''' <summary>Presents the given image for the named condition and grade.</summary>
    Public Sub SetPicture(img As Image, name As String, grade As Integer)
        _image = img
        _name = name
        _grade = grade
        ' The accessible name joins the condition name and the grade text, so both are announced
        ' together.
        AccessibleName = name & ", " & Conditions.GradeText(grade)
        Invalidate()
    End Sub

    Private ReadOnly Property CaptionHeight As Integer
        Get
            ' Height of the caption band, DPI-scaled: 64 at 100% and 96 at 150%. OnPaint reserves
            ' it below the image, and DrawCaption fills it.
            Return LogicalToDeviceUnits(64)
        End Get
    End Property

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        ' Take the focus on hover only while the form already holds it, so the
        ' keyboard — and the mouse wheel — drive the grades.
        If FindForm()?.ContainsFocus Then Focus()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)

        ' Raises one GradeStep for each whole 120 accumulated and keeps the signed remainder. For
        ' example, deltas of 60 and then 60 give one +1 step, a single -240 gives two -1 steps,
        ' and 200 gives one +1 step and leaves 80.
        _wheel += e.Delta
        While Math.Abs(_wheel) >= 120
            Dim delta As Integer = If(_wheel > 0, 1, -1)
            _wheel -= delta * 120
            RaiseEvent GradeStep(Me, delta)
        End While
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim pal As Palette = Theme.Current

        g.Clear(pal.Surface)

        ' Content area above the caption band.
        Dim inset As Integer = LogicalToDeviceUnits(16)
        ' The area is inset on the left, top and right, and its bottom meets the caption band. For
        ' example, a 600x500 control at 100% gives an area of 16,16,568,420.
        Dim area As Rectangle = New Rectangle(inset, inset, Width - inset * 2, Height - CaptionHeight - inset)

        If _image IsNot Nothing AndAlso area.Width > 0 AndAlso area.Height > 0 Then
            ' Uniform scale that fits the image inside the area and keeps its aspect ratio. A
            ' 1000x800 image in 568x420 uses min(0.568, 0.525) = 0.525, which gives 525x420,
            ' centred with 21 px on each side.
            Dim ratio As Double = Math.Min(area.Width / _image.Width, area.Height / _image.Height)
            Dim w As Integer = CInt(_image.Width * ratio)
            Dim h As Integer = CInt(_image.Height * ratio)
            Dim dest As New Rectangle(area.X + (area.Width - w) \ 2, area.Y + (area.Height - h) \ 2, w, h)

            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            g.DrawImage(_image, dest)

            ' Grade accent along the base of the image.
            Using band As New SolidBrush(Conditions.GradeColour(_grade))
                g.FillRectangle(band, dest.X, dest.Bottom, dest.Width, LogicalToDeviceUnits(6))
            End Using
        ElseIf area.Width > 0 Then
            TextRenderer.DrawText(g, Lang.Tr("Picture not available"), Theme.BodyFont, area, pal.Muted,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End If

        DrawCaption(g, New Rectangle(0, Height - CaptionHeight, Width, CaptionHeight))
    End Sub

    Private Sub DrawCaption(g As Graphics, r As Rectangle)
        Dim pal As Palette = Theme.Current
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Using pen As New Pen(pal.Border)
            g.DrawLine(pen, r.X, r.Y, r.Right, r.Y)
        End Using

        ' The badge is a 38-unit circle placed 18 units from the left and centred vertically in
        ' the caption. At 100% it sits 13 px below the top of the band.
        Dim badge As Integer = LogicalToDeviceUnits(38)
        Dim bx As Integer = r.X + LogicalToDeviceUnits(18)
        Dim by As Integer = r.Y + (r.Height - badge) \ 2
        Dim colour As Color = Conditions.GradeColour(_grade)

        Using brush As New SolidBrush(colour)
            g.FillEllipse(brush, bx, by, badge, badge)
        End Using

        ' Weighted brightness on a scale of 0 to 255. Above 150 the number is drawn near-black,
        ' otherwise white. For example, yellow (255,255,0) gives 225 and dark text, while pure red
        ' gives 76 and white text.
        Dim luma As Integer = (colour.R * 299 + colour.G * 587 + colour.B * 114) \ 1000
        TextRenderer.DrawText(g, _grade.ToString(Globalization.CultureInfo.CurrentCulture), Theme.SectionFont,
                              New Rectangle(bx, by, badge, badge),
                              If(luma > 150, Color.FromArgb(20, 20, 20), Color.White),
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)

        Dim tx As Integer = bx + badge + LogicalToDeviceUnits(14)
        ' The name and grade text sit on either side of the caption's midline. The name is
        ' bottom-aligned in a 24-unit box that ends at the midline, and the grade text is in a
        ' 22-unit box starting one unit below it.
        Dim ty As Integer = r.Y + r.Height \ 2
        TextRenderer.DrawText(g, _name, Theme.SectionFont,
                              New Rectangle(tx, ty - LogicalToDeviceUnits(24), r.Right - tx - 8, LogicalToDeviceUnits(24)),
                              pal.Ink, TextFormatFlags.Left Or TextFormatFlags.Bottom Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
        TextRenderer.DrawText(g, Conditions.GradeText(_grade), Theme.BodyFont,
                              New Rectangle(tx, ty + LogicalToDeviceUnits(1), r.Right - tx - 8, LogicalToDeviceUnits(22)),
                              pal.Muted, TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
    End Sub

End Class
