''' <summary>The settings page, opened as MainForm opens it.</summary>
Public Class SettingsPageTests

   ''' <summary>
   ''' Nothing when no settings page is open, which the tests use to tell that the page was left;
   ''' SingleOrDefault throws if two are open.
   ''' </summary>
   Private Shared Function Settings(main As MainForm) As SettingsPage
      Return Find(Of SettingsPage)(main).SingleOrDefault()
   End Function

   ''' <summary>
   ''' Matches the check box by its exact caption; Single throws when none or more than one carries
   ''' it.
   ''' </summary>
   Private Shared Function Box(page As SettingsPage, text As String) As CheckBox
      Return Find(Of CheckBox)(page).Single(Function(c) c.Text = text)
   End Function

   <Fact>
   Public Sub EachSectionOpensFromItsEntryAndItsButtonsWork()
      Run(Sub()
             Dim main = ShowMain()
             MenuNamed(main, "Settings", "Appearance and language").PerformClick()
             Dim page = Settings(main)
             ' Fresh has reset the scheme to Light, so of the three tiles only the Light one
             ' starts selected.
             Assert.Equal(3, Find(Of SchemeTile)(page).Count)
             Assert.True(Find(Of SchemeTile)(page).Single(Function(t) t.Scheme = ColourScheme.Light).Selected)
             MenuNamed(main, "Settings", "Admin").PerformClick()
             ' Moving to the Admin section keeps the same page object and only swaps its content,
             ' so the scheme tiles are gone.
             Assert.Same(page, Settings(main))
             Assert.Empty(Find(Of SchemeTile)(page))
             Dim asked = ""
             ' Queued before the click because the password form opens modally, and the answer has
             ' to run from inside its loop.
             Answer(Of PublishUpdateDialog.PasswordForm)(Sub(form)
                                                            asked = form.Text
                                                            form.Close()
                                                         End Sub)
             Click(ButtonNamed(page, "Open Admin…"))
             Assert.Equal("Admin", asked)
             ' Leaving with no edits closes the page without asking anything.
             Click(ButtonNamed(main, "Grading scales"))
             Assert.Null(Settings(main))
             ' Ctrl+comma goes through ProcessCmdKey as the shortcut key would, opening the page
             ' again.
             Key(main, Keys.Control Or Keys.Oemcomma)
             Program.Settings.UpdateUrl = "http://127.0.0.1:9/update.json"
             Answer(Of UpdateDialog)(Sub(dialog)
                                        asked = dialog.Text
                                        dialog.Close()
                                     End Sub)
             ' Settings is looked up again because the earlier page was closed.
             Click(ButtonNamed(Settings(main), "Check for updates now"))
             Assert.Equal("Updates", asked)
          End Sub)
   End Sub

   <Fact>
   Public Sub SavedOptionsTakeEffectAndCancelChangesNothing()
      Run(Sub()
             Dim main = ShowMain()
             Click(ButtonNamed(main, "Settings"))
             Box(Settings(main), "Show the row of grade pictures under the picture").Checked = False
             Box(Settings(main), "Check for updates at start-up").Checked = False
             ' Cancel drops both unchecked boxes: the thumbnails stay visible and no settings file
             ' is written, as Fresh deleted any file there was.
             Click(ButtonNamed(Settings(main), "Cancel"))
             Assert.Null(Settings(main))
             Assert.True(Find(Of GradeThumb)(main).First().Visible)
             Assert.False(IO.File.Exists(AppSettings.SettingsFile))
             Click(ButtonNamed(main, "Settings"))
             Box(Settings(main), "Show the row of grade pictures under the picture").Checked = False
             Box(Settings(main), "Open the last scale and grade viewed at start-up").Checked = False
             Click(ButtonNamed(Settings(main), "Save"))
             Assert.Null(Settings(main))
             Assert.False(Find(Of GradeThumb)(main).First().Visible)
             ' Neither scheme nor language changed, so saving applies the options in place without
             ' rebuilding the window.
             Assert.False(Restarting)
             Dim saved = AppSettings.Load()
             ' UpdateCheckAtStart is still True because the box unchecked before Cancel was not
             ' carried into this second visit.
             Assert.Equal((False, False, True), (saved.ShowGradeStrip, saved.RememberLastScale, saved.UpdateCheckAtStart))
          End Sub)
   End Sub

   <Fact>
   Public Sub ASavedSchemeAndLanguageRestartTheWindowInThem()
      Run(Sub()
             Dim main = ShowMain()
             MenuNamed(main, "Settings", "Appearance and language").PerformClick()
             Dim page = Settings(main)
             Dim blue = Find(Of SchemeTile)(page).Single(Function(t) t.Scheme = ColourScheme.Blue)
             ' Space through OnKeyDown selects a tile as the keyboard does; the expected pattern
             ' shows Blue is the third tile in order.
             CallMember(blue, "OnKeyDown", New KeyEventArgs(Keys.Space))
             Assert.Equal({False, False, True}, Find(Of SchemeTile)(page).Select(Function(t) t.Selected))
             ' In the page's language list, index 3 is the entry asserted below as Italian.
             Find(Of ComboBox)(page).Single().SelectedIndex = 3
             Click(ButtonNamed(page, "Save"))
             ' The pump lets posted work run before the restart flag, the disposal and the
             ' process-wide theme and language are checked.
             Pump()
             Assert.True(Restarting)
             Assert.True(main.IsDisposed)
             Assert.Same(Theme.PaletteFor(ColourScheme.Blue), Theme.Current)
             Assert.Equal("Impostazioni", Tr("Settings"))
             Dim saved = AppSettings.Load()
             Assert.Equal((ColourScheme.Blue, AppLanguage.Italian), (saved.ColourScheme, saved.Language))
          End Sub)
   End Sub

   <Fact>
   Public Sub LeavingWithUnsavedEditsAsksAndKeepStaysOnThePage()
      Run(Sub()
             Dim main = ShowMain()
             Click(ButtonNamed(main, "Settings"))
             Dim page = Settings(main)
             Box(page, "Check for updates at start-up").Checked = False
             Dim asked = 0
             ' Answers the leave question with No, counting how often it was asked.
             Dim keep = Sub(dialog As MessageDialog)
                           asked += 1
                           Click(ButtonNamed(dialog, "No"))
                        End Sub
             Answer(keep)
             Click(ButtonNamed(main, "Grading scales"))
             Assert.Equal(1, asked)
             Assert.True(page.Visible)
             ' The top bar's language list goes back when the page is kept.
             Dim languages = Find(Of ComboBox)(main).First(Function(c) Not page.Contains(c))
             Answer(keep)
             languages.SelectedIndex = 2
             Pump()
             ' Choosing index 2 asked a second time; No put the list back to 0 and started no
             ' restart.
             Assert.Equal((2, 0, False), (asked, languages.SelectedIndex, Restarting))
             Assert.True(page.Visible)
             Answer(Of MessageDialog)(Sub(dialog) Click(ButtonNamed(dialog, "Yes")))
             MenuNamed(main, "View", "Grading scales").PerformClick()
             Assert.Null(Settings(main))
             ' Yes leaves without saving, so the saved settings still have the update check on.
             Assert.True(AppSettings.Load().UpdateCheckAtStart)
          End Sub)
   End Sub
End Class
