''' <summary>The About window: the logo, the product title, the version and the website.</summary>
Public NotInheritable Class AboutForm
   Inherits DialogBase

   Public Sub New()
      ' The version is the subtitle, filled into the translated pattern's {0}.
      SetTitle(Program.ProductTitle, Tr("Version {0}", UpdateService.CurrentVersionText))
      AddHeaderLogo()
      ClientSize = New Size(560, 290)

      Dim stack As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .FlowDirection = FlowDirection.TopDown,
                                             .WrapContents = False, .Padding = New Padding(0, 12, 0, 0)}
      ' A maximum width of 500 with height 0 lets the auto-sized label wrap onto as many lines as
      ' it needs instead of widening the window.
      Dim about = Theme.MakeLabel(Tr("Grading scales for contact lens complications: 16 conditions, each in five grades from normal to severe."), False)
      about.MaximumSize = New Size(500, 0)
      about.Margin = New Padding(0, 0, 0, 14)
      Dim site As New LinkLabel With {.Text = Program.Website, .AutoSize = True, .Font = Theme.BodyFont,
                                      .LinkBehavior = LinkBehavior.HoverUnderline, .Margin = New Padding(0, 0, 0, 14)}
      ' The link opens the same Program.Website string it displays.
      AddHandler site.LinkClicked, Sub() Program.OpenUrl(Program.Website)
      Dim copyright = Theme.MakeLabel("© Minerex Software Solutions", True)
      stack.Controls.AddRange({about, site, copyright})
      Body.Controls.Add(stack)

      Dim close = AddFooterButton(Tr("Close"), ButtonKind.Primary)
      ' Close is also the Escape key.
      close.DialogResult = DialogResult.Cancel
      CancelButton = close
   End Sub
End Class
