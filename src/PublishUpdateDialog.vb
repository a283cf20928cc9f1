Option Explicit On
Option Strict On
Option Infer On

Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>Publishing an update, behind the administrator password: sets the new version in the
''' solution's project, builds LanviMex with dotnet and the installer with NSIS (makensis), and
''' writes the installer and update.json into the output folder, to upload to the update server.</summary>
Public NotInheritable Class PublishUpdateDialog
   Inherits DialogBase

   ''' <summary>
   ''' Sets the layout widths: the notes and log boxes span 640 px, each folder box leaves 130 px
   ''' for its Browse button, and the window is 90 px wider than the content.
   ''' </summary>
   Private Const ContentWidth As Integer = 640

   ''' <summary>Asks for the administrator password, then opens the publish window.</summary>
   Public Shared Sub ShowProtected(owner As IWin32Window)
      ' The same title heads each password query; a cancelled query opens nothing.
      If AskAdminPassword(owner, "Publish update") Then ShowUnlocked(owner)
   End Sub

   ''' <summary>Opens the publish window without asking (the caller asked already).</summary>
   Public Shared Sub ShowUnlocked(owner As IWin32Window)
      Using dialog = New PublishUpdateDialog()
         dialog.ShowDialog(owner)
      End Using
   End Sub

   ''' <summary>Asks for the administrator password until it is right (True) or the user cancels
   ''' (False); a wrong one asks again with the problem shown.</summary>
   Public Shared Function AskAdminPassword(owner As IWin32Window, title As String) As Boolean
      ' An empty problem hides the warning line on the first query; later queries show the
      ' previous failure.
      Dim problem = ""
      Do
         Using form = New PasswordForm(title, "Administrator password", "Password", problem)
            ' Returning from inside Using still disposes the form; the password is read before
            ' that, while the form is still alive.
            If form.ShowDialog(owner) <> DialogResult.OK Then Return False
            If AdminSettings.Current.CheckPassword(form.Password) Then Return True
         End Using
         ' This is reached only when OK was pressed and the password was rejected; the loop then
         ' builds a fresh form carrying the problem text.
         Log.Warn("Wrong administrator password entered")
         problem = "Wrong password - please try again."
      Loop
   End Function

   ''' <summary>The version proposed for the next release: the given one with its last part raised.</summary>
   Public Shared Function ProposedVersion(current As Version) As Version
      Return New Version(current.Major, current.Minor, Math.Max(0, current.Build) + 1)
   End Function

   Private ReadOnly txtVersion As New TextBox With {.Width = 160}
   Private ReadOnly txtNotes As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Size = New Size(ContentWidth, 60)}
   Private ReadOnly txtSolution As New TextBox With {.Width = ContentWidth - 130}
   Private ReadOnly txtOutput As New TextBox With {.Width = ContentWidth - 130}
   Private ReadOnly txtLog As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both,
      .WordWrap = False, .Size = New Size(ContentWidth, 150), .Font = New Font(FontFamily.GenericMonospace, 8.5F)}
   Private ReadOnly btnPublish As ModernButton

   Private Sub New()
      SetTitle("Publish update", "Builds a new version and the files for the update server")
      ClientSize = New Size(ContentWidth + 90, 640)
      ' The proposal starts from this assembly's own version, so the box offers the release after
      ' the running one.
      txtVersion.Text = UpdateService.VersionText(ProposedVersion(GetType(PublishUpdateDialog).Assembly.GetName().Version))
      ' The folders come from settings and are written back only by a publish that passes its
      ' checks.
      txtSolution.Text = Program.Settings.PublishSolutionFolder
      txtOutput.Text = Program.Settings.PublishOutputFolder

      Dim stack = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown,
                                            .WrapContents = False, .AutoScroll = True}
      stack.Controls.Add(Caption("New version"))
      stack.Controls.Add(txtVersion)
      stack.Controls.Add(Caption("Release notes"))
      stack.Controls.Add(txtNotes)
      stack.Controls.Add(Caption("Solution folder (it holds LanviMex.sln)"))
      stack.Controls.Add(FolderRow(txtSolution))
      stack.Controls.Add(Caption("Output folder (the installer and update.json are written here)"))
      stack.Controls.Add(FolderRow(txtOutput))
      btnPublish = ModernButton.Create("Publish", ButtonKind.Primary, ChrW(&HE898))
      btnPublish.Margin = New Padding(0, 10, 0, 10)
      AddHandler btnPublish.Click, AddressOf PublishClicked
      stack.Controls.Add(btnPublish)
      stack.Controls.Add(txtLog)
      Body.Controls.Add(stack)

      ' Close answers Cancel and doubles as the Escape key.
      Dim close = AddFooterButton("Close", ButtonKind.Secondary)
      close.DialogResult = DialogResult.Cancel
      CancelButton = close
   End Sub

   Private Shared Function Caption(text As String) As Label
      Dim label = Theme.MakeLabel(text, False)
      label.Margin = New Padding(0, 8, 0, 4)
      Return label
   End Function

   ''' <summary>A folder box with a Browse button beside it.</summary>
   Private Function FolderRow(box As TextBox) As Control
      Dim browse = ModernButton.Create("Browse…", ButtonKind.Secondary)
      browse.Margin = New Padding(8, 0, 0, 0)
      AddHandler browse.Click,
         Sub()
            ' The chooser starts at the box's current text and writes back only on OK.
            Using chooser = New FolderBrowserDialog With {.SelectedPath = box.Text}
               If chooser.ShowDialog(Me) = DialogResult.OK Then box.Text = chooser.SelectedPath
            End Using
         End Sub
      Dim row = New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
      row.Controls.Add(box)
      row.Controls.Add(browse)
      Return row
   End Function

   ''' <summary>Adds a line to the log; callable from any thread.</summary>
   Private Sub WriteLog(line As String)
      ' Lines that arrive after the window is disposed are dropped.
      If IsDisposed Then Return
      ' The output handlers of RunStep call this on thread-pool threads. BeginInvoke posts the
      ' line to the UI thread without blocking the reader, and the call re-enters here to append
      ' it.
      If InvokeRequired Then
         BeginInvoke(New Action(Of String)(AddressOf WriteLog), line)
         Return
      End If
      txtLog.AppendText(line & Environment.NewLine)
   End Sub

   ''' <summary>
   ''' Checks run in order: version, solution file, output folder. The first failure writes one log
   ''' line and returns before settings are saved or any step runs.
   ''' </summary>
   Private Async Sub PublishClicked(sender As Object, e As EventArgs)
      Dim version As Version = Nothing
      Dim solution = txtSolution.Text.Trim()
      Dim output = txtOutput.Text.Trim()
      Dim notes = txtNotes.Text.Trim()
      ' Version.TryParse needs two to four numeric parts: "1" fails, "1.0.1" passes.
      If Not Version.TryParse(txtVersion.Text.Trim(), version) Then
         WriteLog("The new version must be a version number such as 1.0.1.")
         Return
      End If
      If Not File.Exists(Path.Combine(solution, "LanviMex.sln")) Then
         WriteLog("The solution folder must hold LanviMex.sln.")
         Return
      End If
      If output = "" Then
         WriteLog("Choose the output folder.")
         Return
      End If
      ' The folders are saved before the build starts, so they persist even if a step later fails.
      Program.Settings.PublishSolutionFolder = solution
      Program.Settings.PublishOutputFolder = output
      Program.SaveSettingsQuietly()

      ' Disabling the button blocks a second run while this one is awaited; Finally re-enables it
      ' unless the window has been closed meanwhile.
      btnPublish.Enabled = False
      Try
         ' Task.Run moves the long steps off the UI thread. Await resumes here on the UI thread
         ' and rethrows any step's exception into the Catch below.
         Dim info = Await Task.Run(Function() Publish(solution, output, version, notes, AddressOf WriteLog))
         WriteLog($"Published {info.VersionText}: upload {info.FileName} and update.json from {output} to the update server.")
         Log.Info($"Update {info.VersionText} published to {output}")
      Catch ex As Exception
         Log.Error("Publish update", ex)
         WriteLog("Stopped: " & ex.Message)
      Finally
         If Not IsDisposed Then btnPublish.Enabled = True
      End Try
   End Sub

   ''' <summary>All the steps of publishing, each reporting its output; a failing step throws with
   ''' its message and the later ones do not run.</summary>
   Public Shared Function Publish(solution As String, output As String, version As Version, notes As String,
                                  report As Action(Of String)) As UpdateInfo
      ' The same version text goes into the project tag, the temporary build folder, the installer
      ' name and the NSIS define.
      Dim text = UpdateService.VersionText(version)
      Dim project = Path.Combine(solution, "src", "LanviMex.vbproj")
      report($"Setting version {text} in {project}")
      Dim source = File.ReadAllText(project)
      Dim versionTag = New Regex("<Version>[^<]*</Version>")
      ' Without a tag, the build would carry the old version, so publishing stops before anything
      ' is written.
      If Not versionTag.IsMatch(source) Then Throw New InvalidDataException(project & " has no <Version>.")
      ' Regex.Replace with count 1 changes only the first Version element. The file is rewritten
      ' before building so the build picks up the new number, and a later failure leaves it
      ' changed.
      File.WriteAllText(project, versionTag.Replace(source, "<Version>" & text & "</Version>", 1))

      ' Build output goes to a per-version folder under the temp path; for example, version 1.0.1
      ' builds into a folder named 1.0.1 there.
      Dim build = Path.Combine(Path.GetTempPath(), "LanviMex-publish", text)
      RunStep(report, "dotnet", $"build ""{project}"" -c Release -o ""{build}""", solution)

      Directory.CreateDirectory(output)
      Dim installer = Path.Combine(output, $"LanviMex-{text}-setup.exe")
      ' The three defines pass the version, the build folder and the installer path to the NSIS
      ' script; the quotes keep paths with spaces as single arguments.
      RunStep(report, "makensis", $"-DVERSION={text} ""-DSOURCE={build}"" ""-DOUTFILE={installer}"" " &
                                  $"""{Path.Combine(solution, "installer", "LanviMex.nsi")}""", solution)
      report("Writing update.json")
      Return WriteUpdateInfo(installer, version, notes)
   End Function

   ''' <summary>Writes update.json beside the installer: its version, today's date, its name and
   ''' address beside update.json on the update server, its size and SHA-256, and the notes.</summary>
   Public Shared Function WriteUpdateInfo(installer As String, version As Version, notes As String) As UpdateInfo
      Dim fileName = Path.GetFileName(installer)
      ' Released uses the invariant culture, so the date is digits in year-month-day order
      ' whatever the user's culture. DownloadUrl resolves the file name against UpdateAddress as a
      ' relative URI, which replaces the base's last path segment (for instance update.json) with
      ' the installer name. The installer is therefore expected beside update.json.
      Dim info = New UpdateInfo With {
         .Version = version,
         .Released = Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
         .FileName = fileName,
         .DownloadUrl = New Uri(New Uri(UpdateService.UpdateAddress), fileName).ToString(),
         .Size = New FileInfo(installer).Length,
         .Sha256 = UpdateService.Sha256Of(installer),
         .Notes = notes}
      ' update.json lands in the installer's own folder and is serialized with
      ' UpdateService.JsonOptions.
      SettingsJson.WriteFileSafely(Path.Combine(Path.GetDirectoryName(installer), "update.json"),
                                   JsonSerializer.Serialize(info, UpdateService.JsonOptions))
      Return info
   End Function

   ''' <summary>
   ''' Runs one external tool in the solution folder, echoing the command line first. Stdout and
   ''' stderr are read asynchronously so that neither pipe fills up and stalls the tool.
   ''' </summary>
   Private Shared Sub RunStep(report As Action(Of String), command As String, arguments As String, folder As String)
      report($"> {command} {arguments}")
      Dim start = New ProcessStartInfo(command, arguments) With {
         .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True,
         .CreateNoWindow = True, .WorkingDirectory = folder}
      ' A tool that cannot be started makes Process.Start throw, which stops Publish the same way
      ' a failing step does.
      Using running = Process.Start(start)
         ' A Nothing Data marks the end of the stream and is not reported.
         AddHandler running.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then report(e.Data)
         AddHandler running.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then report(e.Data)
         running.BeginOutputReadLine()
         running.BeginErrorReadLine()
         ' WaitForExit without a timeout also waits until the redirected output has been fully
         ' read, so every line is reported before the exit code is checked.
         running.WaitForExit()
         If running.ExitCode <> 0 Then Throw New Exception($"{command} failed with exit code {running.ExitCode}.")
      End Using
   End Sub

   ''' <summary>The password query: a masked box, the problem of the previous try in a warning
   ''' colour (hidden when empty), OK and Cancel.</summary>
   Public NotInheritable Class PasswordForm
      Inherits DialogBase

      Private ReadOnly txtPassword As New TextBox With {.UseSystemPasswordChar = True, .Width = 380}

      Public Sub New(title As String, subtitle As String, prompt As String, problem As String)
         SetTitle(title, subtitle)
         ClientSize = New Size(460, 260)
         Dim stack = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown,
                                               .WrapContents = False, .Padding = New Padding(0, 8, 0, 0)}
         Dim lblPrompt = Theme.MakeLabel(prompt, False)
         lblPrompt.Margin = New Padding(0, 0, 0, 6)
         Dim lblProblem = Theme.MakeLabel(problem, False)
         lblProblem.ForeColor = Conditions.GradeColour(4)
         lblProblem.MaximumSize = New Size(380, 0)
         lblProblem.Margin = New Padding(0, 10, 0, 0)
         ' An invisible control takes no place in the flow, so the problem line takes no space on
         ' the first try.
         lblProblem.Visible = problem <> ""
         stack.Controls.AddRange({lblPrompt, txtPassword, lblProblem})
         Body.Controls.Add(stack)

         Dim cancel = AddFooterButton("Cancel", ButtonKind.Secondary)
         cancel.DialogResult = DialogResult.Cancel
         CancelButton = cancel
         Dim ok = AddFooterButton("OK", ButtonKind.Primary)
         ok.DialogResult = DialogResult.OK
         AcceptButton = ok
         ' Typing starts in the password box, and Enter presses OK.
         ActiveControl = txtPassword
      End Sub

      Public ReadOnly Property Password As String
         Get
            ' AskAdminPassword reads this after ShowDialog returns but before the form is
            ' disposed.
            Return txtPassword.Text
         End Get
      End Property
   End Class
End Class
