' Starts the application and holds process-wide state: the loaded settings, cached images and
' icon, and helpers for URLs, error dialogs and quiet saving. Main loads the settings, applies
' their scheme and language, then runs MainForm in a loop. RestartMainWindow sets a flag and
' closes the form, so the loop opens a fresh one under the new scheme and language. Settings is
' assigned in Main before any form runs.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Reflection
Imports System.Diagnostics
Imports LanviMex.Theme
Imports LanviMex.Lang
Imports System.Drawing

Public Module Program
   Public Property Settings As AppSettings

   Public Const ProductTitle As String = "Minerex LanviMex"
   Public Const Website As String = "https://www.vendor.example"
   Public Const ReferenceUrl As String = "https://eprints.qut.edu.au/11857/1/11857a.pdf"

   Private _icon As Icon
   Private _logo As Image

   Public ReadOnly Property LogoImage As Image
      Get
         ' Loaded on first use; if the resource is missing, the field stays Nothing and the lookup
         ' repeats on each read.
         If _logo Is Nothing Then _logo = LoadImageResource("MinerexLogo.png")
         Return _logo
      End Get
   End Property

   ''' <summary>The logo readable on a dark background, its greyish
   ''' pixels recoloured to light, done once and cached.</summary>
   Public ReadOnly Property LogoImageForDark As Image
      Get
         ' A Static local keeps the recoloured copy across calls, so the pixel loop runs once.
         Static logo As Image
         If logo Is Nothing AndAlso LogoImage IsNot Nothing Then
            Dim bitmap As New Bitmap(LogoImage)
            For y = 0 To bitmap.Height - 1
               For x = 0 To bitmap.Width - 1
                  Dim pixel = bitmap.GetPixel(x, y)
                  If pixel.A = 0 Then Continue For
                  ' Only near-grey pixels change, meaning those whose largest and smallest
                  ' channels differ by less than 24. Each becomes a light bluish grey scaled from
                  ' its red channel, e.g. 90,90,90 gives light 225 and colour 205,209,215, so dark
                  ' pixels end up lighter than pale ones.
                  If Math.Max(pixel.R, Math.Max(pixel.G, pixel.B)) -
                     Math.Min(pixel.R, Math.Min(pixel.G, pixel.B)) < 24 Then
                     Dim light = Math.Min(255, 255 - pixel.R \ 3)
                     bitmap.SetPixel(x, y, Color.FromArgb(pixel.A, light - 20, light - 16, light - 10))
                  End If
               Next
            Next
            logo = bitmap
         End If
         Return logo
      End Get
   End Property

   Public ReadOnly Property AppIcon As Icon
      Get
         If _icon Is Nothing Then
            Using stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("LanviMex.ico")
               If stream IsNot Nothing Then _icon = New Icon(stream)
            End Using
         End If
         Return _icon
      End Get
   End Property
   Public ReadOnly Property AppFolder As String
      Get
         Return AppContext.BaseDirectory
      End Get
   End Property

   <STAThread>
   Public Sub Main()
      Application.EnableVisualStyles()
      Application.SetCompatibleTextRenderingDefault(False)
      ' Exceptions that reach the UI thread's message loop are logged and shown instead of ending
      ' the program.
      AddHandler Application.ThreadException, Sub(s, e) ShowError(e.Exception)
      SplashForm.ShowNow()
      Try
         ' A file that cannot be read is logged, renamed aside and replaced with defaults, so
         ' startup continues.
         Settings = AppSettings.Load()
      Catch ex As Exception
         Log.Error("Settings file", ex)
         SettingsJson.SetAsideDamagedFile(AppSettings.SettingsFile, ex)
         Settings = New AppSettings()
      End Try
      SetScheme(Settings.ColourScheme)
      SetLanguage(Settings.Language)
      Log.Info($"{ProductTitle} {UpdateService.CurrentVersionText} started")
      ' The flag is cleared before each run, so only a close through RestartMainWindow opens a new
      ' MainForm; any other close ends Main.
      Do
         _restartMainWindow = False
         Application.Run(New MainForm())
      Loop While _restartMainWindow
   End Sub

   Private _restartMainWindow As Boolean

   ''' <summary>Changes the colour scheme or the language, restarting the
   ''' main window so every tile and text re-reads the live values.</summary>
   Public Sub RestartMainWindow(main As Windows.Forms.Form, scheme As ColourScheme,
                                language As AppLanguage)
      SetScheme(scheme)
      SetLanguage(language)
      ' The flag must be set before Close, because Close ends Application.Run and Main tests the
      ' flag immediately afterwards.
      _restartMainWindow = True
      main.Close()
   End Sub

   Public Property ResumeState As FormWindowState?

   Public Function LoadImageResource(name As String) As Image
      ' The stream is left open, because an image from Image.FromStream needs its stream for as
      ' long as the image lives.
      Dim stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(name)
      If stream Is Nothing Then Return Nothing
      Return Image.FromStream(stream)
   End Function

   Public Sub OpenUrl(target As String)
      Try
         ' Shell execute hands the target to its default handler; without it a URL cannot be
         ' started. Mono on Unix no longer hands a URL on that way, so there xdg-open gets it.
         If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start("xdg-open", target)
         Else
            Process.Start(New ProcessStartInfo(target) With {.UseShellExecute = True})
         End If
      Catch ex As Exception
         MessageDialog.Show(Tr("Could not open {0}", target) & Environment.NewLine & ex.Message,
                            ProductTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
      End Try
   End Sub

   Public Sub ShowError(ex As Exception)
      Log.Error("Unhandled", ex)
      MessageDialog.Show(Tr("Something went wrong:") & Environment.NewLine & Environment.NewLine & ex.Message,
                         ProductTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
   End Sub

   ''' <summary>
   ''' A failed save is only logged, never shown or rethrown.
   ''' </summary>
   Public Sub SaveSettingsQuietly()
      Try
         Settings.Save()
      Catch ex As Exception
         Log.Warn("Could not save settings: " & ex.Message)
      End Try
   End Sub

End Module
