Imports System.IO
Imports System.Threading

''' <summary>The update check, the download's check and the update window.</summary>
Public Class UpdateTests

   <Fact>
   Public Sub VersionsAreShownInThreeParts()
      ' Only major, minor and build are shown, so revision 7 is dropped; a two-part Version has no
      ' build, yet prints as 2.1.0.
      Assert.Equal("1.0.1", UpdateService.VersionText(New Version(1, 0, 1, 7)))
      Assert.Equal("2.1.0", UpdateService.VersionText(New Version(2, 1)))
      Assert.Equal("", UpdateService.VersionText(Nothing))
      ' The current version reads 1.0.0, which is what the offers in the other tests are compared
      ' with.
      Assert.Equal("1.0.0", UpdateService.CurrentVersionText)
   End Sub

   <Fact>
   Public Sub CheckOffersOnlyANewerVersionAndThrowsOnFailure()
      Run(Sub()
             Using server As New Server
                server.Offer("1.0.1", {1, 2, 3})
                ' 1.0.1 is newer than the current 1.0.0, so the check returns the offer.
                Assert.Equal("1.0.1", Completed(UpdateService.CheckAsync(CancellationToken.None)).VersionText)
                server.Offer("1.0.0", {1, 2, 3})
                ' An offer equal to the current version returns Nothing: only a newer one counts.
                Assert.Null(Completed(UpdateService.CheckAsync(CancellationToken.None)))
                ' missing.json is not in the folder, so the server answers 404 and the check
                ' throws.
                Program.Settings.UpdateUrl = server.Address & "missing.json"
                Assert.ThrowsAny(Of Exception)(Function() Completed(UpdateService.CheckAsync(CancellationToken.None)))
                ' A document with no version in it also makes the check throw.
                File.WriteAllText(Path.Combine(server.Folder, "update.json"), "{""Notes"": ""no version""}")
                Program.Settings.UpdateUrl = server.Address & "update.json"
                Assert.ThrowsAny(Of Exception)(Function() Completed(UpdateService.CheckAsync(CancellationToken.None)))
             End Using
             ' The server stopped.
             Assert.ThrowsAny(Of Exception)(Function() Completed(UpdateService.CheckAsync(CancellationToken.None)))
          End Sub)
   End Sub

   <Fact>
   Public Sub DownloadIsKeptOnlyWithThePublishedSizeAndChecksum()
      Run(Sub()
             Using server As New Server
                ' 200000 bytes cycling through 0 to 250; the returned info carries their published
                ' size and checksum.
                Dim info = server.Offer("1.0.1", Enumerable.Range(0, 200000).Select(Function(i) CByte(i Mod 251)).ToArray())
                ' The downloaded folder does not exist yet, so the download has to create it for
                ' the length check to pass.
                Dim target = Path.Combine(server.Folder, "downloaded", "setup.exe")
                Dim seen As New List(Of Integer)
                Completed(UpdateDialog.DownloadAsync(info, target, New Progress(Of Integer)(Sub(p) seen.Add(p)), CancellationToken.None))
                Assert.Equal(200000, New FileInfo(target).Length)
                ' Progress(Of T) posts its reports to the window thread, so they are pumped before
                ' the largest one is checked to be 100.
                Pump()
                Assert.Equal(100, seen.Max())
                ' One copy has a replaced checksum and the other a size one byte too large; each
                ' must be refused with InvalidDataException and leave no file at target, even
                ' though a good download sits there first.
                For Each damaged In {New UpdateInfo With {.DownloadUrl = info.DownloadUrl, .Size = info.Size, .Sha256 = New String("0"c, 64)},
                                     New UpdateInfo With {.DownloadUrl = info.DownloadUrl, .Size = info.Size + 1, .Sha256 = info.Sha256}}
                   Assert.Throws(Of InvalidDataException)(Sub() Completed(UpdateDialog.DownloadAsync(damaged, target, Nothing, CancellationToken.None)))
                   Assert.False(File.Exists(target))
                Next
             End Using
          End Sub)
   End Sub

   <Fact>
   Public Sub StartUpCheckTellsOfAnUpdateAndOpensTheWindowUnlessSkipped()
      Run(Sub()
             Using server As New Server
                server.Offer("1.0.1", {1, 2, 3})
                Dim shown = ""
                ' Queued before the window is shown because the start-up check opens the dialog by
                ' itself; Pump(2000) gives that check time to finish.
                Answer(Of UpdateDialog)(Sub(dialog)
                                           shown = TextOf(dialog)
                                           Click(ButtonNamed(dialog, "Skip this version"))
                                        End Sub)
                Dim main = ShowMain()
                Pump(2000)
                Assert.Contains("Version 1.0.1 is available.", shown)
                Assert.Equal("Update 1.0.1 available", Find(Of StatusChip)(main).Single().Text)
                ' Skipping saves the offered version as UpdateSkipVersion.
                Assert.Equal("1.0.1", AppSettings.Load().UpdateSkipVersion)
                main.Close()
                ' Skipped: the chip still tells, the window stays shut.
                shown = ""
                ' This answer is expected never to run, since with 1.0.1 skipped the dialog stays
                ' shut; Fresh drops the unused answer at the next Run.
                Answer(Of UpdateDialog)(Sub(dialog) shown = TextOf(dialog))
                main = ShowMain()
                Pump(1500)
                Assert.Equal("Update 1.0.1 available", Find(Of StatusChip)(main).Single().Text)
                Assert.Equal("", shown)
             End Using
          End Sub)
   End Sub

   <Fact>
   Public Sub CheckFromTheChipSaysNewestOrShowsTheFailure()
      Run(Sub()
             ' With the start-up check off, a check starts only when the chip is clicked.
             Program.Settings.UpdateCheckAtStart = False
             Dim main = ShowMain()
             Dim chip = Find(Of StatusChip)(main).Single()
             Dim shown = ""
             ' Pumps inside the dialog's modal loop so that the asynchronous check has finished
             ' before its labels are read.
             Dim record = Sub(dialog As UpdateDialog)
                             Pump(1000)
                             shown = TextOf(dialog)
                             dialog.Close()
                          End Sub
             Using server As New Server
                ' 1.0.0 equals the current version, so the dialog reports it as the newest.
                server.Offer("1.0.0", {1})
                Answer(record)
                Click(chip)
                Assert.Contains("You have the newest version (1.0.0).", shown)
             End Using
             ' The server is disposed but UpdateUrl still points at it, so this check fails and
             ' the dialog shows why.
             Answer(record)
             Click(chip)
             Assert.Contains("The check for updates failed:", shown)
          End Sub)
   End Sub
End Class
