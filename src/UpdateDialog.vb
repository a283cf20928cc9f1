Imports System.IO
Imports System.Net.Http
Imports System.Threading

''' <summary>
''' The update window. Given Nothing it checks by itself; with an update it shows its version,
''' release date, size and notes, and downloads, checks and starts its installer, or skips that
''' version. Failures show in the window.
''' </summary>
Public NotInheritable Class UpdateDialog
   Inherits DialogBase

   ''' <summary>
   ''' Width shared by the status, details, notes and progress controls; the labels take it as
   ''' MaximumSize with height 0, so their text wraps at this width and grows downward instead of
   ''' widening the window.
   ''' </summary>
   Private Const ContentWidth As Integer = 520

   ''' <summary>
   ''' Stays Nothing until an update newer than the running version is known, either passed to the
   ''' constructor or found by the check in OnShown; the Install and Skip buttons become visible
   ''' only after that, so their handlers always find it set.
   ''' </summary>
   Private _info As UpdateInfo
   ''' <summary>
   ''' Shows the current step or outcome; ShowProblem recolours it for failures and InstallClicked
   ''' sets it back to Theme.Ink before each new try.
   ''' </summary>
   Private ReadOnly _status As Label = Theme.MakeLabel("", False)
   Private ReadOnly _details As Label = Theme.MakeLabel("", True)
   ''' <summary>
   ''' Hidden until ShowUpdate finds release notes to show; read-only and out of the tab order.
   ''' </summary>
   Private ReadOnly _notes As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
                                                .Size = New Size(ContentWidth, 150), .Visible = False, .TabStop = False}
   ''' <summary>
   ''' Hidden until a download starts; it receives the 0 to 100 percentages that DownloadAsync
   ''' reports.
   ''' </summary>
   Private ReadOnly _progress As New ProgressBar With {.Size = New Size(ContentWidth, 10), .Visible = False,
                                                      .Margin = New Padding(0, 12, 0, 0)}
   Private ReadOnly _install As ModernButton
   Private ReadOnly _skip As ModernButton
   Private ReadOnly _close As ModernButton
   ''' <summary>
   ''' One token source for both the update check and the download, cancelled in OnFormClosed so
   ''' that whichever await is running ends when the window closes.
   ''' </summary>
   Private ReadOnly _cancel As New CancellationTokenSource

   ''' <summary>
   ''' With info Nothing the window opens with an empty status and OnShown runs the check; with an
   ''' update it is filled in at once.
   ''' </summary>
   Public Sub New(info As UpdateInfo)
      _info = info
      SetTitle(Tr("Updates"), Tr("Version {0} is installed.", UpdateService.CurrentVersionText))
      ClientSize = New Size(600, 420)
      _status.Font = Theme.StrongFont
      _status.MaximumSize = New Size(ContentWidth, 0)
      _status.Margin = New Padding(0, 8, 0, 8)
      _details.MaximumSize = New Size(ContentWidth, 0)
      _details.Margin = New Padding(0, 0, 0, 10)
      Dim stack As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown,
                                             .WrapContents = False}
      ' The top-down flow without wrapping keeps the four controls in a single column; the hidden
      ' ones take no space until shown.
      stack.Controls.AddRange({_status, _details, _notes, _progress})
      Body.Controls.Add(stack)

      ' The footer flows right to left: Close at the far right.
      _close = AddFooterButton(Tr("Close"), ButtonKind.Secondary)
      ' With this DialogResult and CancelButton, both the Close button and Escape end the dialog
      ' with Cancel without needing a click handler.
      _close.DialogResult = DialogResult.Cancel
      CancelButton = _close
      _skip = AddFooterButton(Tr("Skip this version"), ButtonKind.Secondary)
      AddHandler _skip.Click, AddressOf SkipClicked
      _install = AddFooterButton(Tr("Download and install"), ButtonKind.Primary, ChrW(&HE896))
      AddHandler _install.Click, AddressOf InstallClicked
      ' Hidden until ShowUpdate runs, so Skip and Install can never be clicked while _info is
      ' still Nothing.
      _install.Visible = False
      _skip.Visible = False
      If info IsNot Nothing Then ShowUpdate()
   End Sub

   ''' <summary>
   ''' The check runs only after the window is visible, so "Checking for updates…" is on screen
   ''' while the request is out.
   ''' </summary>
   Protected Overrides Async Sub OnShown(e As EventArgs)
      MyBase.OnShown(e)
      ' An update passed to the constructor is already shown, so no check is made.
      If _info IsNot Nothing Then Return
      _status.Text = Tr("Checking for updates…")
      Try
         _info = Await UpdateService.CheckAsync(_cancel.Token)
      Catch ex As Exception
         Log.Warn("Update check: " & ex.Message)
         ' Closing the window cancels the token, so the check can fail after the controls are
         ' gone; the IsDisposed test keeps the handler from touching them.
         If IsDisposed Then Return
         ShowProblem(Tr("The check for updates failed: {0}", ex.Message))
         Return
      End Try
      If IsDisposed Then Return
      ' CheckAsync returns Nothing when the published version is not newer than the running one.
      If _info Is Nothing Then
         _status.Text = Tr("You have the newest version ({0}).", UpdateService.CurrentVersionText)
      Else
         ShowUpdate()
      End If
   End Sub

   Private Sub ShowUpdate()
      _status.Text = Tr("Version {0} is available.", _info.VersionText)
      ' Size is in bytes and is divided by 1048576 into megabytes with one decimal in the user's
      ' culture; for example 15728640 bytes gives "15.0" and 5000 bytes gives "0.0".
      _details.Text = Tr("Released: {0}", _info.Released) & Environment.NewLine &
                      Tr("Size: {0} MB", (_info.Size / 1048576.0).ToString("0.0", Globalization.CultureInfo.CurrentCulture))
      _notes.Text = _info.Notes
      ' In Visual Basic a Nothing string compares equal to "", so missing notes hide the box just
      ' like empty ones.
      _notes.Visible = _info.Notes <> ""
      _install.Visible = True
      _skip.Visible = True
   End Sub

   Private Sub ShowProblem(text As String)
      _status.Text = text
      ' Uses the same colour as the highest grade; the tests find shown problems by this colour.
      _status.ForeColor = Conditions.GradeColour(4)
   End Sub

   Private Sub SkipClicked(sender As Object, e As EventArgs)
      ' The start-up check then opens no dialog for this version; the chip still tells of it.
      Program.Settings.UpdateSkipVersion = _info.VersionText
      Program.SaveSettingsQuietly()
      Close()
   End Sub

   Private Async Sub InstallClicked(sender As Object, e As EventArgs)
      ' Both buttons stay disabled while the download runs, so a second click cannot start another
      ' download into the same file; every failure path enables them again.
      _install.Enabled = False
      _skip.Enabled = False
      _progress.Value = 0
      _progress.Visible = True
      _status.ForeColor = Theme.Ink
      _status.Text = Tr("Downloading version {0}…", _info.VersionText)
      ' Path.GetFileName keeps only the name part of the published file name, so a value such as
      ' "a/b/setup.exe" still lands as "setup.exe" in the program's own temp subfolder.
      Dim installer = Path.Combine(Path.GetTempPath(), "LanviMex", Path.GetFileName(_info.FileName))
      Try
         ' The Progress object is created on the window's thread, so each report is posted back to
         ' that thread and the lambda may set the bar directly.
         Await DownloadAsync(_info, installer, New Progress(Of Integer)(Sub(p) _progress.Value = p), _cancel.Token)
      Catch ex As Exception
         Log.Warn("Update download: " & ex.Message)
         ' A download cancelled by closing the window also arrives here; after disposal nothing
         ' more is shown.
         If IsDisposed Then Return
         ShowProblem(Tr("The download failed: {0}", ex.Message))
         _install.Enabled = True
         _skip.Enabled = True
         Return
      End Try
      Try
         Log.Info("Starting the installer " & installer)
         ' UseShellExecute lets the operating system open the downloaded file as it would when the
         ' file is opened from a file manager.
         Process.Start(New ProcessStartInfo(installer) With {.UseShellExecute = True})
      Catch ex As Exception
         Log.Error("Starting the installer", ex)
         ShowProblem(Tr("The installer could not be started: {0}", ex.Message))
         _install.Enabled = True
         _skip.Enabled = True
         Return
      End Try
      ' The installer replaces the program's files, so the program ends.
      Application.Exit()
   End Sub

   ''' <summary>Downloads the installer of an update to a file, reporting the percentage done, and
   ''' checks its size and SHA-256; a file that does not match is deleted and the call throws.</summary>
   Public Shared Async Function DownloadAsync(info As UpdateInfo, installer As String, progress As IProgress(Of Integer),
                                              token As CancellationToken) As Task
      ' Creates the temp subfolder on first use; an existing folder is left as it is.
      Directory.CreateDirectory(Path.GetDirectoryName(installer))
      Using client As New HttpClient()
         ' ResponseHeadersRead returns as soon as the headers arrive, so the body is read from the
         ' stream chunk by chunk below and progress can be reported while it comes in.
         Using response = Await client.GetAsync(info.DownloadUrl, HttpCompletionOption.ResponseHeadersRead, token)
            response.EnsureSuccessStatusCode()
            Using source = Await response.Content.ReadAsStreamAsync(), target = File.Create(installer)
               ' The upper bound 81919 gives an 81920-byte buffer.
               Dim buffer(81919) As Byte
               Dim done As Long
               Do
                  Dim count = Await source.ReadAsync(buffer, 0, buffer.Length, token)
                  If count = 0 Then Exit Do
                  Await target.WriteAsync(buffer, 0, count, token)
                  done += count
                  ' Integer percentage of the published size, for example 2500 of 5000 bytes gives
                  ' 50; Min keeps it at 100 if more bytes arrive than published, and a size of 0
                  ' or less sends no reports; a Nothing progress is allowed.
                  If info.Size > 0 Then progress?.Report(CInt(Math.Min(100, done * 100 \ info.Size)))
               Loop
            End Using
         End Using
      End Using
      ' Runs after the Using blocks have closed the file, so the size and hash see all written
      ' bytes and the delete is not blocked by an open handle; a wrong size short-circuits before
      ' the hash is computed.
      If New FileInfo(installer).Length <> info.Size OrElse
         Not String.Equals(UpdateService.Sha256Of(installer), info.Sha256, StringComparison.OrdinalIgnoreCase) Then
         File.Delete(installer)
         Throw New InvalidDataException(Tr("The downloaded file is damaged (its size or checksum is not the published one) and was deleted."))
      End If
   End Function

   Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
      ' A check or download still running stops with the window.
      _cancel.Cancel()
      ' The cancel comes before the base call, so a running check or download ends together with
      ' the window.
      MyBase.OnFormClosed(e)
   End Sub
End Class
