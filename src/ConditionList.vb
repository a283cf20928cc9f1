' Paints each list row itself as a numbered entry, with a rounded highlight behind the hovered or
' selected row and a short accent bar at the left of the selected one. The constructor turns on
' fixed-height owner drawing, and OnHandleCreated sets the DPI-scaled row height. The mouse
' overrides keep _hover up to date, and OnDrawItem reads it for every row. Colours come from
' Theme.Current each time a row is drawn, so they follow the palette in use at paint time.
Imports System.Drawing.Drawing2D

''' <summary>
''' The condition list on the grading page: owner drawn, large, with a numbered
''' entry per condition and an accent bar on the selected item.
''' </summary>
Public Class ConditionList
    Inherits ListBox

    ''' <summary>
    ''' Index of the row under the pointer, or -1 when the pointer is over no row or has left the
    ''' control.
    ''' </summary>
    Private _hover As Integer = -1

    Public Sub New()
        DrawMode = DrawMode.OwnerDrawFixed
        BorderStyle = BorderStyle.None
        IntegralHeight = False
        Font = Theme.BodyFont
        BackColor = Theme.Surface
        ForeColor = Theme.Ink
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' LogicalToDeviceUnits depends on the screen's DPI, so the row height is set once a handle
        ' exists. For example, 40 at 150% becomes 60.
        ItemHeight = LogicalToDeviceUnits(40)
        ' Mono scrolls a list selected before it had a height one row past its selection.
        If SelectedIndex >= 0 Then TopIndex = SelectedIndex
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim index As Integer = IndexFromPoint(e.Location)
        ' Repaints only when the hovered row changes. The whole control is invalidated, so the old
        ' row loses its highlight and the new one gains it.
        If index <> _hover Then
            _hover = index
            Invalidate()
        End If
        Cursor = If(index >= 0, Cursors.Hand, Cursors.Default)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        ' OnMouseMove stops firing once the pointer is gone, so the hover must be cleared here or
        ' the last row would stay highlighted.
        _hover = -1
        Invalidate()
    End Sub

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        If e.Index < 0 OrElse e.Index >= Items.Count Then Return

        Dim g As Graphics = e.Graphics
        Dim pal As Palette = Theme.Current
        Dim b As Rectangle = e.Bounds

        Using fill As New SolidBrush(pal.Surface)
            g.FillRectangle(fill, b)
        End Using
        g.SmoothingMode = SmoothingMode.AntiAlias

        Dim selected As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected

        ' Shrinks the card slightly inside the row so the rounded cards of neighbouring rows don't
        ' touch. For example, bounds 0,40,300,60 give a card at 0.5,41.5 sized 298.5 by 57.
        Dim card As New RectangleF(b.X + 0.5F, b.Y + 1.5F, b.Width - 1.5F, b.Height - 3F)
        If selected OrElse e.Index = _hover Then
            Using path = Theme.RoundedRect(card, LogicalToDeviceUnits(6))
                Using brush As New SolidBrush(If(selected, pal.PrimarySoft, pal.Canvas))
                    g.FillPath(brush, path)
                End Using
            End Using
        End If

        If selected Then
            ' The bar is 16 logical units shorter than the row and centred vertically. At 100% a
            ' 40 px row gives a 24 px bar starting 8 px down.
            Dim barHeight As Integer = b.Height - LogicalToDeviceUnits(16)
            Using bar = Theme.RoundedRect(New RectangleF(b.X + LogicalToDeviceUnits(2), b.Y + (b.Height - barHeight) / 2,
                                                         LogicalToDeviceUnits(3), barHeight), 1.5F)
                Using brush As New SolidBrush(pal.Primary)
                    g.FillPath(brush, bar)
                End Using
            End Using
        End If

        Dim numBounds As New Rectangle(b.X + LogicalToDeviceUnits(10), b.Y,
                                       LogicalToDeviceUnits(26), b.Height)
        TextRenderer.DrawText(g, (e.Index + 1).ToString(Globalization.CultureInfo.CurrentCulture), Theme.SmallFont, numBounds,
                              If(selected, pal.Primary, pal.Muted),
                              TextFormatFlags.Right Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)

        ' Text starts 12 units right of the number column and stops 6 units short of the row's
        ' end. EndEllipsis trims long names, and NoPrefix keeps an ampersand from being read as a
        ' mnemonic.
        Dim tx As Integer = numBounds.Right + LogicalToDeviceUnits(12)
        TextRenderer.DrawText(g, Items(e.Index).ToString(), If(selected, Theme.StrongFont, Font),
                              New Rectangle(tx, b.Y, b.Right - tx - LogicalToDeviceUnits(6), b.Height),
                              If(selected, pal.Primary, pal.Ink), TextFormatFlags.Left Or
                              TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
    End Sub

End Class
