Option Explicit On
Option Strict On
Option Infer On

Imports System.Drawing
Imports System.Windows.Forms

''' <summary>The Admin window – the command centre for things only an administrator (or a
''' development computer) does. For now it holds 'Publish update…' and the administrator
''' password, which may be changed here and set back to the built-in default.</summary>
Public NotInheritable Class AdminDialog
    Inherits DialogBase

    Private Const ContentWidth As Integer = 560

    ''' <summary>Opens the window (behind asking for the administrator password) as a modal
    ''' dialog in front of the owner.</summary>
    Public Shared Sub ShowProtected(owner As IWin32Window)
        ' If the password is not accepted, nothing is logged and no window is created.
        If PublishUpdateDialog.AskAdminPassword(owner, "Admin") Then
            Log.Info("Admin window opened")
            ' A form shown with ShowDialog is not disposed when it closes, so Using releases it
            ' once ShowDialog returns.
            Using dialog = New AdminDialog()
                dialog.ShowDialog(owner)
            End Using
        End If
    End Sub

    ' Opened only from ShowProtected, after the password has been entered.
    Private Sub New()
        SetTitle("Admin", "Tools for Minerex Software Solutions")
        ClientSize = New Size(680, 500)

        Dim actions = New FlowLayoutPanel With {
            .Dock = DockStyle.Top, .AutoSize = True, .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False, .BackColor = Theme.Surface, .Padding = New Padding(0, 8, 0, 0)
        }

        ' Releases: sets a new version and builds the files to upload.
        Dim publish = Button("Publish update…", ChrW(&HE896), Sub() PublishUpdateDialog.ShowUnlocked(Me),
                       ButtonKind.Primary)
        actions.Controls.Add(Section("Releases",
            Hint("Sets the new version, builds LanviMex and the installer, and writes the " &
                  "installer and update.json to upload to the update server. Only on the computer " &
                  "that builds the releases (with LanviMex.sln)."),
            Row(publish)))

        ' The administrator password: it may be changed here or set back to the built-in default.
        Dim change = Button("Change password…", ChrW(&HE72E), Sub() ChangePassword(), ButtonKind.Secondary)
        ' btnReset is ReadOnly, so it can only be assigned in this constructor, and it must be set
        ' before ShowPasswordState runs below. lblPassword already exists here, because field
        ' initialisers run before the rest of the constructor body.
        btnReset = Button("Use the built-in password", ChrW(&HE72C),
            Sub() ResetPassword(), ButtonKind.Secondary)
        ' A maximum height of 0 leaves the height unbounded while the width is held to
        ' ContentWidth.
        lblPassword.MaximumSize = New Size(ContentWidth, 0)
        lblPassword.Margin = New Padding(0, 0, 0, 10)
        actions.Controls.Add(Section("Security", lblPassword, Row(change, btnReset)))

        Body.Controls.Add(actions)

        Dim close = AddFooterButton("Close", ButtonKind.Secondary)
        ' Close returns Cancel, and as the CancelButton it is also triggered by Escape.
        close.DialogResult = DialogResult.Cancel
        CancelButton = close

        ' The label text and the reset button's visibility come from the stored setting before the
        ' window is first shown.
        ShowPasswordState()
    End Sub

    ' lblPassword and btnReset are kept as fields, since ShowPasswordState updates them
    ' after the password has been changed or reset.
    Private ReadOnly lblPassword As Label = Theme.MakeLabel("", True)
    Private ReadOnly btnReset As ModernButton

    Private Shared Function Section(title As String, ParamArray items As Control()) As Control
        Dim box = New SettingsCard(ContentWidth)
        Dim head = Theme.MakeSectionLabel(title)
        head.Margin = New Padding(0, 0, 0, 8)
        box.Controls.Add(head)
        For Each c In items
            box.Controls.Add(c)
        Next
        Return box
    End Function

    Private Shared Function Hint(text As String) As Label
        Dim label = Theme.MakeLabel(text, True)
        label.MaximumSize = New Size(ContentWidth, 0)
        label.Margin = New Padding(0, 0, 0, 10)
        Return label
    End Function

    ''' <summary>
    ''' With WrapContents on and the width capped at ContentWidth, buttons that do not fit move to a
    ''' new line.
    ''' </summary>
    Private Shared Function Row(ParamArray items As Control()) As Control
        Dim stack = New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True,
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = New Padding(0, 2, 0, 6), .MaximumSize = New Size(ContentWidth, 0),
            .BackColor = Theme.Surface
        }
        For Each c In items
            stack.Controls.Add(c)
        Next
        Return stack
    End Function

    Private Shared Function Button(text As String, glyph As String, click As Action,
                                   Optional kind As ButtonKind = ButtonKind.Secondary) As ModernButton
        Dim btn = ModernButton.Create(text, kind, glyph)
        btn.Margin = New Padding(0, 0, 10, 4)
        ' The sender and event arguments are dropped, because callers pass only a parameterless
        ' action.
        AddHandler btn.Click, Sub(s, e) click()
        Return btn
    End Function

    ' The administrator password: shown as its state – whether this computer uses the
    ' built-in default or its own; a reset back to the default is only needed when
    ' it had one of its own.
    Private Sub ShowPasswordState()
        Dim own = AdminSettings.Current.HasOwnPassword
        lblPassword.Text = If(own,
            "This computer uses its own administrator password (set with Change password).",
            "This computer uses the built-in administrator password. Change password sets " &
            "one for this computer only (kept in %AppData%\LanviMex\Admin.json).")
        ' A reset is offered only when this computer has its own password.
        btnReset.Visible = own
    End Sub

    ' One input of a new administrator password (PublishUpdateDialog.PasswordForm, the same
    ' look as the password query of the publishing).
    Private Function AskNew(prompt As String, problem As String) As String
        Using form = New PublishUpdateDialog.PasswordForm(
                "Change password", "New administrator password for this computer", prompt, problem)
            ' Nothing means the input was cancelled, and callers then stop without saving.
            If form.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            Return form.Password
        End Using
    End Function

    ' Both inputs in turn: at least six characters, and identically entered twice;
    ' a problem found is shown next to the input field.
    Private Sub ChangePassword()
        ' It is empty at first, so the first input shows no problem. After that it carries the
        ' reason the previous attempt failed.
        Dim problem = ""
        Do
            Dim password = AskNew(String.Format("New password (at least {0} characters)", AdminSettings.MinimumLength), problem)
            If password Is Nothing Then Return
            If password.Length < AdminSettings.MinimumLength Then
                problem = String.Format("The password must have at least {0} characters.", AdminSettings.MinimumLength)
                Continue Do
            End If
            ' The problem is passed empty, so an earlier length or mismatch message is not shown
            ' on the repeat input.
            Dim repeat = AskNew("Type the new password again", "")
            If repeat Is Nothing Then Return
            If repeat = password Then
                ' If the save fails, the method returns before ShowPasswordState, so the label
                ' keeps showing the previous state.
                Try
                    AdminSettings.Current.SetPassword(password)
                Catch ex As Exception
                    Log.Error("Admin password not saved", ex)
                    MessageDialog.Show(Me, "The password could not be saved." & Environment.NewLine &
                        Environment.NewLine & ex.Message, "Change password", MessageBoxButtons.OK,
                        MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    Return
                End Try
                Log.Info("Admin password changed")
                ShowPasswordState()
                MessageDialog.Show(Me, "The administrator password has been changed on this computer.",
                    "Change password", MessageBoxButtons.OK, MessageBoxIcon.Information,
                    MessageBoxDefaultButton.Button1)
                Return
            End If
            ' A mismatch starts over at the first input, so both entries must be typed again.
            problem = "The two passwords were not the same - please try again."
        Loop
    End Sub

    Private Sub ResetPassword()
        ' Anything but Yes, including closing the box, leaves the password unchanged.
        If MessageDialog.Show(Me, "Go back to the built-in administrator password on this computer?",
                              "Admin", MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                              MessageBoxDefaultButton.Button1) <> DialogResult.Yes Then Return
        Try
            ' If the reset throws, the state shown is not refreshed and the reset button stays
            ' visible.
            AdminSettings.Current.ResetPassword()
        Catch ex As Exception
            Log.Error("Admin password not reset", ex)
            MessageDialog.Show(Me, ex.Message, "Admin", MessageBoxButtons.OK, MessageBoxIcon.Error,
                               MessageBoxDefaultButton.Button1)
            Return
        End Try
        Log.Info("Admin password reset to the built-in one")
        ShowPasswordState()
    End Sub

End Class
