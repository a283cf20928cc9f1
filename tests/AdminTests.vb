Imports System.IO
Imports System.Threading

''' <summary>The administrator password and publishing an update.</summary>
Public Class AdminTests

   ''' <summary>Answers the next password query with a password, reading the problem it shows.</summary>
   Private Shared Sub Type(password As String, Optional problems As List(Of String) = Nothing, Optional ok As Boolean = True)
      ' Queues an answer for the next PasswordForm; it first records the problem that form shows,
      ' which is the outcome of the previous attempt, then types and presses OK or Cancel.
      Answer(Of PublishUpdateDialog.PasswordForm)(
         Sub(form)
            ' Problems are the visible labels in the grade-4 colour, joined into one string; a
            ' form showing none adds "".
            problems?.Add(String.Join("", Find(Of Label)(form).Where(Function(l) l.Visible AndAlso l.ForeColor = Conditions.GradeColour(4)).Select(Function(l) l.Text)))
            ' Single requires the password form to hold exactly one text box.
            Find(Of TextBox)(form).Single().Text = password
            Click(ButtonNamed(form, If(ok, "OK", "Cancel")))
         End Sub)
   End Sub

   <Fact>
   Public Sub PasswordIsAskedAgainUntilRightOrCancelled()
      Run(Sub()
             ' The built-in password stays unknown; this computer's own one is set by the test.
             Assert.False(AdminSettings.Current.CheckPassword("anything"))
             AdminSettings.Current.SetPassword("secret12")
             Try
                Assert.False(AdminSettings.Current.CheckPassword(""))
                ' Reading the admin file back checks that the new password was written to disk,
                ' not just held in memory.
                Assert.True(SettingsJson.Read(Of AdminSettings)(File.ReadAllText(AdminSettings.AdminFile)).CheckPassword("secret12"))
                Dim problems As New List(Of String)
                ' Both answers are queued before AskAdminPassword runs; the first form shows no
                ' problem, and the second shows the complaint about "wrong", giving the two
                ' expected entries.
                Type("wrong", problems)
                Type("secret12", problems)
                Assert.True(PublishUpdateDialog.AskAdminPassword(Nothing, "Admin"))
                Assert.Equal({"", "Wrong password - please try again."}, problems)
                ' Cancelling the form makes AskAdminPassword return False even though the typed
                ' password is right.
                Type("secret12", ok:=False)
                Assert.False(PublishUpdateDialog.AskAdminPassword(Nothing, "Admin"))
             Finally
                ' Restores the built-in password so later tests start from it.
                AdminSettings.Current.ResetPassword()
             End Try
          End Sub)
   End Sub

   <Fact>
   Public Sub AdminChangesThePasswordAndGoesBackToTheBuiltInOne()
      Run(Sub()
             AdminSettings.Current.SetPassword("secret12")
             Dim problems As New List(Of String)
             Dim said As New List(Of String)
             ' Queues one answer for the next MessageDialog that records its text and presses the
             ' named button.
             Dim answerMessage = Sub(button As String)
                                    Answer(Of MessageDialog)(Sub(dialog)
                                                                said.Add(TextOf(dialog))
                                                                Click(ButtonNamed(dialog, button))
                                                             End Sub)
                                 End Sub
             ' Every answer is queued before ShowProtected at the end, which meets the forms in
             ' this order: the entry password, the admin window, five password forms, a message,
             ' the admin window again and so on.
             Type("secret12")
             Answer(Of AdminDialog)(Sub(admin) Click(ButtonNamed(admin, "Change password…")))
             ' Too short, then two that differ, then the new one twice.
             For Each password In {"short", "longer1", "longer2", "longer1", "longer1"}
                Type(password, problems)
             Next
             answerMessage("OK")
             Answer(Of AdminDialog)(Sub(admin) Click(ButtonNamed(admin, "Use the built-in password")))
             ' Answering No keeps the own password, which the next admin window checks is still
             ' "longer1".
             answerMessage("No")
             Answer(Of AdminDialog)(Sub(admin)
                                       Assert.True(AdminSettings.Current.CheckPassword("longer1"))
                                       Click(ButtonNamed(admin, "Use the built-in password"))
                                    End Sub)
             answerMessage("Yes")
             Answer(Of AdminDialog)(Sub(admin)
                                       ' After Yes the own password is gone, so the button for
                                       ' going back to the built-in password is hidden.
                                       Assert.False(ButtonNamed(admin, "Use the built-in password").Visible)
                                       admin.Close()
                                    End Sub)
             AdminDialog.ShowProtected(Nothing)
             Assert.Equal({"", "The password must have at least 6 characters.", "", "The two passwords were not the same - please try again.", ""}, problems)
             Assert.Contains("The administrator password has been changed on this computer.", said(0))
             Assert.False(AdminSettings.Current.HasOwnPassword)
             Assert.False(File.Exists(AdminSettings.AdminFile) AndAlso AdminSettings.Current.CheckPassword("longer1"))
          End Sub)
   End Sub

   <Fact>
   Public Sub ProposedVersionRaisesTheLastPart()
      Assert.Equal(New Version(1, 0, 1), PublishUpdateDialog.ProposedVersion(New Version(1, 0, 0, 0)))
      Assert.Equal(New Version(2, 3, 10), PublishUpdateDialog.ProposedVersion(New Version(2, 3, 9)))
      Assert.Equal(New Version(1, 2, 1), PublishUpdateDialog.ProposedVersion(New Version(1, 2)))
   End Sub

   <Fact>
   Public Sub PublishedUpdateJsonIsOfferedAndItsDownloadPassesTheCheck()
      Run(Sub()
             Using server As New Server
                Dim installer = Path.Combine(server.Folder, "LanviMex-1.0.1-setup.exe")
                ' A 5000-byte installer of repeated 7s, whose size and hash WriteUpdateInfo
                ' publishes in update.json beside it.
                File.WriteAllBytes(installer, Enumerable.Repeat(CByte(7), 5000).ToArray())
                Program.Settings.UpdateUrl = server.Address & "update.json"
                PublishUpdateDialog.WriteUpdateInfo(installer, New Version(1, 0, 1), "Better pictures")
                ' 1.0.1 is offered because it is newer than the running test build, whose version
                ' the main window shows as 1.0.0.
                Dim offered = Completed(UpdateService.CheckAsync(CancellationToken.None))
                Assert.Equal(("1.0.1", "LanviMex-1.0.1-setup.exe", 5000L, "Better pictures", Date.Today.ToString("yyyy-MM-dd")),
                             (offered.VersionText, offered.FileName, offered.Size, offered.Notes, offered.Released))
                Assert.Equal(server.Address & "LanviMex-1.0.1-setup.exe", offered.DownloadUrl)
                ' Finishing without an exception shows that the downloaded file matched the
                ' published size and SHA-256; a Nothing progress is accepted.
                Completed(UpdateDialog.DownloadAsync(offered, Path.Combine(server.Folder, "got", "setup.exe"), Nothing, CancellationToken.None))
             End Using
          End Sub)
   End Sub

   <Fact>
   Public Sub PublishSetsTheVersionAndStopsAtAFailingStep()
      Dim solution = Path.Combine(Path.GetTempPath(), "solution-" & Guid.NewGuid().ToString("N"))
      Directory.CreateDirectory(Path.Combine(solution, "src"))
      Dim project = Path.Combine(solution, "src", "LanviMex.vbproj")
      ' The extra element makes the project invalid, so the build step fails after the version has
      ' been written into it.
      File.WriteAllText(project, "<Project><PropertyGroup><Version>1.0.0</Version></PropertyGroup><Broken /></Project>")
      Dim output = Path.Combine(solution, "out")
      Dim report As New List(Of String)
      Dim problem = Assert.ThrowsAny(Of Exception)(Function() PublishUpdateDialog.Publish(solution, output, New Version(1, 0, 1), "", AddressOf report.Add))
      Assert.Equal("dotnet failed with exit code 1.", problem.Message)
      Assert.Contains("<Version>1.0.1</Version>", File.ReadAllText(project))
      Assert.Contains(report, Function(line) line.StartsWith("> dotnet build"))
      ' The failing step stops the publish before anything is written to the output folder.
      Assert.False(Directory.Exists(output))
      Directory.Delete(solution, True)
   End Sub
End Class
