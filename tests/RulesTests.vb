Imports System.IO

''' <summary>The rules the jobs rest on: the settings file, the JSON settings, the translations and
''' the conditions' lookups and pictures.</summary>
Public Class RulesTests

   <Fact>
   Public Sub SettingsFileRoundTripsAndClampsWhatItReads()
      Run(Sub()
             ' Every writable property gets a value unlike its default, so a property left out of
             ' Save or Load makes the comparison below fail.
             Dim saved As New AppSettings With {
                .ColourScheme = ColourScheme.Blue, .Language = AppLanguage.Italian, .NavCollapsed = True,
                .RememberLastScale = False, .LastCondition = "EB", .LastGrade = 3, .ShowGradeStrip = False,
                .WindowBounds = New Rectangle(10, 20, 800, 600), .WindowMaximised = True, .UpdateSkipVersion = "1.2.3",
                .UpdateUrl = "http://127.0.0.1:9/update.json", .PublishOutputFolder = "/out=here"}
             saved.Save()
             Dim back = AppSettings.Load()
             For Each setting In GetType(AppSettings).GetProperties().Where(Function(p) p.CanWrite)
                Assert.Equal(setting.GetValue(saved), setting.GetValue(back))
             Next
             ' Keys are read without regard to case; Purple falls back to Light, 7 is clamped to
             ' 4, "FR" gives French, a zero width empties the bounds, empty values give "CR" and
             ' True, "yes" reads as False, and the "#" line is ignored.
             File.WriteAllLines(AppSettings.SettingsFile, {"colour_scheme=Purple", "LAST_GRADE=7", "language=FR",
                "window_bounds=10,20,0,600", "last_condition=", "remember_last_scale=", "nav_collapsed=yes", "# last_grade=2"})
             back = AppSettings.Load()
             Assert.Equal((ColourScheme.Light, 4, AppLanguage.French), (back.ColourScheme, back.LastGrade, back.Language))
             Assert.Equal((Rectangle.Empty, "CR", True, False), (back.WindowBounds, back.LastCondition, back.RememberLastScale, back.NavCollapsed))
             File.WriteAllText(AppSettings.SettingsFile, "last_grade=-2")
             ' A negative grade is clamped up to 0.
             Assert.Equal(0, AppSettings.Load().LastGrade)
          End Sub)
   End Sub

   <Fact>
   Public Sub ADamagedSettingsFileIsSetAside()
      Run(Sub()
             File.WriteAllText(AppSettings.SettingsFile, "last_grade=99999999999")
             ' A number too large for an Integer makes Load throw; SetAsideDamagedFile then moves
             ' the file to a .bak copy with unchanged contents.
             Dim problem = Assert.Throws(Of OverflowException)(Function() AppSettings.Load())
             SettingsJson.SetAsideDamagedFile(AppSettings.SettingsFile, problem)
             Assert.False(File.Exists(AppSettings.SettingsFile))
             Assert.Equal("last_grade=99999999999",
                          File.ReadAllText(Directory.GetFiles(AppSettings.SettingsFolder, "LanviMex.settings.*.bak").Single()))
          End Sub)
   End Sub

   ''' <summary>
   ''' The initialisers give non-default values, so a test can tell a kept default from a value that
   ''' was read.
   ''' </summary>
   Public Class Sample
      Public Count As Integer = 7
      Public Flag As Boolean
      Public Shade As Color = Color.Red
      Public Area As Rectangle
      Public Scheme As ColourScheme
      Public Name As String = "none"
   End Class

   <Fact>
   Public Sub JsonSettingsRoundTripAndKeepDefaultsForBadItems()
      ' Every field differs from its default, and the name holds a non-ASCII letter and markup
      ' characters that Contains checks are written unescaped.
      Dim original As New Sample With {.Count = 42, .Flag = True, .Shade = Color.FromArgb(128, 1, 2, 3),
                                       .Area = New Rectangle(1, 2, 3, 4), .Scheme = ColourScheme.Dark, .Name = "Zoë <&>"}
      Dim json = SettingsJson.Write(original)
      Assert.Contains("Zoë <&>", json)
      Dim back = SettingsJson.Read(Of Sample)(json)
      For Each member In GetType(Sample).GetFields()
         Assert.Equal(member.GetValue(original), member.GetValue(back))
      Next
      ' A comment and a trailing comma are accepted; "many" cannot be a number so Count keeps 7,
      ' "#336699" becomes an opaque colour, and null keeps the name "none".
      back = SettingsJson.Read(Of Sample)("{ // hand-edited" & vbLf & """Count"": ""many"", ""Flag"": true, ""Shade"": ""#336699"", ""Name"": null, }")
      Assert.Equal((7, True, Color.FromArgb(255, &H33, &H66, &H99), "none"), (back.Count, back.Flag, back.Shade, back.Name))
      ' A JSON array instead of an object leaves every default, while a cut-off object throws.
      Assert.Equal(7, SettingsJson.Read(Of Sample)("[1, 2]").Count)
      Assert.ThrowsAny(Of Exception)(Function() SettingsJson.Read(Of Sample)("{""Count"": "))
   End Sub

   <Fact>
   Public Sub TranslationsFallBackToEnglish()
      Run(Sub()
             Assert.Equal((AppLanguage.French, AppLanguage.English, AppLanguage.English),
                          (LanguageFromCode("FR"), LanguageFromCode(Nothing), LanguageFromCode("nl")))
             Lang.SetLanguage(AppLanguage.German)
             Assert.Equal("Grad 2: Leicht", Conditions.GradeText(2))
             ' A text with no translation is returned unchanged.
             Assert.Equal("Nowhere translated {0}", Tr("Nowhere translated {0}"))
             Assert.Equal("1 scale", Plural(1, "{0} scale", "{0} scales"))
             Assert.Equal("0 scales", Plural(0, "{0} scale", "{0} scales"))
             ' A file in the Lang folder beside the program comes before the embedded one; its
             ' broken placeholder falls back to the English text, its blank entry shows English.
             Dim folder = Path.Combine(AppContext.BaseDirectory, "Lang")
             Directory.CreateDirectory(folder)
             ' Placeholder {2} has no argument, so that entry falls back to English; the blank
             ' "Close" shows English too.
             File.WriteAllText(Path.Combine(folder, "Strings-es.json"), "{""Grade {0}: {1}"": ""Grado {2}"", ""Close"": """", ""Save"": ""Guardar ya""}")
             Try
                Lang.SetLanguage(AppLanguage.Spanish)
                Assert.Equal(("Guardar ya", "Close", "Grade 3: Moderate"), (Tr("Save"), Tr("Close"), Conditions.GradeText(3)))
             Finally
                Directory.Delete(folder, True)
             End Try
          End Sub)
   End Sub

   <Fact>
   Public Sub ConditionsAreFoundByCodeAndEachGradeHasAPicture()
      ' Codes are found without regard to case, and an unknown code gives -1.
      Assert.Equal((0, 15, -1), (Conditions.IndexOfCode("cr"), Conditions.IndexOfCode("CD"), Conditions.IndexOfCode("XX")))
      Assert.Equal(("Severe", "Normal"), (Conditions.GradeName(9), Conditions.GradeName(0)))
      ' A grade above the highest is named "Severe", and grade -1 gets the grade-4 colour.
      Assert.Equal(Conditions.GradeColour(4), Conditions.GradeColour(-1))
      For Each condition In Conditions.All
         For grade = 0 To Conditions.MaxGrade
            Dim picture = Conditions.Picture(condition, grade)
            ' Each picture is 4:3, for example 400 by 300, where 4 × 300 equals 3 × 400.
            Assert.Equal(4 * picture.Height, 3 * picture.Width)
            ' The same instance is returned on each call, so the pictures are built once and then
            ' reused.
            Assert.Same(picture, Conditions.Picture(condition, grade))
         Next
      Next
      ' A condition that is not among Conditions.All has no picture.
      Assert.Null(Conditions.Picture(New Condition("ZZ", "Nothing"), 0))
   End Sub
End Class
