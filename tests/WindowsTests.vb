''' <summary>The About and licence windows, and the interface languages.</summary>
Public Class WindowsTests

   ''' <summary>
   ''' Sends Escape through ProcessDialogKey as a key press would; the tests expect this to close
   ''' the form.
   ''' </summary>
   Private Shared Sub Escape(form As Form)
      CallMember(form, "ProcessDialogKey", Keys.Escape)
   End Sub

   <Fact>
   Public Sub AboutShowsTitleVersionAndWebsiteAndCloses()
      Run(Sub()
             Dim main = ShowMain()
             Dim shown = ""
             Dim opened = ""
             Answer(Of AboutForm)(Sub(about)
                                     shown = TextOf(about)
                                     Dim site = Find(Of LinkLabel)(about).Single()
                                     ' Queued from inside the About answer, so its timer finds the
                                     ' message dialog opened on top of About.
                                     Answer(Of MessageDialog)(Sub(dialog)
                                                                 opened = TextOf(dialog)
                                                                 dialog.Close()
                                                              End Sub)
                                     ' With only the test output folder on PATH, the link's
                                     ' address goes to whatever xdg-open is there, or to none; the
                                     ' test expects that to fail and be reported.
                                     WithPath(AppContext.BaseDirectory, Sub() CallMember(site, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(site.Links(0))))
                                     Escape(about)
                                  End Sub)
             Click(ButtonNamed(main, "About"))
             Assert.Contains("Minerex LanviMex", shown)
             Assert.Contains("Version 1.0.0", shown)
             Assert.Contains(Program.Website, shown)
             Assert.Contains("Could not open " & Program.Website, opened)
             ' Escape closed About before Click returned, so no About form is left open.
             Assert.Empty(Application.OpenForms.OfType(Of AboutForm)())
             ' The menu route opens the same window, which Escape closes straight away.
             Answer(Of AboutForm)(AddressOf Escape)
             MenuNamed(main, "About", "About Minerex LanviMex").PerformClick()
             Assert.Empty(Application.OpenForms.OfType(Of AboutForm)())
          End Sub)
   End Sub

   <Fact>
   Public Sub LicenceAgreementIsShownReadOnlyAndCloses()
      Run(Sub()
             Dim main = ShowMain()
             Dim agreement As TextBox = Nothing
             Answer(Of EulaForm)(Sub(eula)
                                    ' The text box is kept so that its text and read-only flag can
                                    ' be checked after the window has closed.
                                    agreement = Find(Of TextBox)(eula).Single()
                                    Escape(eula)
                                 End Sub)
             MenuNamed(main, "About", "Licence agreement").PerformClick()
             Assert.StartsWith("MINEREX LANVIMEX - LICENCE AGREEMENT", agreement.Text)
             Assert.True(agreement.ReadOnly)
             Assert.Empty(Application.OpenForms.OfType(Of EulaForm)())
          End Sub)
   End Sub

   <Fact>
   Public Sub ALanguageChosenInTheTopBarRestartsTheWindowInIt()
      Run(Sub()
             Dim main = ShowMain()
             ' The top bar holds the main window's only ComboBox; index 1 is French, as the saved
             ' settings show below.
             Find(Of ComboBox)(main).Single().SelectedIndex = 1
             Pump()
             Assert.True(Restarting)
             Assert.Equal(AppLanguage.French, AppSettings.Load().Language)
             ' A new main window is built in French, menus and title included.
             main = ShowMain()
             Assert.Equal({"Fichier", "Affichage", "Paramètres", "À propos"},
                          main.MainMenuStrip.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
             Assert.StartsWith("Rougeur conjonctivale – Grade 0 : Normal", main.Text)
             Assert.Equal("Français", Find(Of ComboBox)(main).Single().Text)
          End Sub)
   End Sub
End Class
