''' <summary>
''' The start-up screen: the logo, the product title and the version, shown before the settings
''' load and closed once the main window is on screen, or as soon as a dialog opens first.
''' </summary>
Public NotInheritable Class SplashForm
   Inherits Form

   Private Shared _splash As SplashForm

   ''' <summary>Shows the splash screen and paints it at once, its logo, title and version too:
   ''' no message loop runs yet, so the pending paint messages are run here.</summary>
   Public Shared Sub ShowNow()
      If _splash IsNot Nothing Then Return
      _splash = New SplashForm()
      _splash.Show()
      _splash.Refresh()
      Application.DoEvents()
   End Sub

   ''' <summary>Closes the splash screen once the main window is shown, and hands that window the
   ''' focus unless keepFocus.</summary>
   Public Shared Sub Finish(main As Form, keepFocus As Boolean)
      CloseNow()
      If Not keepFocus Then main.Activate()
   End Sub

   ''' <summary>Closes the splash screen, if it is open.</summary>
   Public Shared Sub CloseNow()
      If _splash Is Nothing Then Return
      _splash.Close()
      _splash = Nothing
   End Sub

   Private Sub New()
      FormBorderStyle = FormBorderStyle.None
      StartPosition = FormStartPosition.CenterScreen
      ShowInTaskbar = False
      TopMost = True
      ClientSize = New Size(460, 260)
      BackColor = Theme.Surface
      Text = Program.ProductTitle
      Icon = Program.AppIcon
      Dim logo As New LogoBox With {.Bounds = New Rectangle(32, 32, 396, 110), .Alignment = HorizontalAlignment.Center}
      Dim title As New Label With {.Text = Program.ProductTitle, .Font = Theme.TitleFont, .ForeColor = Theme.Ink,
                                   .TextAlign = ContentAlignment.MiddleCenter, .Bounds = New Rectangle(0, 150, 460, 44)}
      Dim version As New Label With {.Text = UpdateService.CurrentVersionText, .Font = Theme.SmallFont,
                                     .ForeColor = Theme.Muted, .TextAlign = ContentAlignment.MiddleCenter,
                                     .Bounds = New Rectangle(0, 196, 460, 24)}
      Controls.AddRange({logo, title, version})
   End Sub

   Protected Overrides Sub OnPaint(e As PaintEventArgs)
      MyBase.OnPaint(e)
      Using pen As New Pen(Theme.Border)
         e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
      End Using
   End Sub
End Class
