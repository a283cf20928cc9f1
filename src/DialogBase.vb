' Gives the application's dialogs one frame: a header docked at the top with a title and an
' optional subtitle, a scrolling body filling the middle, and a footer band for buttons at the
' bottom. A subclass constructor runs after this one, so it calls SetTitle, fills Body and adds
' buttons through AddFooterButton; NewGrid and Stack help lay out that content.
Option Explicit On
Option Strict On
Option Infer On

Imports System.Drawing
Imports System.Windows.Forms

''' <summary>Shared base for the application's own dialogs: a wide, spacious, modern window with
''' a heading (title + subtitle) above the content area, set body and a footer band for buttons.</summary>
Public Class DialogBase
    Inherits Form

    Protected ReadOnly Header As New Panel()
    Protected ReadOnly Body As New Panel()
    Protected ReadOnly Footer As New FlowLayoutPanel()

    Protected ReadOnly TitleLabel As New Label()
    Protected ReadOnly SubtitleLabel As New Label()

    Public Sub New()
        ' Layout is held while the frame is built and resumed at the end without forcing a layout
        ' pass.
        SuspendLayout()
        ' Sizes here are written for 96 DPI; with Dpi scaling, a 144 DPI screen makes the 76-pixel
        ' header 114 pixels tall.
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        Font = Theme.BodyFont
        BackColor = Theme.Surface
        ForeColor = Theme.Ink
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        KeyPreview = True
        Icon = Program.AppIcon

        ' Header: large title, muted supplementary label, brought close together.
        Header.Dock = DockStyle.Top
        Header.Height = 76
        Header.Padding = New Padding(28, 20, 28, 0)
        Header.BackColor = Theme.Surface

        TitleLabel.AutoSize = True
        TitleLabel.Font = Theme.TitleFont
        TitleLabel.ForeColor = Theme.Ink
        TitleLabel.Location = New Point(26, 16)

        SubtitleLabel.AutoSize = True
        SubtitleLabel.Font = Theme.SmallFont
        SubtitleLabel.ForeColor = Theme.Muted
        SubtitleLabel.Location = New Point(28, 48)

        Header.Controls.Add(TitleLabel)
        Header.Controls.Add(SubtitleLabel)

        ' Footer: separated from the content area with a thin gridline, the buttons at the right.
        Footer.Dock = DockStyle.Bottom
        Footer.Height = 68
        ' Right-to-left flow puts the first button added at the right edge and each later one to
        ' its left.
        Footer.FlowDirection = FlowDirection.RightToLeft
        Footer.Padding = New Padding(28, 16, 20, 16)
        Footer.BackColor = Theme.SurfaceAlt
        ' A one-pixel line across the footer's top edge separates it from the body.
        AddHandler Footer.Paint, Sub(s, e)
            Using pen = New Pen(Theme.Border)
                e.Graphics.DrawLine(pen, 0, 0, Footer.Width, 0)
            End Using
        End Sub

        ' Content area.
        Body.Dock = DockStyle.Fill
        Body.Padding = New Padding(28, 4, 28, 16)
        Body.AutoScroll = True
        Body.BackColor = Theme.Surface

        ' Docking order matters: the Fill body is added first, so it stays in front and takes only
        ' the space left after the header and footer, which are added after it, have docked.
        Controls.Add(Body)
        Controls.Add(Footer)
        Controls.Add(Header)

        ResumeLayout(False)
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Theme.ApplyTitleBar(Me)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' Controls are styled before MyBase.OnLoad raises Load, so Load handlers already see them
        ' styled.
        SplashForm.CloseNow()
        Theme.StyleStandardControls(Me)
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' An empty subtitle hides its label and shrinks the header from 76 to 64 pixels.
    ''' </summary>
    Protected Sub SetTitle(title As String, Optional subtitle As String = "")
        Text = title
        TitleLabel.Text = title
        SubtitleLabel.Text = subtitle
        SubtitleLabel.Visible = (subtitle <> "")
        If subtitle = "" Then Header.Height = 64
    End Sub

    ''' <summary>Docks the application logo into the right side of the heading (only really used for the About dialog).</summary>
    Protected Sub AddHeaderLogo()
        Dim logo = New LogoBox() With {
            .Dock = DockStyle.Right, .Width = 150, .Alignment = HorizontalAlignment.Right,
            .Padding = New Padding(0, 0, 0, 14)
        }
        Header.Controls.Add(logo)
    End Sub

    Protected Function AddFooterButton(text As String, kind As ButtonKind, Optional icon As String = "") As ModernButton
        Dim button = ModernButton.Create(text, kind, icon)
        button.Margin = New Padding(8, 0, 0, 0)
        Footer.Controls.Add(button)
        Return button
    End Function

    ''' <summary>A table panel with the given number of equal-width columns.</summary>
    Protected Shared Function NewGrid(columns As Integer) As TableLayoutPanel
        Dim grid = New TableLayoutPanel() With {
            .ColumnCount = columns,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Top,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        ' The columns get equal percentages: with 3 columns each gets 100/3, about 33.3 percent.
        For i = 0 To columns - 1
            grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F / columns))
        Next
        Return grid
    End Function

    ''' <summary>Creates a label-over-field building block for the modern form layout.</summary>
    Protected Shared Function Stack(label As Control, field As Control) As Panel
        ' There is one column, with the label in row 0 and the field in row 1. The field is docked
        ' to the top so it stretches to the column width, and the right margin of 16 spaces stacks
        ' that are set side by side in a grid.
        Dim wrap = New TableLayoutPanel() With {
            .ColumnCount = 1,
            .RowCount = 2,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 16, 0)
        }
        wrap.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        field.Dock = DockStyle.Top
        wrap.Controls.Add(label, 0, 0)
        wrap.Controls.Add(field, 0, 1)
        Return wrap
    End Function
End Class
