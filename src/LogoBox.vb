' Paints the application logo scaled to fit inside the control's padding, keeping its aspect
' ratio. It is centred vertically and placed horizontally by Alignment. The image is chosen on
' every paint from the current palette, using the dark artwork when the palette is dark, so a
' palette switch appears at the next repaint. With no image, or no room inside the padding, only
' the base painting happens.
Imports System.ComponentModel

''' <summary>
''' Draws the application logo, auto-fit to its bounds with quality scaling, using
''' the brand palette's own logo-for-dark artwork when the palette is dark.
''' </summary>
Public Class LogoBox
    Inherits Control

    Private _alignment As HorizontalAlignment = HorizontalAlignment.Left

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
        ' With SupportsTransparentBackColor set, a transparent back colour lets the parent's
        ' background show around the logo.
        BackColor = Color.Transparent
    End Sub

    ''' <summary>Where the logo is placed when the area is wider than the logo.</summary>
    <DefaultValue(HorizontalAlignment.Left)>
    Public Property Alignment As HorizontalAlignment
        Get
            Return _alignment
        End Get
        Set(value As HorizontalAlignment)
            _alignment = value
            Invalidate()
        End Set
    End Property

    ''' <inheritdoc />
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim img As Image = If(Theme.Current.IsDark, Program.LogoImageForDark, Program.LogoImage)
        If img Is Nothing Then Return

        Dim area As New Rectangle(Padding.Left, Padding.Top,
                                  ClientSize.Width - Padding.Horizontal, ClientSize.Height - Padding.Vertical)
        If area.Width <= 0 OrElse area.Height <= 0 Then Return

        ' For example, a 400x100 logo in a 300x60 area scales by min(0.75, 0.6) = 0.6 to 240x60.
        ' Left places it at area.X, Center 30 units in, and Right at area.Right - 240.
        Dim ratio As Double = Math.Min(area.Width / img.Width, area.Height / img.Height)
        Dim w As Integer = CInt(img.Width * ratio)
        Dim h As Integer = CInt(img.Height * ratio)

        Dim x As Integer = area.X
        If _alignment = HorizontalAlignment.Center Then x = area.X + (area.Width - w) \ 2
        If _alignment = HorizontalAlignment.Right Then x = area.Right - w
        Dim y As Integer = area.Y + (area.Height - h) \ 2

        Dim g As Graphics = e.Graphics
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.DrawImage(img, New Rectangle(x, y, w, h))
    End Sub

End Class
