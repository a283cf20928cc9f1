''' <summary>
''' Base of the main window's pages: a heading (title, subtitle and buttons at the right) above the
''' Content panel that each page fills. MainForm shows one page at a time and asks the current
''' one, through CanLeave, before another takes its place.
''' </summary>
Public Class PageBase
   Inherits UserControl

   Private ReadOnly _titleLabel As New Label With {.AutoSize = True, .Location = New Point(0, 0)}
   Private ReadOnly _subtitleLabel As New Label With {.AutoSize = True, .Location = New Point(2, 42)}
   Private ReadOnly _buttons As New FlowLayoutPanel With {
      .Dock = DockStyle.Right, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
      .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Padding = New Padding(0, 8, 0, 0)}

   ''' <summary>The panel the page fills, below the heading.</summary>
   Public ReadOnly Property Content As New Panel With {.Dock = DockStyle.Fill}

   ''' <summary>Set by MainForm once the page has been scaled to the display DPI.</summary>
   Public Property Scaled As Boolean

   ''' <summary>The help subject of the page.</summary>
   Public Property HelpTopic As String = ""

   Public Sub New()
      Dock = DockStyle.Fill
      BackColor = Theme.Canvas
      Padding = New Padding(24, 16, 24, 20)
      _titleLabel.Font = Theme.TitleFont
      _titleLabel.ForeColor = Theme.Ink
      _subtitleLabel.Font = Theme.BodyFont
      _subtitleLabel.ForeColor = Theme.Muted
      Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 80, .BackColor = Theme.Canvas}
      header.Controls.Add(_buttons)
      header.Controls.Add(_titleLabel)
      header.Controls.Add(_subtitleLabel)
      Content.BackColor = Theme.Canvas
      ' The fill panel is added first, so the heading docked at the top takes its place first.
      Controls.Add(Content)
      Controls.Add(header)
   End Sub

   Public Property Title As String
      Get
         Return _titleLabel.Text
      End Get
      Set(value As String)
         _titleLabel.Text = value
      End Set
   End Property

   Public Property Subtitle As String
      Get
         Return _subtitleLabel.Text
      End Get
      Set(value As String)
         _subtitleLabel.Text = value
      End Set
   End Property

   ''' <summary>Adds a button to the right of the heading; the first one added sits at the far right.</summary>
   Public Function AddHeaderButton(text As String, kind As ButtonKind, Optional glyph As String = "") As ModernButton
      Dim button = ModernButton.Create(text, kind, glyph)
      button.Margin = New Padding(10, 0, 0, 0)
      _buttons.Controls.Add(button)
      Return button
   End Function

   ''' <summary>False keeps the page on screen, for example over unsaved edits.</summary>
   Public Overridable Function CanLeave() As Boolean
      Return True
   End Function

   ''' <summary>Called each time the page has become the visible one.</summary>
   Public Overridable Sub OnShownPage()
   End Sub
End Class
