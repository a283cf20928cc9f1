' Builds an information page about the grading scales, plus two custom-painted controls used in
' the app. ScalesInfoPage stacks four cards in a scrolling column inside Content: an introduction
' with a button that opens Program.ReferenceUrl, a grade key built from GradeSwatch controls, a
' two-column list of links to every condition, and usage help. Picking a link or the header Back
' button raises ConditionChosen, so a listener decides what to show next. GradeSwatch paints one
' grade's colour with a readable digit. SchemeTile paints a miniature window in a colour scheme's
' palette and acts as a focusable, clickable choice whose Selected state its owner sets.
Imports System.Drawing.Drawing2D

''' <summary>
''' About-the-scales page: describes the Lanvimex scales
''' and lists the conditions covered.
''' </summary>
Public Class ScalesInfoPage
    Inherits PageBase

    Private Const CardWidth As Integer = 760
    ''' <summary>
    ''' 712 pixels: the card width less 48 for the card's inner padding. Every paragraph wraps at
    ''' this width and each card is built with it, and the two list columns below are 356 each, so
    ''' together they fill it exactly.
    ''' </summary>
    Private Const TextWidth As Integer = CardWidth - 48 ' inside card padding

    ''' <summary>
    ''' Raised with a condition's index in Conditions.All when its link is clicked, or with -1 from
    ''' the Back button, so handlers must treat -1 as going back rather than as an index.
    ''' </summary>
    Public Event ConditionChosen(sender As Object, conditionIndex As Integer)

    Public Sub New()
        Title = Lang.Tr("About the scales")
        Subtitle = Lang.Tr("The Lanvimex scales for contact lens complications")

        Dim back = AddHeaderButton(Lang.Tr("Back to the scales"), ButtonKind.Primary, ChrW(&HE72B))
        AddHandler back.Click, AddressOf OnBack

        ' The scroller fills the page and scrolls, while the stack inside is docked to the top and
        ' sizes itself to its cards, so cards taller than the page are reached by scrolling.
        Dim scroller As New Panel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Theme.Canvas,
            .Padding = New Padding(6, 6, 6, 24)
        }
        Dim stack As New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .BackColor = Theme.Canvas
        }

        Dim intro = Paragraph(Lang.Tr("The LanviMex Scales provide a standard clinical reference for describing the severity of contact lens complications. Professor Daniel Evnerel, international lecturer in the field of the ocular response to contact lens wear and author of over 500 scientific works, developed the unique scales."))
        Dim purpose = Paragraph(Lang.Tr("They provide practitioners with a simple method of grading the ocular condition, against which any future tissue change may be assessed, helping to choose the best course of action. The 16 sets of grading images cover the key anterior ocular complications of contact lens wear."))

        Dim paper = ModernButton.Create(Lang.Tr("Read Professor Evnerel's paper (PDF)"), ButtonKind.Secondary, ChrW(&HE8E5))
        paper.Margin = New Padding(0, 4, 0, 6)
        ' The lambda ignores the click arguments and leaves opening the address to
        ' Program.OpenUrl.
        AddHandler paper.Click, Sub() Program.OpenUrl(Program.ReferenceUrl)
        stack.Controls.Add(MakeCard(Lang.Tr("The Lanvimex scales"), intro, purpose, paper))

        ' the five grades, colour-coded as on the result
        Dim gradeTable As New TableLayoutPanel With {
            .ColumnCount = 2, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .BackColor = Theme.Surface, .Margin = New Padding(0, 0, 0, 8)
        }
        gradeTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        gradeTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        ' One row per grade from 0 to Conditions.MaxGrade, with the swatch in column 0 and the
        ' grade's text in column 1 of the same row, so the table has MaxGrade + 1 rows.
        For g = 0 To Conditions.MaxGrade
            Dim swatch As New GradeSwatch(g) With {.Size = New Size(44, 30), .Margin = New Padding(0, 3, 12, 3)}
            gradeTable.Controls.Add(swatch, 0, g)
            Dim gradeLabel = Theme.MakeLabel(Conditions.GradeText(g), False)
            ' The larger top margin (8 against the swatch's 3) lowers the text toward the middle
            ' of the 30-pixel swatch beside it.
            gradeLabel.Margin = New Padding(0, 8, 0, 3)
            gradeTable.Controls.Add(gradeLabel, 1, g)
        Next
        stack.Controls.Add(MakeCard(Lang.Tr("The five grades"),
            Paragraph(Lang.Tr("Each condition is illustrated in five stages of increasing severity from 0 to 4, with 'traffic light' colour banding from green (normal) to red (severe), providing a simple and convenient aid for the optical professional.")),
            gradeTable))

        ' list of all sixteen scales
        Dim listTable As New TableLayoutPanel With {
            .ColumnCount = 2, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .BackColor = Theme.Surface, .Margin = New Padding(0, 0, 0, 8)
        }
        listTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 356))
        listTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 356))
        ' Half the count, rounded up, fills the first column first. With 16 conditions perColumn
        ' is 8, so index 9 goes to column 1, row 1; with an odd count such as 5, the first column
        ' takes 3 and the second takes 2.
        Dim perColumn = (Conditions.All.Count + 1) \ 2
        For i = 0 To Conditions.All.Count - 1
            ' Copying the loop variable gives each click handler its own value, because the lambda
            ' below captures index rather than i.
            Dim index = i
            Dim link As New LinkLabel With {
                .Text = $"{index + 1}.  {Conditions.All(index).Name}",
                .AutoSize = True, .Font = Theme.BodyFont, .LinkBehavior = LinkBehavior.HoverUnderline,
                .Margin = New Padding(0, 3, 12, 3)
            }
            AddHandler link.LinkClicked, Sub() RaiseEvent ConditionChosen(Me, index)
            ' The column is index \ perColumn and the row is index Mod perColumn, so the numbering
            ' runs down the left column and continues down the right.
            listTable.Controls.Add(link, index \ perColumn, index Mod perColumn)
        Next
        stack.Controls.Add(MakeCard(Lang.Tr("The 16 scales"),
            Paragraph(Lang.Tr("Click a scale to open it.")), listTable))

        Dim help = Paragraph(Lang.Tr("Choose a scale in the list on the left and a grade in the row of pictures under the large picture. On the keyboard, Up and Down choose the scale and Left and Right (or 0 to 4) the grade; the mouse wheel over the picture also changes the grade.") &
            System.Environment.NewLine & System.Environment.NewLine &
            Lang.Tr("Full screen (F11, or double-click the picture) shows the picture as large as possible, to show a patient."))
        stack.Controls.Add(MakeCard(Lang.Tr("Using the program"), help))

        scroller.Controls.Add(stack)
        Content.Controls.Add(scroller)
    End Sub

    ''' <summary>
    ''' Builds a body paragraph whose MaximumSize caps the width at TextWidth; the zero height means
    ''' no height limit, so long text grows downward instead of past the card.
    ''' </summary>
    Private Shared Function Paragraph(text As String) As System.Windows.Forms.Label
        Dim label = Theme.MakeLabel(text, False)
        label.MaximumSize = New Size(TextWidth, 0)
        label.Margin = New Padding(0, 0, 0, 10)
        Return label
    End Function

    ''' <summary>
    ''' Puts a caption in the accent colour and then the given controls, in the order passed, into a
    ''' SettingsCard sized by TextWidth, so the caption is always the card's first child.
    ''' </summary>
    Private Shared Function MakeCard(title As String, ParamArray items As Control()) As Control
        Dim card As New SettingsCard(TextWidth)
        Dim caption = Theme.MakeSectionLabel(title)
        caption.Margin = New Padding(0, 0, 0, 10)
        caption.ForeColor = Brand.Accent()
        card.Controls.Add(caption)
        For Each item As Control In items
            card.Controls.Add(item)
        Next
        Return card
    End Function

    ''' <summary>
    ''' Back reuses ConditionChosen with -1 instead of raising a separate event.
    ''' </summary>
    Private Sub OnBack(sender As Object, e As EventArgs)
        RaiseEvent ConditionChosen(Me, -1)
    End Sub

End Class

''' <summary>A small colour sample for one grade, in the traffic-light colouring.</summary>
Public Class GradeSwatch
    Inherits Control

    Private _Grade As Integer
    Public ReadOnly Property Grade As Integer
        Get
            Return _Grade
        End Get
    End Property

    Public Sub New(grade As Integer)
        _Grade = grade
        ' User painting with double buffering avoids flicker, and ResizeRedraw repaints the whole
        ' swatch when its size changes, since the shape is scaled to the control.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        ' Not selectable, so the swatch never takes focus when tabbing through the page.
        SetStyle(ControlStyles.Selectable, False)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ' Clearing to the colour behind the control first paints the corners that lie outside the
        ' rounded shape.
        g.Clear(Theme.BackgroundBehind(Me))
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim colour = Conditions.GradeColour(Grade)
        ' The half-pixel inset and the 1.5 shrink keep the anti-aliased edge inside the control's
        ' bounds; the corner radius is 6 logical units, scaled for the DPI.
        Using path = Theme.RoundedRect(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F), LogicalToDeviceUnits(6))
            Using brush As New SolidBrush(colour)
                g.FillPath(brush, path)
            End Using
        End Using

        ' Contrast-pick the digit colour against the swatch behind it so the
        ' grade remains legible.
        Dim luminance As Integer = (colour.R * 299 + colour.G * 587 + colour.B * 114) \ 1000
        ' With the integer weights above, pure red (255,0,0) gives 76245 \ 1000 = 76, so the digit
        ' is white; yellow (255,255,0) gives 225, which is above 150, so the digit is near-black.
        Dim textColour = If(luminance > 150, Color.FromArgb(20, 20, 20), Color.White)
        TextRenderer.DrawText(g, Grade.ToString(System.Globalization.CultureInfo.CurrentCulture),
                              Theme.StrongFont, ClientRectangle, textColour,
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub

End Class

''' <summary>A clickable preview card for one colour scheme: a miniature window drawn in
''' that scheme (header strip, a sidebar, a raised card and an accent bar), so the
''' card reads as a picture of the scheme rather than a swatch.</summary>
Public NotInheritable Class SchemeTile
    Inherits Control

    Private _Scheme As ColourScheme
    Public ReadOnly Property Scheme As ColourScheme
        Get
            Return _Scheme
        End Get
    End Property
    Private ReadOnly _name As String
    Private _selected As Boolean
    Private _hover As Boolean

    ''' <summary>
    ''' Maps Dark and Blue to their translated names; any other value, Light included, falls through
    ''' to Light.
    ''' </summary>
    Public Shared Function SchemeName(s As ColourScheme) As String
        Select Case s
            Case ColourScheme.Dark : Return Lang.Tr("Dark")
            Case ColourScheme.Blue : Return Lang.Tr("Blue")
            Case Else : Return Lang.Tr("Light")
        End Select
    End Function

    Public Sub New(scheme As ColourScheme, name As String)
        _Scheme = scheme
        _name = name
        ' Unlike GradeSwatch, this control is Selectable with TabStop, so keyboard users can tab
        ' to it, and the RadioButton role tells accessibility tools it is one choice among
        ' several.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or
                 ControlStyles.Selectable, True)
        Size = New Size(176, 150)
        Cursor = Cursors.Hand
        TabStop = True
        Font = Theme.StrongFont
        AccessibleName = name
        AccessibleRole = AccessibleRole.RadioButton
    End Sub

    ''' <summary>
    ''' Clicking the tile only raises Click and never changes this value, so the owner must set
    ''' Selected on the chosen tile and clear it on the others. Setting it repaints the border and
    ''' the check mark.
    ''' </summary>
    Public Property Selected As Boolean
        Get
            Return _selected
        End Get
        Set
            _selected = Value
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

    ''' <summary>
    ''' Focus changes repaint the tile so the focus rectangle at the bottom appears or disappears.
    ''' </summary>
    Protected Overrides Sub OnGotFocus(e As EventArgs)
        Invalidate() : MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        Invalidate() : MyBase.OnLostFocus(e)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Space activates the tile like a mouse click by raising Click; no other key does.
        If e.KeyCode = Keys.Space Then OnClick(EventArgs.Empty)
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(Theme.BackgroundBehind(Me))
        g.SmoothingMode = SmoothingMode.AntiAlias

        Dim preview = Theme.PaletteFor(Scheme)
        ' The name strip is 30 logical units high, scaled for DPI. At 96 DPI with the default 176
        ' by 150 size, the preview rectangle is 172 by 116.
        Dim labelHeight = LogicalToDeviceUnits(30)
        Dim card = New RectangleF(1.5F, 1.5F, Width - 4, Height - labelHeight - 4)
        ' Selected outranks hover, which outranks the plain border colour.
        Dim border = If(_selected, Theme.Primary, If(_hover, Theme.Muted, Theme.Border))

        ' Draw the mini window so it is clipped to the card's own rounded corners.
        Using outline = Theme.RoundedRect(card, LogicalToDeviceUnits(8))
            Using back As New SolidBrush(preview.Canvas)
                g.FillPath(back, outline)
            End Using
            ' Clipping to the rounded outline trims the square header, sidebar and card fills at
            ' the rounded corners; the clip must be reset before the frame is drawn.
            g.SetClip(outline)

            Dim whole = Rectangle.Round(card)
            ' Header strip at the top: the scheme's header colour with a mock title pill.
            Dim headerHeight = CInt(whole.Height * 0.2)
            Using header As New SolidBrush(preview.HeaderBack)
                g.FillRectangle(header, whole.X, whole.Y, whole.Width, headerHeight)
            End Using
            Using pill As New SolidBrush(preview.HeaderFore)
                g.FillRectangle(pill, whole.X + 10, whole.Y + headerHeight \ 2 - 2, CInt(whole.Width * 0.35), 4)
            End Using

            ' A sidebar, then beside it a raised card: its body in the surface colour with
            ' a border, a line of ink and two of muted text, with one accent bar standing
            ' for the primary control.
            Dim sidebarWidth = CInt(whole.Width * 0.4)
            ' The sidebar takes 40 percent of the width below the header and runs to the bottom;
            ' at the default size that is 69 of 172 pixels.
            Dim sidebar = New Rectangle(whole.X, whole.Y + headerHeight, sidebarWidth, whole.Height - headerHeight)
            Using pane As New SolidBrush(preview.Surface)
                g.FillRectangle(pane, sidebar)
            End Using
            Using divider As New Pen(preview.Border)
                g.DrawLine(divider, sidebar.Right, sidebar.Top, sidebar.Right, sidebar.Bottom)
            End Using
            For row = 0 To 3
                ' Rows sit 14 pixels apart, starting 10 below the header. Each line is 8 percent
                ' shorter than the one above, going from 70 to 46 percent of the sidebar width,
                ' and only the first uses the ink colour.
                Dim y = sidebar.Y + 10 + row * 14
                ' A selection strip behind the second item, as in the app's sidebar.
                If row = 1 Then
                    Using softly As New SolidBrush(preview.PrimarySoft)
                        ' The strip starts 4 pixels above the line and is 12 high, so the second
                        ' line sits inside it.
                        g.FillRectangle(softly, sidebar.X + 4, y - 4, sidebar.Width - 8, 12)
                    End Using
                End If
                Using ink As New SolidBrush(If(row = 0, preview.Ink, preview.Muted))
                    g.FillRectangle(ink, sidebar.X + 8, y, CInt(sidebar.Width * (0.7 - row * 0.08)), 3)
                End Using
            Next

            ' The raised card fills the space to the right of the sidebar with a 10-pixel gap on
            ' every side.
            Dim cardRect = New Rectangle(sidebar.Right + 10, whole.Y + headerHeight + 10,
                                         whole.Right - sidebar.Right - 20, whole.Height - headerHeight - 20)
            Using body As New SolidBrush(preview.Surface), edge As New Pen(preview.Border)
                g.FillRectangle(body, cardRect)
                g.DrawRectangle(edge, cardRect)
            End Using
            Using ink As New SolidBrush(preview.Ink)
                g.FillRectangle(ink, cardRect.X + 8, cardRect.Y + 9, CInt(cardRect.Width * 0.6), 4)
            End Using
            Using muted As New SolidBrush(preview.Muted)
                g.FillRectangle(muted, cardRect.X + 8, cardRect.Y + 20, CInt(cardRect.Width * 0.75), 3)
                g.FillRectangle(muted, cardRect.X + 8, cardRect.Y + 28, CInt(cardRect.Width * 0.5), 3)
            End Using
            Using accent As New SolidBrush(preview.Primary)
                ' The accent bar sits 20 pixels above the card's bottom edge and spans half its
                ' width.
                Using button = Theme.RoundedRect(New RectangleF(cardRect.X + 8, cardRect.Bottom - 20, cardRect.Width * 0.5F, 12), 4.0F)
                    g.FillPath(accent, button)
                End Using
            End Using

            ' Resetting the clip before the frame lets the 3-pixel selected border draw fully over
            ' the rounded edge instead of being partly clipped away.
            g.ResetClip()
            Using frame As New Pen(border, If(_selected, 3.0F, 1.0F))
                g.DrawPath(frame, outline)
            End Using
        End Using

        ' The scheme name under the preview, with a check mark when it is in use.
        Dim labelBack As New Rectangle(0, Height - labelHeight, Width, labelHeight)
        If _selected AndAlso Theme.IconFont IsNot Nothing Then
            ' Show the check-mark glyph when the icon font is available; otherwise
            ' the name alone.
            Dim checkSize = TextRenderer.MeasureText(g, Icons.Check & " ", Theme.IconFont)
            Dim nameSize = TextRenderer.MeasureText(g, _name, Font)
            ' Centres the check and the name together as one run; the check's measured width
            ' includes a trailing space, which becomes the gap before the name.
            Dim startX = (Width - checkSize.Width - nameSize.Width) \ 2
            TextRenderer.DrawText(g, Icons.Check, Theme.IconFont, New Rectangle(startX, labelBack.Y, checkSize.Width, labelHeight), Theme.Primary, TextFormatFlags.VerticalCenter)
            TextRenderer.DrawText(g, _name, Font, New Rectangle(startX + checkSize.Width, labelBack.Y, nameSize.Width + 4, labelHeight), Theme.Ink, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
        Else
            TextRenderer.DrawText(g, _name, Font, labelBack, Theme.Ink, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End If

        ' The focus rectangle surrounds only the name strip, and ShowFocusCues limits it to when
        ' keyboard cues are being shown.
        If Focused AndAlso ShowFocusCues Then
            ControlPaint.DrawFocusRectangle(g, New Rectangle(2, Height - labelHeight + 2, Width - 4, labelHeight - 4))
        End If
    End Sub

End Class
