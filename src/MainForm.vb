Public Class MainForm
    Inherits Form

    Private ReadOnly _menu As New MenuStrip
    Private ReadOnly _nav As New NavRail
    Private ReadOnly _top As New TopBar
    Private ReadOnly _host As New Panel
    Private ReadOnly versionChip As New StatusChip With {.Cursor = Cursors.Hand, .TabStop = False}
    Private ReadOnly chipTip As New ToolTip
    Private ReadOnly schemePicker As New SchemePicker(Program.Settings.ColourScheme)
    Private ReadOnly cboLanguage As New ComboBox
    Private _syncingLanguage As Boolean

    Private ReadOnly _gradingPage As New GradingPage
    Private _infoPage As ScalesInfoPage
    Private _settingsPage As SettingsPage
    Private _current As PageBase
    Private _update As UpdateInfo

    Private Const NavScales As String = "scales"
    Private Const NavInfo As String = "info"
    Private Const NavFullScreen As String = "fullscreen"
    Private Const NavSettings As String = "settings"
    Private Const NavAbout As String = "about"

    Public Sub New()
        SuspendLayout()
        ' The form is laid out at 96 DPI. Dpi scaling enlarges it to the display DPI; pages are
        ' scaled separately when first shown.
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        Text = Program.ProductTitle
        Icon = Program.AppIcon
        Font = Theme.BodyFont
        BackColor = Theme.Canvas
        MinimumSize = New Size(960, 640)
        Size = New Size(1280, 840)
        StartPosition = FormStartPosition.CenterScreen
        KeyPreview = True

        BuildMainMenu()
        BuildNavigation()
        BuildTopBar()

        _host.Dock = DockStyle.Fill
        _host.BackColor = Theme.Canvas
        ' Docked controls are laid out from the last added to the first. The menu takes the top
        ' edge first, and the fill host, added first, gets what is left. Reordering these changes
        ' which bar spans the full width.
        Controls.Add(_host)
        Controls.Add(_top)
        Controls.Add(_nav)
        Controls.Add(_menu)
        MainMenuStrip = _menu
        ResumeLayout(False)

        AddHandler _gradingPage.SelectionChanged,
            Sub()
                RefreshHeading()
            End Sub
        AddHandler _gradingPage.FullScreenRequested,
            Sub()
                ShowFullScreen()
            End Sub
        ' Force is used because no page is current yet.
        ShowPage(_gradingPage, True)
        RefreshHeading()
        RefreshVersionChip()
    End Sub

    ' Builds the left navigation rail.
    Private Sub BuildNavigation()
        _nav.MarkTitle = "LanviMex"
        _nav.AddItem(NavScales, Lang.Tr("Grading scales"), ChrW(&HE80A), False, False)
        _nav.AddItem(NavFullScreen, Lang.Tr("Full screen"), ChrW(&HE8FF), False, True)
        _nav.AddItem(NavInfo, Lang.Tr("About the scales"), ChrW(&HE897), False, False)
        _nav.AddItem(NavSettings, Lang.Tr("Settings"), ChrW(&HE713), True, False)
        _nav.AddItem(NavAbout, Lang.Tr("About"), ChrW(&HE946), True, True)
        _nav.Logo = Program.LogoImage
        AddHandler _nav.ItemClicked,
            Sub(s, id)
                NavigateTo(id)
            End Sub
        AddHandler _nav.CollapsedChanged,
            Sub()
                ' Remember the collapse state for next launch.
                Program.Settings.NavCollapsed = _nav.Collapsed
                Program.SaveSettingsQuietly()
            End Sub
    End Sub

    ' Routes a navigation item to its destination.
    Private Sub NavigateTo(id As String)
        Select Case id
            Case NavScales
                ShowPage(_gradingPage)
            Case NavInfo
                ShowScalesInfo()
            Case NavFullScreen
                ShowFullScreen()
            Case NavSettings
                ShowSettings()
            Case NavAbout
                ShowAbout()
        End Select
    End Sub

    ' Builds the slim top bar: colour-scheme picker, language list,
    ' and version chip.
    Private Sub BuildTopBar()
        AddHandler _top.HeadingClicked,
            Sub()
                ShowPage(_gradingPage)
            End Sub

        ' Colour scheme, always visible. Choosing one applies
        ' everywhere straight away.
        schemePicker.Margin = New Padding(0, 3, 14, 0)
        AddHandler schemePicker.SchemeChosen,
            Sub(s, scheme)
                ApplyAppearance(scheme, Program.Settings.Language)
            End Sub
        _top.AddControl(schemePicker)

        ' Language picker - a globe glyph labels it without needing
        ' another row of words.
        Dim globe As New Label With {
            .AutoSize = True,
            .Margin = New Padding(0, 9, 4, 0),
            .ForeColor = Theme.Muted,
            .Text = If(Theme.IconFont Is Nothing, "", ChrW(&HE774)),
            .Font = If(Theme.IconFont, Theme.BodyFont)
        }
        _top.AddControl(globe)

        cboLanguage.DropDownStyle = ComboBoxStyle.DropDownList
        cboLanguage.Font = Theme.BodyFont
        cboLanguage.Width = 130
        cboLanguage.Margin = New Padding(0, 4, 6, 0)
        For Each language As AppLanguage In Lang.Languages
            cboLanguage.Items.Add(Lang.LanguageName(language))
        Next
        ' The index is set before the SelectedIndexChanged handler is attached, so filling the
        ' list never triggers a restart. If the saved language is not in Lang.Languages, IndexOf
        ' gives -1 and the list shows no selection.
        cboLanguage.SelectedIndex = Array.IndexOf(Lang.Languages, Program.Settings.Language)
        chipTip.SetToolTip(cboLanguage, Lang.Tr("Language"))
        AddHandler cboLanguage.SelectedIndexChanged,
            Sub()
                ' Selecting a language applies everywhere straight
                ' away - no settings page needed.
                If _syncingLanguage OrElse cboLanguage.SelectedIndex < 0 Then
                    Exit Sub
                End If
                ApplyAppearance(Program.Settings.ColourScheme, Lang.Languages(cboLanguage.SelectedIndex))
            End Sub
        _top.AddControl(cboLanguage)

        AddHandler versionChip.Click,
            Sub()
                ' The cached result is passed so the dialog shows what the background check found.
                ' The Help menu entry passes Nothing and checks again.
                CheckForUpdates(_update)
            End Sub
        _top.AddChip(versionChip)
    End Sub

    ' Applies a colour scheme and language. A change restarts the
    ' window, so that every control is built again with the new
    ' appearance and text.
    Private Sub ApplyAppearance(scheme As ColourScheme, language As AppLanguage)
        If scheme = Program.Settings.ColourScheme AndAlso
           language = Program.Settings.Language Then
            Exit Sub
        End If

        ' Leave any other page first. If it cannot be left, put the
        ' language list back to the current language.
        If _current IsNot _gradingPage AndAlso _current IsNot _infoPage AndAlso
           Not ShowPage(_gradingPage) Then
            ' The flag stops the SelectedIndexChanged handler from calling ApplyAppearance again
            ' while the list is put back.
            _syncingLanguage = True
            cboLanguage.SelectedIndex = Array.IndexOf(Lang.Languages, Program.Settings.Language)
            _syncingLanguage = False
            Exit Sub
        End If

        Program.Settings.ColourScheme = scheme
        Program.Settings.Language = language
        ' The new window reads this in RestoreWindowPlacement, so a maximised window stays
        ' maximised across the restart.
        Program.ResumeState = WindowState
        Program.SaveSettingsQuietly()
        ' The restart is posted rather than run here, because this runs inside a
        ' SelectedIndexChanged or SchemeChosen handler of a control that the restart tears down.
        ' The posted call runs only after that handler has returned.
        BeginInvoke(
            Sub()
                Program.RestartMainWindow(Me, scheme, language)
            End Sub)
    End Sub

    ' Builds the always-visible menu bar.
    Private Sub BuildMainMenu()
        _menu.Dock = DockStyle.Top
        _menu.Font = Theme.BodyFont
        _menu.Padding = New Padding(8, 3, 0, 3)
        _menu.GripStyle = ToolStripGripStyle.Hidden

        Dim fileMenu = TopMenu(Lang.Tr("File"))
        MenuItem(fileMenu, Lang.Tr("Exit"), Sub()
                                                Close()
                                            End Sub, "Alt+F4")

        Dim viewMenu = TopMenu(Lang.Tr("View"))
        MenuItem(viewMenu, Lang.Tr("Grading scales"), Sub()
                                                          ShowPage(_gradingPage)
                                                      End Sub)
        MenuItem(viewMenu, Lang.Tr("Full screen"), Sub()
                                                       ShowFullScreen()
                                                   End Sub, "F11")
        viewMenu.DropDownItems.Add(New ToolStripSeparator)
        MenuItem(viewMenu, Lang.Tr("Previous scale"), Sub()
                                                          StepCondition(-1)
                                                      End Sub, "↑")
        MenuItem(viewMenu, Lang.Tr("Next scale"), Sub()
                                                      StepCondition(1)
                                                  End Sub, "↓")
        MenuItem(viewMenu, Lang.Tr("Less severe"), Sub()
                                                       StepGrade(-1)
                                                   End Sub, "←")
        MenuItem(viewMenu, Lang.Tr("More severe"), Sub()
                                                       StepGrade(1)
                                                   End Sub, "→")
        viewMenu.DropDownItems.Add(New ToolStripSeparator)
        MenuItem(viewMenu, Lang.Tr("About the scales"), Sub()
                                                            ShowScalesInfo()
                                                        End Sub, "F1")

        Dim settingsMenu = TopMenu(Lang.Tr("Settings"))
        MenuItem(settingsMenu, Lang.Tr("Settings"), Sub()
                                                        ShowSettings()
                                                    End Sub, "Ctrl+,")
        settingsMenu.DropDownItems.Add(New ToolStripSeparator)
        MenuItem(settingsMenu, Lang.Tr("Appearance and language"),
            Sub()
                ShowSettings("appearance")
            End Sub)
        MenuItem(settingsMenu, Lang.Tr("Admin"), Sub()
                                                     ShowSettings("admin")
                                                 End Sub)

        Dim helpMenu = TopMenu(Lang.Tr("About"))
        MenuItem(helpMenu, Lang.Tr("About {0}", Program.ProductTitle), Sub()
                                                                              ShowAbout()
                                                                          End Sub)
        MenuItem(helpMenu, Lang.Tr("About the scales"), Sub()
                                                            ShowScalesInfo()
                                                        End Sub)
        MenuItem(helpMenu, Lang.Tr("Licence agreement"), Sub()
                                                             Using eula As New EulaForm
                                                                 eula.ShowDialog(Me)
                                                             End Using
                                                         End Sub)
        helpMenu.DropDownItems.Add(New ToolStripSeparator)
        MenuItem(helpMenu, Lang.Tr("Check for updates"), Sub()
                                                             CheckForUpdates()
                                                         End Sub)
        MenuItem(helpMenu, "www.minerex-software-solutions.com", Sub()
                                                                     Program.OpenUrl("https://www.minerex-software-solutions.com")
                                                                 End Sub)

        ' Give the menu bar the shared themed drop-downs and the
        ' surface colour.
        Theme.StyleMenu(_menu)
        _menu.BackColor = Theme.Surface
    End Sub

    ' Adds a top-level menu.
    Private Function TopMenu(text As String) As ToolStripMenuItem
        Dim item As New ToolStripMenuItem(text)
        _menu.Items.Add(item)
        Return item
    End Function

    ' Adds a single menu item that runs an action when clicked.
    Private Function MenuItem(parent As ToolStripMenuItem, text As String, action As Action, Optional shortcut As String = "") As ToolStripMenuItem
        ' The shortcut text is only shown beside the item; it does not bind a key.
        Dim item As New ToolStripMenuItem(text) With {
            .ShortcutKeyDisplayString = shortcut
        }
        AddHandler item.Click,
            Sub(sender, e)
                ' An exception from any menu action is reported here instead of escaping the Click
                ' event.
                Try
                    action()
                Catch ex As Exception
                    Program.ShowError(ex)
                End Try
            End Sub
        parent.DropDownItems.Add(item)
        Return item
    End Function

    ' Moves the selected condition by one and returns to the grading
    ' page if necessary.
    Private Sub StepCondition(delta As Integer)
        ' If the current page refuses to be left, the selection does not move.
        If ShowPage(_gradingPage) Then
            _gradingPage.SetSelection(_gradingPage.ConditionIndex + delta, _gradingPage.Grade, False)
        End If
    End Sub

    ' Moves the selected grade by one and returns to the grading page
    ' if necessary.
    Private Sub StepGrade(delta As Integer)
        If ShowPage(_gradingPage) Then
            _gradingPage.SetSelection(_gradingPage.ConditionIndex, _gradingPage.Grade + delta, False)
        End If
    End Sub

    ' Makes page the visible page. Returns False (with force false)
    ' if the current page has unsaved changes and the user chose not
    ' to leave it.
    Private Function ShowPage(page As PageBase, Optional force As Boolean = False) As Boolean
        If page Is _current Then
            Return True
        End If
        ' Force skips the unsaved-changes check on the page being left.
        If Not force AndAlso _current IsNot Nothing AndAlso Not _current.CanLeave() Then
            Return False
        End If

        Dim previous As PageBase = _current
        _host.SuspendLayout()
        ' A page has no parent on first display, and again after it has been removed. The Scaled
        ' flag keeps a re-added page from being scaled twice. For example, at 144 DPI the factor
        ' is 1.5. At 96 DPI the factor is 1.0 and no scaling is done.
        If page.Parent Is Nothing Then
            ' Bring the page to the display DPI exactly once: it is
            ' laid out at 96 DPI.
            Dim factor As Single = DeviceDpi / 96.0F
            If Not page.Scaled AndAlso Math.Abs(factor - 1.0F) > 0.01F Then
                page.Scale(New SizeF(factor, factor))
            End If
            page.Scaled = True

            _host.Controls.Add(page)
            Theme.StyleStandardControls(page)
        End If
        ' The new page is on top before the old one is hidden, so the host never shows an empty
        ' area between them.
        page.Visible = True
        page.BringToFront()
        If previous IsNot Nothing Then
            previous.Visible = False
        End If

        _current = page
        _host.ResumeLayout(True)

        ' Keep the navigation rail in step with what is on screen.
        _nav.SelectedId = If(page Is _gradingPage, NavScales,
                             If(page Is _infoPage, NavInfo,
                                If(TypeOf page Is SettingsPage, NavSettings, "")))

        ' Called after the page is current and laid out.
        page.OnShownPage()

        ' A settings page that has been left is removed and disposed.
        If previous IsNot Nothing AndAlso previous Is _settingsPage Then
            CloseSettingsPage()
        End If
        Return True
    End Function

    ' Disposes the settings page once it is off display.
    Private Sub CloseSettingsPage()
        ' Clear the field before removing the page, so anything that runs meanwhile sees no
        ' settings page open.
        Dim finished As SettingsPage = _settingsPage
        _settingsPage = Nothing
        If finished IsNot Nothing Then
            ' Detaching first means a late Finished from this page can no longer reach
            ' SettingsFinished.
            RemoveHandler finished.Finished, AddressOf SettingsFinished
            _host.Controls.Remove(finished)
            ' Disposal is posted so that any event of this page still on the call stack can finish
            ' first.
            BeginInvoke(Sub()
                            finished.Dispose()
                        End Sub)
        End If
    End Sub


    ' Shows the scales information page, built on first use.
    Friend Sub ShowScalesInfo()
        If _infoPage Is Nothing Then
            _infoPage = New ScalesInfoPage
            AddHandler _infoPage.ConditionChosen,
                Sub(s, index)
                    ' A negative index still returns to the grading page but leaves the selection
                    ' as it is.
                    If ShowPage(_gradingPage) AndAlso index >= 0 Then
                        _gradingPage.SetSelection(index, _gradingPage.Grade, False)
                    End If
                End Sub
        End If
        ShowPage(_infoPage)
    End Sub

    ' Shows the About dialog.
    Friend Sub ShowAbout()
        Using dlg As New AboutForm
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ' Shows the current condition full screen, on the screen this
    ' window is on.
    Friend Sub ShowFullScreen()
        If ShowPage(_gradingPage) Then
            ' The full-screen form opens on the monitor showing this window.
            Using full As New FullScreenForm(_gradingPage, Screen.FromControl(Me))
                full.ShowDialog(Me)
            End Using
        End If
    End Sub

    ' Refreshes the slim top bar for the condition and grade in
    ' view, and the window title.
    Private Sub RefreshHeading()
        Dim condition As Condition = _gradingPage.Condition
        Dim grade As Integer = _gradingPage.Grade
        _top.SetHeading(condition.Name, Conditions.GradeText(grade),
                        grade.ToString(Globalization.CultureInfo.CurrentCulture),
                        Conditions.GradeColour(grade))
        Text = $"{Conditions.Caption(condition, grade)} - {Program.ProductTitle}"
    End Sub

    ' Shows the version number in the top bar.
    Private Sub RefreshVersionChip()
        If _update IsNot Nothing Then
            versionChip.Text = Lang.Tr("Update {0} available", _update.VersionText)
            versionChip.State = ChipState.Warning
            chipTip.SetToolTip(versionChip,
                Lang.Tr("Click to install the new version."))
        Else
            versionChip.Text = Lang.Tr("Version {0}", UpdateService.CurrentVersionText)
            versionChip.State = ChipState.Neutral
            chipTip.SetToolTip(versionChip,
                Lang.Tr("Click to check for updates."))
        End If
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Theme.ApplyTitleBar(Me)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        Theme.StyleStandardControls(Me)
        MyBase.OnLoad(e)
        RestoreWindowPlacement()
        _nav.Collapsed = Program.Settings.NavCollapsed
    End Sub

    ' Restores the window size and position from the settings. A
    ' window position is only honoured if it is still on a screen:
    ' the monitor may have been disconnected since it was saved. A
    ' window handed over by a restart keeps its maximised state from
    ' that hand-over rather than the saved one.
    Private Sub RestoreWindowPlacement()
        Dim [resume] As FormWindowState? = Program.ResumeState
        ' Cleared once read, so a later normal launch falls back to the saved WindowMaximised
        ' flag.
        Program.ResumeState = Nothing

        Dim savedBounds As Rectangle = Program.Settings.WindowBounds
        ' An empty rectangle means no bounds were ever saved. Saved bounds are used only if at
        ' least 200 by 150 pixels of them lie on one screen's working area. For example, a 1280 by
        ' 840 window with only a 100 pixel wide strip still on screen keeps the centred start
        ' position.
        If Not savedBounds.IsEmpty AndAlso Screen.AllScreens.Any(
            Function(s)
                Return s.WorkingArea.IntersectsWith(savedBounds) AndAlso
                Rectangle.Intersect(s.WorkingArea, savedBounds).Width >= 200 AndAlso
                Rectangle.Intersect(s.WorkingArea, savedBounds).Height >= 150
            End Function) Then
            ' Manual start position keeps the saved location; otherwise the window would be
            ' centred.
            StartPosition = FormStartPosition.Manual
            Bounds = savedBounds
        End If
        ' After a restart, the handed-over state wins over the saved one, even when it is Normal.
        If [resume].HasValue Then
            If [resume].Value = FormWindowState.Maximized Then
                WindowState = FormWindowState.Maximized
            End If
        ElseIf Program.Settings.WindowMaximised Then
            WindowState = FormWindowState.Maximized
        End If
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        SplashForm.Finish(Me, False)
        CheckForUpdatesInBackground()
    End Sub

    ' Handles the shortcut keys. Returns True to mark the key as
    ' handled.
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message,
                                               keyData As Keys) As Boolean
        ' Handled here so these keys work whichever control has focus.
        Select Case keyData
            Case Keys.F1
                ShowScalesInfo()
                Return True
            Case Keys.F11
                ShowFullScreen()
                Return True
            Case Keys.Control Or Keys.Oemcomma   ' Ctrl+, the settings shortcut
                ShowSettings()
                Return True
            Case Keys.Control Or Keys.Shift Or Keys.U   ' Ctrl+Shift+U
                ' This shortcut has no menu entry.
                PublishUpdateDialog.ShowProtected(Me)
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' A page with unsaved changes that the user chose to keep holds
        ' the window open.
        If e.CloseReason = CloseReason.UserClosing AndAlso
           _current IsNot Nothing AndAlso Not _current.CanLeave() Then
            e.Cancel = True
            Exit Sub
        End If
        MyBase.OnFormClosing(e)

        ' A FormClosing handler run by the base call may still have cancelled the close.
        If Not e.Cancel Then
            Dim settings As AppSettings = Program.Settings
            settings.WindowMaximised = (WindowState = FormWindowState.Maximized)
            ' RestoreBounds is where the window sits when it is not
            ' maximised; when it is maximised Bounds is the screen.
            Dim rect As Rectangle = If(WindowState = FormWindowState.Normal, Bounds, RestoreBounds)
            ' A zero-sized rectangle is not stored, so the last good bounds are kept.
            If rect.Width > 0 AndAlso rect.Height > 0 Then
                settings.WindowBounds = rect
            End If
            Program.SaveSettingsQuietly()
        End If
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The tooltip is not a child control, so disposing the form does not dispose it.
        chipTip.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

    ' Shows the settings page. A page with unsaved edits that the
    ' user chose to keep is not replaced.
    Friend Sub ShowSettings(Optional startPage As String = "")
        If _settingsPage Is Nothing Then
            ' A new settings page is built only once the current page agrees to be left. Force
            ' then avoids asking twice.
            If _current Is Nothing OrElse _current.CanLeave() Then
                _settingsPage = New SettingsPage(Me, startPage)
                AddHandler _settingsPage.Finished, AddressOf SettingsFinished
                ShowPage(_settingsPage, True)
            End If
        ElseIf ShowPage(_settingsPage) AndAlso startPage <> "" Then
            ' Already open: switch to the requested section.
            _settingsPage.SelectPage(startPage)
        End If
    End Sub

    Private Sub SettingsFinished(sender As Object, saved As Boolean)
        Dim finished As SettingsPage = _settingsPage
        ' A second Finished, or one raised after the page was closed, finds the field empty and
        ' does nothing.
        If finished Is Nothing Then
            Exit Sub
        End If
        ' Read the choices before the page is disposed further down.
        Dim scheme As ColourScheme = finished.SelectedScheme
        Dim language As AppLanguage = finished.SelectedLanguage
        _settingsPage = Nothing
        RemoveHandler finished.Finished, AddressOf SettingsFinished
        ' Force skips CanLeave, since the settings page is the one asking to close. _settingsPage
        ' is already Nothing here, so ShowPage does not see it as the settings page and does not
        ' call CloseSettingsPage. It is removed and disposed by hand below.
        ShowPage(_gradingPage, True)
        _host.Controls.Remove(finished)
        BeginInvoke(Sub()
                        finished.Dispose()
                    End Sub)
        If saved Then
            ' Let the grading page pick up the saved settings.
            _gradingPage.ApplySettings()

            ' A changed appearance or language is built in when the
            ' window opens, so the window is restarted.
            If scheme <> Program.Settings.ColourScheme OrElse
               language <> Program.Settings.Language Then
                Program.Settings.ColourScheme = scheme
                Program.Settings.Language = language
                Program.ResumeState = WindowState
                Program.SaveSettingsQuietly()
                Program.RestartMainWindow(Me, scheme, language)
            End If
        End If
    End Sub

    ' Shows the update dialog. When a result is already at hand it is
    ' passed in and nothing is polled again.
    Friend Sub CheckForUpdates(Optional info As UpdateInfo = Nothing,
                               Optional owner As IWin32Window = Nothing)
        Using dlg As New UpdateDialog(info)
            dlg.ShowDialog(If(owner, Me))
        End Using
    End Sub

    ' Checks for an update in the background when the check at start-up
    ' is switched on. A version other than the one the user skipped
    ' is offered in the update dialog.
    Private Async Sub CheckForUpdatesInBackground()
        ' Started from OnShown without being awaited, so start-up does not wait for the check.
        If Not Program.Settings.UpdateCheckAtStart Then
            Exit Sub
        End If
        Dim info As UpdateInfo
        Try
            info = Await UpdateService.CheckAsync(Threading.CancellationToken.None)
        Catch ex As Exception
            Log.Warn("Update check at start-up: " & ex.Message)
            Exit Sub
        End Try
        ' The request cannot be cancelled, so the window may have closed while it ran. The code
        ' resumes on the UI thread, where these checks are reliable.
        If info Is Nothing OrElse IsDisposed OrElse Not Visible Then
            Exit Sub
        End If
        _update = info
        RefreshVersionChip()
        ' The chip still shows a skipped version. Only the automatic dialog is suppressed. The
        ' comparison ignores case.
        If String.Equals(info.VersionText, Program.Settings.UpdateSkipVersion,
                         StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If

        ' Wait while other windows are open, so the dialog does not
        ' get in the way.
        While OwnedForms.Length > 0 OrElse Application.OpenForms.Count > 1
            Await Task.Delay(2000)
            If IsDisposed OrElse Not Visible Then
                Exit Sub
            End If
        End While
        CheckForUpdates(info)
    End Sub
End Class
