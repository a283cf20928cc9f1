Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Runtime.InteropServices

''' <summary>The three colour schemes the user chooses between.</summary>
Public Enum ColourScheme
   Light
   Dark
   Blue
End Enum

''' <summary>The colours of one scheme.</summary>
Public NotInheritable Class Palette
   Public Property Canvas As Color
   Public Property Surface As Color
   Public Property SurfaceAlt As Color
   Public Property Ink As Color
   Public Property Muted As Color
   Public Property Border As Color
   Public Property Primary As Color
   Public Property PrimarySoft As Color
   Public Property HeaderBack As Color
   Public Property HeaderFore As Color
   ''' <summary>
   ''' Only DarkPalette sets this flag; ApplyTitleBar reads it.
   ''' </summary>
   Public Property IsDark As Boolean
End Class

''' <summary>
''' The look of the whole program: the palette of the current scheme, the fonts, and helpers that
''' put them onto controls. Windows read it when they are built, so a change of scheme restarts
''' the main window (Program.RestartMainWindow).
''' </summary>
Public Module Theme
   ''' <summary>
   ''' Each palette is one shared instance: PaletteFor returns these same objects, so changing a
   ''' property of one changes it for everything that uses that scheme.
   ''' </summary>
   Private ReadOnly LightPalette As New Palette With {
      .Canvas = Color.FromArgb(&HF3, &HF5, &HF8), .Surface = Color.White,
      .SurfaceAlt = Color.FromArgb(&HF8, &HF9, &HFB), .Ink = Color.FromArgb(&H1F, &H29, &H33),
      .Muted = Color.FromArgb(&H6B, &H77, &H85), .Border = Color.FromArgb(&HDD, &HE2, &HE8),
      .Primary = Color.FromArgb(&HB, &H6B, &HCB), .PrimarySoft = Color.FromArgb(&HE3, &HEE, &HFA),
      .HeaderBack = Color.White, .HeaderFore = Color.FromArgb(&H1F, &H29, &H33)}
   Private ReadOnly DarkPalette As New Palette With {
      .Canvas = Color.FromArgb(&H16, &H19, &H1D), .Surface = Color.FromArgb(&H1F, &H23, &H28),
      .SurfaceAlt = Color.FromArgb(&H25, &H2A, &H30), .Ink = Color.FromArgb(&HE6, &HED, &HF3),
      .Muted = Color.FromArgb(&H9A, &HA5, &HB1), .Border = Color.FromArgb(&H35, &H3B, &H43),
      .Primary = Color.FromArgb(&H4C, &H9A, &HFF), .PrimarySoft = Color.FromArgb(&H1E, &H33, &H50),
      .HeaderBack = Color.FromArgb(&H1F, &H23, &H28), .HeaderFore = Color.FromArgb(&HE6, &HED, &HF3),
      .IsDark = True}
   Private ReadOnly BluePalette As New Palette With {
      .Canvas = Color.FromArgb(&HEA, &HF1, &HF8), .Surface = Color.White,
      .SurfaceAlt = Color.FromArgb(&HF4, &HF8, &HFC), .Ink = Color.FromArgb(&H10, &H23, &H3A),
      .Muted = Color.FromArgb(&H5A, &H6F, &H86), .Border = Color.FromArgb(&HC9, &HD8, &HE8),
      .Primary = Color.FromArgb(&HF, &H5F, &HA8), .PrimarySoft = Color.FromArgb(&HDC, &HEA, &HF8),
      .HeaderBack = Color.FromArgb(&HF, &H4C, &H81), .HeaderFore = Color.White}

   ''' <summary>Light until SetScheme is called, so the splash screen has colours too.</summary>
   Public ReadOnly Property Current As Palette = LightPalette

   Public Sub SetScheme(scheme As ColourScheme)
      ' This writes the backing field of the read-only property. Later reads get the new colours,
      ' but controls already built keep the ones they copied.
      _Current = PaletteFor(scheme)
   End Sub

   Public Function PaletteFor(scheme As ColourScheme) As Palette
      ' Light and any value outside the enum both fall into Case Else and get the light palette.
      Select Case scheme
         Case ColourScheme.Dark : Return DarkPalette
         Case ColourScheme.Blue : Return BluePalette
         Case Else : Return LightPalette
      End Select
   End Function

   ''' <summary>
   ''' These shorthands read Current on every call, so after SetScheme they return the new scheme's
   ''' colours.
   ''' </summary>
   Public ReadOnly Property Canvas As Color
      Get
         Return Current.Canvas
      End Get
   End Property
   Public ReadOnly Property Surface As Color
      Get
         Return Current.Surface
      End Get
   End Property
   Public ReadOnly Property SurfaceAlt As Color
      Get
         Return Current.SurfaceAlt
      End Get
   End Property
   Public ReadOnly Property Ink As Color
      Get
         Return Current.Ink
      End Get
   End Property
   Public ReadOnly Property Muted As Color
      Get
         Return Current.Muted
      End Get
   End Property
   Public ReadOnly Property Border As Color
      Get
         Return Current.Border
      End Get
   End Property
   Public ReadOnly Property Primary As Color
      Get
         Return Current.Primary
      End Get
   End Property

   ''' <summary>
   ''' The fonts are created once, shared by every control that uses them, and are the same in every
   ''' scheme.
   ''' </summary>
   Public ReadOnly BodyFont As New Font("Segoe UI", 10.0F)
   Public ReadOnly SmallFont As New Font("Segoe UI", 9.0F)
   Public ReadOnly StrongFont As New Font("Segoe UI", 10.0F, FontStyle.Bold)
   Public ReadOnly SectionFont As New Font("Segoe UI", 12.0F, FontStyle.Bold)
   Public ReadOnly TitleFont As New Font("Segoe UI", 18.0F)

   ''' <summary>
   ''' This flag records that the search has been done, so a missing font is looked up only once and
   ''' the Nothing result is kept.
   ''' </summary>
   Private _iconFontLooked As Boolean
   Private _iconFont As Font

   ''' <summary>The Windows icon font where one is installed, else Nothing (the glyphs are then
   ''' left out).</summary>
   Public ReadOnly Property IconFont As Font
      Get
         If Not _iconFontLooked Then
            _iconFontLooked = True
            Using installed As New InstalledFontCollection()
               ' Whichever of the two names comes first in the collection is used, and the font is
               ' then created by that name at 11 pt.
               Dim family = installed.Families.FirstOrDefault(
                  Function(f) f.Name = "Segoe Fluent Icons" OrElse f.Name = "Segoe MDL2 Assets")
               If family IsNot Nothing Then _iconFont = New Font(family.Name, 11.0F)
            End Using
         End If
         Return _iconFont
      End Get
   End Property

   Public Function RoundedRect(r As RectangleF, radius As Single) As GraphicsPath
      Dim path As New GraphicsPath()
      ' d is the corner diameter, capped by the shorter side. For example, an 80 x 25 rectangle
      ' with radius 12.5 or with radius 50 both give d = 25, which makes semicircular ends.
      Dim d = Math.Min(radius * 2, Math.Min(r.Width, r.Height))
      ' A zero or negative radius gives a plain rectangle.
      If d <= 0 Then
         path.AddRectangle(r)
         Return path
      End If
      ' The arcs go clockwise, starting at the top-left corner at 180°, and CloseFigure joins them
      ' with straight edges.
      path.AddArc(r.X, r.Y, d, d, 180, 90)
      path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
      path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
      path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
      path.CloseFigure()
      Return path
   End Function

   ''' <summary>The first colour that is not transparent up the control's parents.</summary>
   Public Function BackgroundBehind(control As Control) As Color
      Dim parent = control.Parent
      While parent IsNot Nothing
         ' Testing for A = 255 skips transparent and half-transparent parents; with no opaque
         ' parent, or no parent at all, the result is the current Canvas.
         If parent.BackColor.A = 255 Then Return parent.BackColor
         parent = parent.Parent
      End While
      Return Canvas
   End Function

   ''' <summary>A wrapping text label; muted ones are hints in the smaller font.</summary>
   Public Function MakeLabel(text As String, muted As Boolean) As Label
      ' Theme.Muted is written in full because the parameter named muted hides the property.
      Return New Label With {.Text = text, .AutoSize = True,
                             .Font = If(muted, SmallFont, BodyFont),
                             .ForeColor = If(muted, Theme.Muted, Ink)}
   End Function

   Public Function MakeSectionLabel(text As String) As Label
      Return New Label With {.Text = text, .AutoSize = True, .Font = SectionFont, .ForeColor = Ink}
   End Function

   ''' <summary>Gives a menu bar and all its drop-downs the palette.</summary>
   Public Sub StyleMenu(menu As MenuStrip)
      ' The colour table reads the palette when the menu is painted.
      menu.Renderer = New ToolStripProfessionalRenderer(New MenuColours())
      menu.ForeColor = Ink
      For Each item As ToolStripItem In menu.Items
         StyleMenuItem(item)
      Next
   End Sub

   ''' <summary>
   ''' This recurses through every drop-down level; items that are not menu items, such as
   ''' separators, get only the text colour.
   ''' </summary>
   Private Sub StyleMenuItem(item As ToolStripItem)
      item.ForeColor = Ink
      Dim menuItem = TryCast(item, ToolStripMenuItem)
      If menuItem Is Nothing Then Return
      menuItem.DropDown.BackColor = Surface
      For Each child As ToolStripItem In menuItem.DropDownItems
         StyleMenuItem(child)
      Next
   End Sub

   ''' <summary>Colours of the professional renderer taken from the palette.</summary>
   Private NotInheritable Class MenuColours
      Inherits ProfessionalColorTable

      ''' <summary>
      ''' The begin and end colours are the same, so the bar has no gradient.
      ''' </summary>
      Public Overrides ReadOnly Property MenuStripGradientBegin As Color
         Get
            Return Surface
         End Get
      End Property
      Public Overrides ReadOnly Property MenuStripGradientEnd As Color
         Get
            Return Surface
         End Get
      End Property
      Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
         Get
            Return Surface
         End Get
      End Property
      Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
         Get
            Return Surface
         End Get
      End Property
      Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
         Get
            Return Surface
         End Get
      End Property
      Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
         Get
            Return Surface
         End Get
      End Property
      Public Overrides ReadOnly Property MenuBorder As Color
         Get
            Return Border
         End Get
      End Property
      Public Overrides ReadOnly Property SeparatorDark As Color
         Get
            Return Border
         End Get
      End Property
      Public Overrides ReadOnly Property SeparatorLight As Color
         Get
            Return Surface
         End Get
      End Property
      ''' <summary>
      ''' Hover and press use PrimarySoft for both fill and border, so a highlighted item shows no
      ''' separate outline.
      ''' </summary>
      Public Overrides ReadOnly Property MenuItemBorder As Color
         Get
            Return Current.PrimarySoft
         End Get
      End Property
      Public Overrides ReadOnly Property MenuItemSelected As Color
         Get
            Return Current.PrimarySoft
         End Get
      End Property
      Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
         Get
            Return Current.PrimarySoft
         End Get
      End Property
      Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
         Get
            Return Current.PrimarySoft
         End Get
      End Property
      Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
         Get
            Return Current.PrimarySoft
         End Get
      End Property
      Public Overrides ReadOnly Property MenuItemPressedGradientMiddle As Color
         Get
            Return Current.PrimarySoft
         End Get
      End Property
      Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
         Get
            Return Current.PrimarySoft
         End Get
      End Property
   End Class

   ''' <summary>Puts the palette onto the plain framework controls below root; the program's own
   ''' controls draw themselves.</summary>
   Public Sub StyleStandardControls(root As Control)
      ' This recurses into every child, including the program's own controls, so framework
      ' controls nested inside them are styled too; controls of any other type are left unchanged.
      For Each child As Control In root.Controls
         If TypeOf child Is TextBox OrElse TypeOf child Is ComboBox OrElse TypeOf child Is ListBox Then
            child.BackColor = Surface
            child.ForeColor = Ink
         ElseIf TypeOf child Is CheckBox OrElse TypeOf child Is RadioButton Then
            child.ForeColor = Ink
         ElseIf TypeOf child Is LinkLabel Then
            With DirectCast(child, LinkLabel)
               .LinkColor = Primary
               .ActiveLinkColor = Primary
               .VisitedLinkColor = Primary
            End With
         End If
         StyleStandardControls(child)
      Next
   End Sub

   <DllImport("dwmapi.dll")>
   Private Function DwmSetWindowAttribute(window As IntPtr, attribute As Integer, ByRef value As Integer, size As Integer) As Integer
   End Function

   ''' <summary>A dark title bar on Windows for a dark palette; nothing where the system has no
   ''' such call.</summary>
   Public Sub ApplyTitleBar(form As Form)
      ' On a platform other than Windows NT the call is skipped.
      If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return
      Try
         ' 20 is DWMWA_USE_IMMERSIVE_DARK_MODE.
         Dim dark = If(Current.IsDark, 1, 0)
         ' Reading form.Handle creates the window handle if it does not exist yet; the value is
         ' passed by reference as a 4-byte integer.
         DwmSetWindowAttribute(form.Handle, 20, dark, 4)
      Catch ex As Exception
         ' Windows before 10 has no such attribute or no dwmapi call.
      End Try
   End Sub
End Module

''' <summary>The brand colour, for section headings.</summary>
Public Module Brand
   ''' <summary>
   ''' The colour is read at call time, so it follows the current scheme.
   ''' </summary>
   Public Function Accent() As Color
      Return Theme.Primary
   End Function
End Module

''' <summary>Glyphs of the icon font used by name.</summary>
Public Module Icons
   Public Const Check As String = ChrW(&HE73E)
End Module
