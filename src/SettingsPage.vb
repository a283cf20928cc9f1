''' <summary>
''' The settings page: general options, appearance and language, and the admin tools, one section
''' at a time. Save keeps the edits and Cancel drops them; both raise Finished, and MainForm
''' applies a new scheme or language by restarting the window.
''' </summary>
Public Class SettingsPage
   Inherits PageBase

   ''' <summary>
   ''' Every SettingsCard is built this wide, and each hint label wraps at this width so its text
   ''' stays inside its card.
   ''' </summary>
   Private Const ContentWidth As Integer = 560

   Private ReadOnly _main As MainForm
   ''' <summary>
   ''' This is the left column of section tabs. Each AddSection call adds one NavItem here, and the
   ''' items are stacked from top to bottom without wrapping.
   ''' </summary>
   Private ReadOnly _tabs As New FlowLayoutPanel With {
      .Dock = DockStyle.Left, .Width = 240, .FlowDirection = FlowDirection.TopDown, .WrapContents = False,
      .BackColor = Theme.Canvas, .Padding = New Padding(0, 6, 16, 0)}
   ''' <summary>
   ''' Holds the stack of one section at a time: SelectPage empties it and adds the chosen stack,
   ''' and AutoScroll lets a section taller than the window scroll.
   ''' </summary>
   Private ReadOnly _host As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Theme.Canvas}
   ''' <summary>
   ''' Both dictionaries use the same section names as keys: AddSection writes both, and SelectPage
   ''' reads both.
   ''' </summary>
   Private ReadOnly _sections As New Dictionary(Of String, Control)
   Private ReadOnly _sectionTabs As New Dictionary(Of String, NavItem)

   ''' <summary>
   ''' These initialisers run before the constructor body, so each box starts from the stored
   ''' setting; CanLeave compares the boxes back to those same settings to tell whether anything was
   ''' edited.
   ''' </summary>
   Private ReadOnly _remember As CheckBox = MakeOption(Tr("Open the last scale and grade viewed at start-up"), Program.Settings.RememberLastScale)
   Private ReadOnly _strip As CheckBox = MakeOption(Tr("Show the row of grade pictures under the picture"), Program.Settings.ShowGradeStrip)
   Private ReadOnly _updates As CheckBox = MakeOption(Tr("Check for updates at start-up"), Program.Settings.UpdateCheckAtStart)
   ''' <summary>
   ''' The chosen scheme is kept only in the tiles' Selected flags; SelectedScheme reads it from
   ''' them.
   ''' </summary>
   Private ReadOnly _tiles As New List(Of SchemeTile)
   Private ReadOnly _language As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 240,
                                                     .Font = Theme.BodyFont, .Margin = New Padding(0, 0, 0, 8)}

   ''' <summary>
   ''' saved is True only from SaveClicked; Cancel raises it with False and writes nothing.
   ''' </summary>
   Public Event Finished(sender As Object, saved As Boolean)

   Public Sub New(main As MainForm, startPage As String)
      _main = main
      Title = Tr("Settings")
      Subtitle = Tr("Options of the program for this user")
      ' The header flows right to left, so Save sits at the far right.
      With AddHeaderButton(Tr("Save"), ButtonKind.Primary, ChrW(&HE74E))
         AddHandler .Click, AddressOf SaveClicked
      End With
      With AddHeaderButton(Tr("Cancel"), ButtonKind.Secondary, ChrW(&HE711))
         AddHandler .Click, Sub() RaiseEvent Finished(Me, False)
      End With

      Dim checkNow = ModernButton.Create(Tr("Check for updates now"), ButtonKind.Secondary, ChrW(&HE895))
      checkNow.Margin = New Padding(0, 8, 0, 6)
      AddHandler checkNow.Click, Sub() _main.CheckForUpdates(Nothing, FindForm())
      ' Sections are added in the order general, appearance, admin, which is also the order of
      ' their tabs.
      AddSection("general", Tr("General"), ChrW(&HE713),
                 Section(Tr("Start-up"), _remember, _strip),
                 Section(Tr("Updates"), _updates, checkNow))

      Dim tileRow As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 0, 0, 6)}
      ' Exactly one tile starts Selected, the one matching the stored scheme; SelectedScheme needs
      ' a selected tile to exist.
      For Each scheme As ColourScheme In [Enum].GetValues(GetType(ColourScheme))
         Dim tile As New SchemeTile(scheme, SchemeTile.SchemeName(scheme)) With {
            .Selected = scheme = Program.Settings.ColourScheme, .Margin = New Padding(0, 0, 12, 0)}
         AddHandler tile.Click, AddressOf TileClicked
         _tiles.Add(tile)
         tileRow.Controls.Add(tile)
      Next
      For Each language As AppLanguage In Lang.Languages
         _language.Items.Add(Lang.LanguageName(language))
      Next
      ' If the stored language is not in the list, IndexOf gives -1, which leaves nothing
      ' selected; SelectedLanguage then falls back to the stored language.
      _language.SelectedIndex = Array.IndexOf(Lang.Languages, Program.Settings.Language)
      AddSection("appearance", Tr("Appearance and language"), ChrW(&HE790),
                 Section(Tr("Colour scheme"), tileRow),
                 Section(Tr("Language"), _language,
                         Hint(Tr("A new colour scheme or language is applied when you save: the window opens again with it."))))

      Dim admin = ModernButton.Create(Tr("Open Admin…"), ButtonKind.Secondary, ChrW(&HE72E))
      admin.Margin = New Padding(0, 4, 0, 6)
      AddHandler admin.Click, Sub() AdminDialog.ShowProtected(FindForm())
      AddSection("admin", Tr("Admin"), ChrW(&HE7EF),
                 Section(Tr("Admin"), Hint(Tr("Tools for the administrator, such as publishing an update. The administrator password is asked first.")), admin))

      ' The Fill host is added before the Left tab column, so the tabs are docked first and the
      ' host takes the remaining width.
      Content.Controls.Add(_host)
      Content.Controls.Add(_tabs)
      ' This runs after every section exists; an unknown startPage shows the general section.
      SelectPage(startPage)
   End Sub

   Public ReadOnly Property SelectedScheme As ColourScheme
      Get
         ' TileClicked keeps exactly one tile selected, so First finds it.
         Return _tiles.First(Function(t) t.Selected).Scheme
      End Get
   End Property

   Public ReadOnly Property SelectedLanguage As AppLanguage
      Get
         ' For example, SelectedIndex 1 returns Lang.Languages(1), and -1 returns the stored
         ' language.
         Return If(_language.SelectedIndex < 0, Program.Settings.Language, Lang.Languages(_language.SelectedIndex))
      End Get
   End Property

   ''' <summary>Shows a section by name ("general", "appearance", "admin"); any other name gives
   ''' the general one.</summary>
   Public Sub SelectPage(name As String)
      ' The dictionary compares names case-sensitively, so "Admin" counts as unknown and gives
      ' "general".
      If name Is Nothing OrElse Not _sections.ContainsKey(name) Then name = "general"
      For Each entry In _sectionTabs
         entry.Value.Selected = entry.Key = name
      Next
      ' Controls.Clear only takes the previous stack off the host and does not dispose it, so it
      ' can be shown again later.
      _host.Controls.Clear()
      _host.Controls.Add(_sections(name))
   End Sub

   ''' <summary>With unsaved edits, asks whether to discard them; keeping them stays on the page.</summary>
   Public Overrides Function CanLeave() As Boolean
      ' When all five values match the stored settings, the page is left without asking.
      If _remember.Checked = Program.Settings.RememberLastScale AndAlso
         _strip.Checked = Program.Settings.ShowGradeStrip AndAlso
         _updates.Checked = Program.Settings.UpdateCheckAtStart AndAlso
         SelectedScheme = Program.Settings.ColourScheme AndAlso
         SelectedLanguage = Program.Settings.Language Then Return True
      ' Button2 (No) is the default, so pressing Enter keeps the edits; only Yes lets the page be
      ' left.
      Return MessageDialog.Show(FindForm(), Tr("The settings have unsaved changes. Discard them?"), Tr("Settings"),
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                                MessageBoxDefaultButton.Button2) = DialogResult.Yes
   End Function

   Private Sub SaveClicked(sender As Object, e As EventArgs)
      ' The scheme and language are left to MainForm, which restarts the window when they change.
      Program.Settings.RememberLastScale = _remember.Checked
      Program.Settings.ShowGradeStrip = _strip.Checked
      Program.Settings.UpdateCheckAtStart = _updates.Checked
      ' Finished is raised after the settings have been stored.
      Program.SaveSettingsQuietly()
      RaiseEvent Finished(Me, True)
   End Sub

   Private Sub TileClicked(sender As Object, e As EventArgs)
      For Each tile In _tiles
         ' This is a reference test, so clicking the tile that is already selected leaves it
         ' selected.
         tile.Selected = tile Is sender
      Next
   End Sub

   Private Sub AddSection(name As String, text As String, glyph As String, ParamArray cards As Control())
      Dim stack As New FlowLayoutPanel With {
         .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoSize = True,
         .AutoSizeMode = AutoSizeMode.GrowAndShrink, .BackColor = Theme.Canvas, .Padding = New Padding(0, 6, 0, 0)}
      stack.Controls.AddRange(cards)
      _sections(name) = stack
      ' The tabs look like the items of the navigation rail.
      Dim tab As New NavItem(name, text, glyph, False) With {.Size = New Size(220, 44), .Margin = New Padding(0, 0, 0, 4)}
      ' The lambda captures this call's name, so each tab opens its own section.
      AddHandler tab.Click, Sub() SelectPage(name)
      _sectionTabs(name) = tab
      _tabs.Controls.Add(tab)
   End Sub

   Private Shared Function Section(title As String, ParamArray items As Control()) As Control
      Dim card As New SettingsCard(ContentWidth)
      Dim head = Theme.MakeSectionLabel(title)
      head.Margin = New Padding(0, 0, 0, 10)
      ' Brand.Accent reads the primary colour of the palette current at build time.
      head.ForeColor = Brand.Accent()
      card.Controls.Add(head)
      card.Controls.AddRange(items)
      Return card
   End Function

   Private Shared Function Hint(text As String) As Label
      Dim label = Theme.MakeLabel(text, True)
      ' A height of 0 leaves the height unlimited, so the AutoSize label grows downwards and wraps
      ' at ContentWidth.
      label.MaximumSize = New Size(ContentWidth, 0)
      label.Margin = New Padding(0, 0, 0, 8)
      Return label
   End Function

   Private Shared Function MakeOption(text As String, value As Boolean) As CheckBox
      Return New CheckBox With {.Text = text, .Checked = value, .AutoSize = True, .Font = Theme.BodyFont,
                                .Margin = New Padding(0, 0, 0, 8)}
   End Function
End Class
