' Holds one user's preferences and stores them as a plain key=value text file under the roaming
' application-data folder. Load starts from the property defaults and overwrites each one through
' ReadKeyValues, Text, Num and ParseRect, so a missing or unreadable entry keeps its default. Save
' writes every property back in the same key format and hands the text to
' SettingsJson.WriteFileSafely. Booleans are stored as 1 or 0, and numbers use the invariant
' culture, so the file reads the same under any regional setting.
Option Strict On
Option Explicit On
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO
Imports System.Drawing

''' <summary>One user's application preferences, one folder per user.</summary>
Public Class AppSettings
   ''' <summary>
   ''' Save writes the enum name in lower case, and Load recognises only dark and blue, so any other
   ''' stored text, or no key at all, comes back as Light.
   ''' </summary>
   Public Property ColourScheme As ColourScheme = ColourScheme.Light
   Public Property Language As AppLanguage = AppLanguage.English
   Public Property NavCollapsed As Boolean
   Public Property RememberLastScale As Boolean = True
   Public Property LastCondition As String = "CR"
   Public Property LastGrade As Integer
   Public Property ShowGradeStrip As Boolean = True
   ''' <summary>
   ''' Rectangle.Empty means no saved position; Save then writes an empty value, which ParseRect
   ''' turns back into Empty.
   ''' </summary>
   Public Property WindowBounds As Rectangle = Rectangle.Empty
   Public Property WindowMaximised As Boolean
   Public Property UpdateCheckAtStart As Boolean = True
   Public Property UpdateSkipVersion As String = ""
   Public Property UpdateUrl As String = ""
   Public Property PublishSolutionFolder As String = ""
   Public Property PublishOutputFolder As String = ""
   Public Shared ReadOnly Property SettingsFolder As String
      Get
         ' Reading this property creates the folder if needed, so callers can write into it
         ' straight away; CreateDirectory does nothing when the folder already exists.
         Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LanviMex")
         Directory.CreateDirectory(folder)
         Return folder
      End Get
   End Property
   Public Shared ReadOnly Property SettingsFile As String
      Get
         Return Path.Combine(SettingsFolder, "LanviMex.settings")
      End Get
   End Property
   Public Shared Function Load() As AppSettings
      Dim settings As New AppSettings
      ' With no file yet, every property keeps its initialiser default.
      If Not File.Exists(SettingsFile) Then Return settings
      Dim map = ReadKeyValues(SettingsFile)
      Select Case Text(map, "colour_scheme").ToLowerInvariant
         Case "dark" : settings.ColourScheme = ColourScheme.Dark
         Case "blue" : settings.ColourScheme = ColourScheme.Blue
         Case Else : settings.ColourScheme = ColourScheme.Light
      End Select
      settings.Language = Lang.LanguageFromCode(Text(map, "language"))
      ' Flags that default to False become True only for exactly 1; flags that default to True
      ' (remember_last_scale, show_grade_strip, update_check_at_start) become False only for
      ' exactly 0, so a missing key keeps each default.
      settings.NavCollapsed = Text(map, "nav_collapsed") = "1"
      settings.RememberLastScale = Text(map, "remember_last_scale") <> "0"
      ' An empty value is ignored, so CR stays unless the file names a condition.
      If Text(map, "last_condition") <> "" Then settings.LastCondition = Text(map, "last_condition")
      ' Unparseable text gives 0, and the result is clamped between 0 and Conditions.MaxGrade,
      ' e.g. -3 becomes 0.
      settings.LastGrade = Math.Max(0, Math.Min(Conditions.MaxGrade, CInt(Num(map, "last_grade", 0))))
      settings.ShowGradeStrip = Text(map, "show_grade_strip") <> "0"
      settings.WindowBounds = ParseRect(Text(map, "window_bounds"))
      settings.WindowMaximised = Text(map, "window_maximised") = "1"
      settings.UpdateCheckAtStart = Text(map, "update_check_at_start") <> "0"
      settings.UpdateSkipVersion = Text(map, "update_skip_version")
      settings.UpdateUrl = Text(map, "update_url")
      settings.PublishSolutionFolder = Text(map, "publish_solution_folder")
      settings.PublishOutputFolder = Text(map, "publish_output_folder")
      Return settings
   End Function
   Public Sub Save()
      Dim lines As New List(Of String) From {
         "# LanviMex settings for this user",
         "colour_scheme=" & ColourScheme.ToString.ToLowerInvariant,
            "language=" & Lang.LanguageCode(Language),
            "nav_collapsed=" & If(NavCollapsed, "1", "0"),
            "remember_last_scale=" & If(RememberLastScale, "1", "0"),
            "last_condition=" & LastCondition,
            "last_grade=" & LastGrade.ToString(CultureInfo.InvariantCulture),
            "show_grade_strip=" & If(ShowGradeStrip, "1", "0"),
            "window_bounds=" & If(WindowBounds.IsEmpty, "",
                                  String.Join(",", WindowBounds.X, WindowBounds.Y,
                                              WindowBounds.Width, WindowBounds.Height)),
            "window_maximised=" & If(WindowMaximised, "1", "0"),
            "update_check_at_start=" & If(UpdateCheckAtStart, "1", "0"),
            "update_skip_version=" & UpdateSkipVersion,
            "update_url=" & UpdateUrl,
            "publish_solution_folder=" & PublishSolutionFolder,
            "publish_output_folder=" & PublishOutputFolder}
      ' The whole text goes through WriteFileSafely, so a crash during the save leaves either the
      ' old file or the new one.
      SettingsJson.WriteFileSafely(SettingsFile, String.Join(Environment.NewLine, lines) & Environment.NewLine)
   End Sub
   ''' <summary>
   ''' A line counts only if it has an = after at least one character. The key is the text before
   ''' the first =, so values may themselves contain =. Lines beginning with # are skipped, and a
   ''' repeated key keeps its last value.
   ''' </summary>
   Private Shared Function ReadKeyValues(path As String) As Dictionary(Of String, String)
      Dim map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
      For Each line In File.ReadAllLines(path)
         If line.StartsWith("#") Then Continue For
         Dim eq = line.IndexOf("="c)
         If eq <= 0 Then Continue For
         map(line.Substring(0, eq).Trim()) = line.Substring(eq + 1).Trim()
      Next
      Return map
   End Function
   ''' <summary>
   ''' A missing key gives an empty string, which each caller in Load treats as its default case.
   ''' </summary>
   Private Shared Function Text(map As Dictionary(Of String, String), key As String) As String
      Dim value As String = Nothing
      If Not map.TryGetValue(key, value) Then Return ""
      Return value
   End Function
   Private Shared Function Num(map As Dictionary(Of String, String), key As String,
                               fallback As Double) As Double
      Dim value As Double
      ' Float style with the invariant culture accepts forms such as 2, 2.5 or 1e1, with a dot as
      ' the decimal mark.
      If Double.TryParse(Text(map, key), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return value
      Return fallback
   End Function
   ''' <summary>
   ''' Needs exactly four comma-separated integers with positive width and height: "10,20,800,600"
   ''' gives an 800x600 window at 10,20, while "", "10,20,800" or "10,20,0,600" give
   ''' Rectangle.Empty.
   ''' </summary>
   Private Shared Function ParseRect(value As String) As Rectangle
      Dim parts = value.Split(","c)
      If parts.Length <> 4 Then Return Rectangle.Empty
      Dim numbers(3) As Integer
      For index = 0 To 3
         If Not Integer.TryParse(parts(index).Trim, NumberStyles.Integer, CultureInfo.InvariantCulture, numbers(index)) Then
            Return Rectangle.Empty
         End If
      Next
      If numbers(2) <= 0 OrElse numbers(3) <= 0 Then Return Rectangle.Empty
      Return New Rectangle(numbers(0), numbers(1), numbers(2), numbers(3))
   End Function
End Class
