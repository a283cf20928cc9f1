' Shows one grading result across a whole screen: the picture for the page's current condition and
' grade, centred above a band in the grade colour that carries the caption. Keys and the scroll
' wheel never draw anything themselves. They only call SetSelection on the shared GradingPage,
' whose SelectionChanged event makes the form repaint. The handler is attached in the constructor
' and removed when the form closes, and Escape, Enter, F11 or any click closes it.
Option Explicit On
Option Strict On
Option Infer On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>Full-screen presentation of a grading result on a chosen screen. The keyboard and the
''' scroll wheel change the displayed grade and condition; the window is closed with Escape or a
''' click. Inherits none of DialogBase, as it must be a bare full screen.</summary>
Public NotInheritable Class FullScreenForm
    Inherits Form

    Private ReadOnly _page As GradingPage
    ''' <summary>
    ''' Holds scroll-wheel delta not yet turned into grade steps; it is kept between events so that
    ''' small deltas add up.
    ''' </summary>
    Private _wheel As Integer

    Public Sub New(page As GradingPage, onScreen As Screen)
        _page = page
        ' Double-buffered user painting avoids flicker, and ResizeRedraw repaints the whole
        ' picture when the size changes.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
            ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ' The form is borderless with manual placement, so the bounds of the chosen screen, not
        ' the owner, decide what it covers.
        Bounds = onScreen.Bounds
        BackColor = Color.Black
        ShowInTaskbar = False
        KeyPreview = True
        Text = Program.ProductTitle
        Icon = Program.AppIcon
        Cursor = Cursors.Hand
        AddHandler _page.SelectionChanged, AddressOf PageChanged
    End Sub

    Private Sub PageChanged(sender As Object, e As EventArgs)
        Invalidate()
    End Sub

    ''' <summary>Keyboard: left/right, space or the number keys change the grade, up/down the condition, Escape closes.</summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Keys are caught here before any KeyDown handling, and returning True consumes them. The
        ' new condition or grade is passed without range checks, so Up on the first condition
        ' passes -1 to SetSelection.
        Dim condition = _page.ConditionIndex
        Dim grade = _page.Grade
        Select Case keyData
            Case Keys.Escape, Keys.Enter, Keys.F11
                Close()
                Return True
            Case Keys.Up
                _page.SetSelection(condition - 1, grade, False)
                Return True
            Case Keys.Down
                _page.SetSelection(condition + 1, grade, False)
                Return True
            Case Keys.Left
                _page.SetSelection(condition, grade - 1, False)
                Return True
            Case Keys.Right, Keys.Space
                _page.SetSelection(condition, grade + 1, False)
                Return True
            Case Keys.D0, Keys.NumPad0
                _page.SetSelection(condition, 0, False)
                Return True
            Case Keys.D1, Keys.NumPad1
                _page.SetSelection(condition, 1, False)
                Return True
            Case Keys.D2, Keys.NumPad2
                _page.SetSelection(condition, 2, False)
                Return True
            Case Keys.D3, Keys.NumPad3
                _page.SetSelection(condition, 3, False)
                Return True
            Case Keys.D4, Keys.NumPad4
                _page.SetSelection(condition, 4, False)
                Return True
            Case Keys.Home
                _page.SetSelection(condition, 0, False)
                Return True
            Case Keys.End
                _page.SetSelection(condition, Conditions.MaxGrade, False)
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>Scroll wheel up/down = next/previous grade; several at once for fast scroll wheels.</summary>
    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        _wheel += e.Delta
        ' One notch is 120. A delta of 360 gives three grade steps, and two deltas of 60 give one
        ' step on the second event, with any remainder kept in _wheel.
        While Math.Abs(_wheel) >= 120
            Dim step_ = If(_wheel > 0, 1, -1)
            _wheel -= step_ * 120
            _page.SetSelection(_page.ConditionIndex, _page.Grade + step_, False)
        End While
    End Sub

    ''' <summary>A click anywhere closes the presentation, like a slide show.</summary>
    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        Close()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(Color.Black)

        Dim grade = _page.Grade
        Dim condition = _page.Condition

        ' The picture is scaled to the area above the caption band and centred; a band of the
        ' grade colour spans the bottom for the caption.
        Dim image As Image = Conditions.Picture(condition, grade)
        ' Pixel sizes are written for 96 DPI; at 144 DPI the band is 126 pixels and the margin 36.
        Dim scale = DeviceDpi / 96.0F
        Dim bandHeight = CInt(84 * scale)
        Dim margin = CInt(24 * scale)
        Dim area = New Rectangle(margin, margin, Width - margin * 2, Height - bandHeight - margin * 2)
        If image IsNot Nothing AndAlso area.Width > 0 AndAlso area.Height > 0 Then
            ' The smaller ratio fits the whole picture. On a 1920x1080 screen at 96 DPI the area
            ' is 1872x948, so a 1000x500 picture scales by 1.872 to 1872x936 and is placed 6
            ' pixels down to centre it.
            Dim f = Math.Min(area.Width / CDbl(image.Width), area.Height / CDbl(image.Height))
            Dim w = CInt(image.Width * f)
            Dim h = CInt(image.Height * f)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.DrawImage(image, New Rectangle(area.X + (area.Width - w) \ 2, area.Y + (area.Height - h) \ 2, w, h))
        End If

        Dim colour = Conditions.GradeColour(grade)
        Dim band = New Rectangle(0, Height - bandHeight, Width, bandHeight)
        Using brush = New SolidBrush(colour)
            g.FillRectangle(brush, band)
        End Using

        ' The weighted brightness of the band colour picks the caption colour: yellow 255,255,0
        ' gives 225 and dark text, while red 255,0,0 gives 76 and white text.
        Dim luminance = (colour.R * 299 + colour.G * 587 + colour.B * 114) \ 1000
        Using font = New Font("Segoe UI Semibold", 22.0F)
            TextRenderer.DrawText(g, Conditions.Caption(condition, grade), font, band,
                If(luminance > 150, Color.FromArgb(20, 20, 20), Color.White),
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
        End Using

        ' Inconspicuous key hints at the upper right edge.
        Using font = New Font("Segoe UI", 9.0F)
            TextRenderer.DrawText(g, Lang.Tr("Esc to close  ·  ← → grade  ·  ↑ ↓ scale"), font,
                New Rectangle(0, 0, Width - margin, margin + CInt(8 * scale)), Color.FromArgb(120, 120, 120),
                TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
        End Using
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Detaching the handler stops the page from keeping this closed form alive and from
        ' invalidating it after disposal.
        RemoveHandler _page.SelectionChanged, AddressOf PageChanged
        MyBase.OnFormClosed(e)
    End Sub
End Class
