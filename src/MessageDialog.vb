''' <summary>The program's own message box: a DialogBase window in the current scheme and language,
''' with the icon's glyph beside the text and the buttons that MessageBoxButtons names.</summary>
Public NotInheritable Class MessageDialog
   Inherits DialogBase

   Public Overloads Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons,
                                         icon As MessageBoxIcon) As DialogResult
      ' Without an owner, ShowDialog takes the currently active window as owner, and the first
      ' button is the default.
      Return Show(Nothing, text, caption, buttons, icon, MessageBoxDefaultButton.Button1)
   End Function

   Public Overloads Shared Function Show(owner As IWin32Window, text As String, caption As String,
                                         buttons As MessageBoxButtons, icon As MessageBoxIcon,
                                         defaultButton As MessageBoxDefaultButton) As DialogResult
      ' Using disposes the dialog once ShowDialog has returned its result, because closing a modal
      ' form does not dispose it.
      Using dialog As New MessageDialog(text, caption, buttons, icon, defaultButton)
         Return dialog.ShowDialog(owner)
      End Using
   End Function

   Private Sub New(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon,
                   defaultButton As MessageBoxDefaultButton)
      SetTitle(caption)
      Dim message As New Label With {.Text = text, .AutoSize = True, .MaximumSize = New Size(400, 0),
                                     .Font = Theme.BodyFont, .ForeColor = Theme.Ink, .Margin = New Padding(0, 4, 0, 0)}
      Dim row As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Dock = DockStyle.Top}
      ' Error, Warning, Information and Question also cover the enum's aliases (Hand and Stop,
      ' Exclamation, Asterisk), since they share values. None gets no symbol, so the row then
      ' holds only the message.
      Dim symbol = IconSymbol(icon)
      If symbol IsNot Nothing Then row.Controls.Add(symbol)
      row.Controls.Add(message)
      Body.Controls.Add(row)

      ' The results in reading order; the footer flows right to left, so they are added last first.
      Dim results As DialogResult()
      Select Case buttons
         Case MessageBoxButtons.OKCancel : results = {DialogResult.OK, DialogResult.Cancel}
         Case MessageBoxButtons.YesNo : results = {DialogResult.Yes, DialogResult.No}
         Case MessageBoxButtons.YesNoCancel : results = {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
         Case MessageBoxButtons.RetryCancel : results = {DialogResult.Retry, DialogResult.Cancel}
         Case MessageBoxButtons.AbortRetryIgnore : results = {DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}
         ' Case Else covers OK and any value not listed above, giving a single OK button.
         Case Else : results = {DialogResult.OK}
      End Select
      ' Button2 and Button3 map to indexes 1 and 2, and anything else maps to 0. The index is
      ' clamped to the last button: YesNo with Button3 gives min(1, 2) = 1, so No is the default.
      Dim chosen = Math.Min(results.Length - 1, If(defaultButton = MessageBoxDefaultButton.Button3, 2,
                                                   If(defaultButton = MessageBoxDefaultButton.Button2, 1, 0)))
      ' Walking backwards visits Cancel before No, so for YesNoCancel the No test finds
      ' CancelButton already set. AbortRetryIgnore has neither Cancel nor No and more than one
      ' button, so this loop assigns it no Escape button.
      For index = results.Length - 1 To 0 Step -1
         Dim button = AddFooterButton(ResultText(results(index)),
                                      If(index = chosen, ButtonKind.Primary, ButtonKind.Secondary))
         button.DialogResult = results(index)
         If index = chosen Then AcceptButton = button
         ' Escape answers Cancel or No where there is one, else the only button.
         If results(index) = DialogResult.Cancel OrElse (results(index) = DialogResult.No AndAlso CancelButton Is Nothing) OrElse
            results.Length = 1 Then CancelButton = button
      Next
      ' Focus starts on the default button, so the Enter key and the focused button agree.
      ' AcceptButton is typed as IButtonControl, hence the cast.
      ActiveControl = DirectCast(AcceptButton, Control)
      ' The width is the message row plus the body padding, but never under 440. The height stacks
      ' the header, the row, the body padding and the footer, with 8 px spare.
      ClientSize = New Size(Math.Max(440, row.PreferredSize.Width + Body.Padding.Horizontal),
                            Header.Height + row.PreferredSize.Height + Body.Padding.Vertical + Footer.Height + 8)
   End Sub

   Private Shared Function ResultText(result As DialogResult) As String
      Select Case result
         Case DialogResult.Cancel : Return Tr("Cancel")
         Case DialogResult.Yes : Return Tr("Yes")
         Case DialogResult.No : Return Tr("No")
         Case DialogResult.Retry : Return Tr("Retry")
         Case DialogResult.Abort : Return Tr("Abort")
         Case DialogResult.Ignore : Return Tr("Ignore")
         ' Any other result, OK included, is labelled OK.
         Case Else : Return Tr("OK")
      End Select
   End Function

   ''' <summary>The icon as a coloured glyph (a plain sign without the icon font); none for None.</summary>
   Private Shared Function IconSymbol(icon As MessageBoxIcon) As Label
      ' Each case sets the icon-font glyph, its plain fallback sign and a colour; errors and
      ' warnings borrow grade colours 4 and 3.
      Dim glyph As String, sign As String, colour As Color
      Select Case icon
         Case MessageBoxIcon.Error : glyph = ChrW(&HEA39) : sign = "×" : colour = Conditions.GradeColour(4)
         Case MessageBoxIcon.Warning : glyph = ChrW(&HE7BA) : sign = "!" : colour = Conditions.GradeColour(3)
         Case MessageBoxIcon.Question : glyph = ChrW(&HE9CE) : sign = "?" : colour = Theme.Primary
         Case MessageBoxIcon.Information : glyph = ChrW(&HE946) : sign = "i" : colour = Theme.Primary
         Case Else : Return Nothing
      End Select
      ' The 22 pt font is built from the icon font's family; without the icon font, the sign is
      ' drawn in the title font instead.
      Return New Label With {.AutoSize = True, .ForeColor = colour, .Margin = New Padding(0, 0, 14, 0),
                             .Text = If(Theme.IconFont Is Nothing, sign, glyph),
                             .Font = If(Theme.IconFont Is Nothing, Theme.TitleFont, New Font(Theme.IconFont.FontFamily, 22.0F))}
   End Function
End Class
