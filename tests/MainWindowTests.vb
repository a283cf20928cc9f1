Imports System.IO

''' <summary>The main window's jobs, through MainForm as the program starts it.</summary>
Public Class MainWindowTests

   Private Shared Function Grading(main As MainForm) As GradingPage
      ' Single requires exactly one grading page in the window.
      Return Find(Of GradingPage)(main).Single()
   End Function

   <Fact>
   Public Sub StartShowsSplashThenTheMainWindow()
      Run(Sub()
             SplashForm.ShowNow()
             Assert.Single(Application.OpenForms.OfType(Of SplashForm)())
             Dim main = ShowMain()
             ' Showing the main window closes the splash.
             Assert.Empty(Application.OpenForms.OfType(Of SplashForm)())
             Assert.Equal({"File", "View", "Settings", "About"},
                          main.MainMenuStrip.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
             Dim rail = Find(Of NavRail)(main).Single()
             Assert.Equal("scales", rail.SelectedId)
             Assert.NotNull(rail.Logo)
             Assert.Contains(Find(Of StatusChip)(main), Function(c) c.Text = "Version 1.0.0")
             Assert.True(Grading(main).Visible)
             ' The title joins the condition name, the grade text and the program's name.
             Assert.Equal("Conjunctival redness – Grade 0: Normal - Minerex LanviMex", main.Text)
          End Sub)
   End Sub

   <Fact>
   Public Sub GradingFollowsListThumbsKeysWheelAndMenu()
      Run(Sub()
             Dim main = ShowMain()
             Dim page = Grading(main)
             ' Picking the third entry of the list selects the condition with code "SV".
             Find(Of ConditionList)(page).Single().SelectedIndex = 2
             Assert.Equal("SV", page.Condition.Code)
             Click(Find(Of GradeThumb)(page).Single(Function(t) t.Grade = 3))
             Assert.Equal(3, page.Grade)
             Assert.Equal("Corneal neovascularisation – Grade 3: Moderate - Minerex LanviMex", main.Text)
             Key(page, Keys.Right)
             Key(page, Keys.Right)
             ' Two presses of Right from grade 3 end at 4: the grade stops at the highest one
             ' instead of wrapping.
             Assert.Equal(4, page.Grade)
             Key(page, Keys.Home)
             Assert.Equal(0, page.Grade)
             Key(page, Keys.D2)
             ' The digit key jumps to grade 2, and Up moves to the condition above while keeping
             ' that grade, giving (1, 2).
             Key(page, Keys.Up)
             Assert.Equal((1, 2), (page.ConditionIndex, page.Grade))
             ' A positive wheel delta of 120, one notch, raises the grade by one, from 2 to 3.
             CallMember(Find(Of GradePicture)(page).Single(), "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 0, 0, 120))
             Assert.Equal(3, page.Grade)
             MenuNamed(main, "View", "Less severe").PerformClick()
             Assert.Equal(2, page.Grade)
             Key(page, Keys.End)
             ' End goes to grade 4 and "More severe" leaves it there, since 4 is the highest
             ' grade.
             MenuNamed(main, "View", "More severe").PerformClick()
             Assert.Equal(4, page.Grade)
             Key(page, Keys.Up)
             Key(page, Keys.Up)
             ' Two presses of Up from condition 1 end at 0: the list does not wrap past its first
             ' entry.
             Assert.Equal(0, page.ConditionIndex)
          End Sub)
   End Sub

   <Fact>
   Public Sub FullScreenStepsAndCloses()
      Run(Sub()
             Dim main = ShowMain()
             Dim page = Grading(main)
             ' Queued before F11 opens the form: Right raises the grade from 0 to 1, Down moves to
             ' condition 1, and a delta of 240, two notches, raises the grade to 3, which the page
             ' shows after Escape.
             Answer(Of FullScreenForm)(Sub(full)
                                          Key(full, Keys.Right)
                                          Key(full, Keys.Down)
                                          CallMember(full, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 0, 0, 240))
                                          Key(full, Keys.Escape)
                                       End Sub)
             Key(main, Keys.F11)
             Assert.Equal((1, 3), (page.ConditionIndex, page.Grade))
             Assert.Empty(Application.OpenForms.OfType(Of FullScreenForm)())
             ' A click closes it too, opened from the rail this time.
             Answer(Of FullScreenForm)(Sub(full) CallMember(full, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)))
             ' The rail's "Full screen" button opens the same form; the queued mouse click closes
             ' it again.
             Click(ButtonNamed(main, "Full screen"))
             Assert.Empty(Application.OpenForms.OfType(Of FullScreenForm)())
          End Sub)
   End Sub

   <Fact>
   Public Sub AboutTheScalesOpensAScaleAndGoesBack()
      Run(Sub()
             Dim main = ShowMain()
             Key(main, Keys.F1)
             Dim info = Find(Of ScalesInfoPage)(main).Single()
             Assert.True(info.Visible)
             ' Five swatches, one for each grade from 0 to 4.
             Assert.Equal(5, Find(Of GradeSwatch)(info).Count)
             Dim link = Find(Of LinkLabel)(info).Single(Function(l) l.Text.EndsWith("Corneal staining"))
             ' Following the link whose text ends in a condition's name selects that condition and
             ' hides the information page.
             CallMember(link, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(link.Links(0)))
             Assert.False(info.Visible)
             Assert.Equal("KS", Grading(main).Condition.Code)
             MenuNamed(main, "About", "About the scales").PerformClick()
             Click(ButtonNamed(info, "Back to the scales"))
             Assert.True(Grading(main).Visible)
             ' Going back from the information page keeps the condition chosen before it.
             Assert.Equal("KS", Grading(main).Condition.Code)
          End Sub)
   End Sub

   <Fact>
   Public Sub SchemePickerRestartsInTheSchemeAndKeepsIt()
      Run(Sub()
             Dim main = ShowMain()
             Click(ButtonNamed(main, "Dark"))
             ' Pump lets the queued restart run: the old window is disposed, the dark theme is
             ' active and the choice has been saved.
             Pump()
             Assert.True(Restarting)
             Assert.True(main.IsDisposed)
             Assert.True(Theme.Current.IsDark)
             Assert.Equal(ColourScheme.Dark, AppSettings.Load().ColourScheme)
          End Sub)
   End Sub

   <Fact>
   Public Sub RailWindowAndLastScaleAreKeptAcrossStarts()
      Run(Sub()
             Dim main = ShowMain()
             ' Clicking the rail's logo button collapses the rail.
             Click(ButtonNamed(main, "LanviMex"))
             Assert.True(Find(Of NavRail)(main).Single().Collapsed)
             main.Bounds = New Rectangle(40, 30, 1000, 700)
             Grading(main).SetSelection(5, 3)
             ' Closing the window saves the rail state, the window bounds and the selection;
             ' reloading the settings then acts like a fresh start.
             main.Close()
             Program.Settings = AppSettings.Load()
             main = ShowMain()
             Assert.True(Find(Of NavRail)(main).Single().Collapsed)
             Assert.Equal(New Size(1000, 700), main.Size)
             Assert.Equal((5, 3), (Grading(main).ConditionIndex, Grading(main).Grade))
             main.Close()
             Program.Settings = AppSettings.Load()
             ' With RememberLastScale turned off, the next start ignores the saved (5, 3) and
             ' opens at condition 0, grade 0.
             Program.Settings.RememberLastScale = False
             Dim page = Grading(ShowMain())
             Assert.Equal((0, 0), (page.ConditionIndex, page.Grade))
          End Sub)
   End Sub

   <Fact>
   Public Sub WebsiteAndPaperAreHandedToTheSystemAndAFailureIsShown()
      ' The xdg-open of this folder records each address it is handed; with none on the PATH, the
      ' themed message names the address.
      Dim folder = Path.Combine(Path.GetTempPath(), "xdg-" & Guid.NewGuid().ToString("N"))
      Dim handed = Path.Combine(folder, "handed")
      Directory.CreateDirectory(folder)
      ' The script appends its first argument to the handed file, one line per call.
      File.WriteAllText(Path.Combine(folder, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> '" & handed & "'" & vbLf)
      Process.Start("chmod", "+x " & Path.Combine(folder, "xdg-open")).WaitForExit()
      Dim handedSoFar = Function(count As Integer)
                           Dim until = Date.Now.AddSeconds(5)
                           ' Opening runs outside the test's thread, so this polls for up to five
                           ' seconds, pumping messages every 50 ms, until the file holds at least
                           ' count lines, and then returns whatever it has, or an empty array.
                           While (Not File.Exists(handed) OrElse File.ReadAllLines(handed).Length < count) AndAlso Date.Now < until
                              Pump(50)
                           End While
                           Return If(File.Exists(handed), File.ReadAllLines(handed), {})
                        End Function
      Run(Sub()
             Dim main = ShowMain()
             Dim shown As New List(Of String)
             Answer(Of MessageDialog)(Sub(dialog)
                                         shown.Add(TextOf(dialog))
                                         dialog.Close()
                                      End Sub)
             Dim paper As ButtonBase = Nothing
             ' With the fake folder as PATH, the website item and the paper button each hand their
             ' address to the script, in order.
             WithPath(folder, Sub()
                                 MenuNamed(main, "About", "www.minerex-software-solutions.com").PerformClick()
                                 Assert.Equal({"https://www.minerex-software-solutions.com"}, handedSoFar(1))
                                 Key(main, Keys.F1)
                                 paper = ButtonNamed(main, "Read Professor Evnerel's paper (PDF)")
                                 Click(paper)
                                 Assert.Equal({"https://www.minerex-software-solutions.com", Program.ReferenceUrl}, handedSoFar(2))
                              End Sub)
             ' With the program's folder as PATH no xdg-open is found, so the click fails and the
             ' queued message names the address.
             WithPath(AppContext.BaseDirectory, Sub() Click(paper))
             Assert.Contains("Could not open " & Program.ReferenceUrl, shown.Single())
          End Sub)
      Directory.Delete(folder, True)
   End Sub

   <Fact>
   Public Sub AFailingMenuActionShowsTheErrorAndTheWindowGoesOn()
      Run(Sub()
             Dim main = ShowMain()
             Dim view = MenuNamed(main, "View")
             ' Adds an item to the View menu through the window's private MenuItem builder, with
             ' an action that throws an IOException.
             Dim failing = DirectCast(CallMember(main, "MenuItem", view, "Fails", New Action(Sub() Throw New IOException("disk gone")), ""),
                                      ToolStripMenuItem)
             Dim shown = ""
             Answer(Of MessageDialog)(Sub(dialog)
                                         shown = dialog.Text & ": " & TextOf(dialog)
                                         dialog.Close()
                                      End Sub)
             failing.PerformClick()
             ' The error is caught and shown in a message titled with the program's name, and the
             ' window stays usable: Right still raises the grade from 0 to 1.
             Assert.StartsWith("Minerex LanviMex: ", shown)
             Assert.Contains("Something went wrong:", shown)
             Assert.Contains("disk gone", shown)
             Assert.False(main.IsDisposed)
             Key(Grading(main), Keys.Right)
             Assert.Equal(1, Grading(main).Grade)
          End Sub)
   End Sub
End Class
