Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Reflection

''' <summary>
''' Translations of the program interface. They are kept in a file Strings-xx.json copied
''' next to the application (folder Lang\) or embedded in it by default, so that they are
''' updated without modifying the program itself.
''' </summary>
Public Module Lang
  ''' <summary>Language currently used to display the interface text.</summary>
  Public ReadOnly Property Language() As AppLanguage
    Get
      Return _language
    End Get
  End Property

  ''' <summary>
  ''' Until SetLanguage is called, the table is empty and Tr returns the English text.
  ''' </summary>
  Private _language As AppLanguage = AppLanguage.English
  ''' <summary>
  ''' Ordinal keys: a translation matches only English text with the same case and characters.
  ''' </summary>
  Private _table As New Dictionary(Of String, String)(StringComparer.Ordinal)

  ''' <summary>All the languages available, English first.</summary>
  Public ReadOnly Property Languages() As AppLanguage()
    Get
      ' A new array on each call, so callers cannot alter the list; LanguageFromCode searches it
      ' in this order.
      Return {AppLanguage.English,
              AppLanguage.French,
              AppLanguage.German,
              AppLanguage.Italian,
              AppLanguage.Spanish}
    End Get
  End Property

  ''' <summary>Code of the language (en, fr, de, it, es), used to name the file of translations.</summary>
  Public Function LanguageCode(language As AppLanguage) As String
    Select Case language
      Case AppLanguage.French
        Return "fr"
      Case AppLanguage.German
        Return "de"
      Case AppLanguage.Italian
        Return "it"
      Case AppLanguage.Spanish
        Return "es"
      ' English, and any value not listed, gives "en".
      Case Else
        Return "en"
    End Select
  End Function

  ''' <summary>Language whose code is passed as an argument; English if the code is unknown.</summary>
  Public Function LanguageFromCode(value As String) As AppLanguage
    For Each candidate As AppLanguage In Languages
      ' "FR" also gives French; Nothing or an unknown code falls through to English.
      If String.Equals(LanguageCode(candidate), value, StringComparison.OrdinalIgnoreCase) Then
        Return candidate
      End If
    Next
    Return AppLanguage.English
  End Function

  ''' <summary>Name of the language, written in the language itself so that it can be recognized.</summary>
  Public Function LanguageName(language As AppLanguage) As String
    Select Case language
      Case AppLanguage.French
        Return "Français"
      Case AppLanguage.German
        Return "Deutsch"
      Case AppLanguage.Italian
        Return "Italiano"
      Case AppLanguage.Spanish
        Return "Español"
      Case Else
        Return "English"
    End Select
  End Function

  ''' <summary>Loads the file of translations of the language chosen by the user.</summary>
  Public Sub SetLanguage(language As AppLanguage)
    _language = language
    ' LoadTable does not throw: on any failure it returns an empty or partial table, and missing
    ' keys show in English.
    _table = LoadTable(language)
    Try
      ' Only the UI culture of the calling thread changes; CurrentCulture, which Tr uses for
      ' formatting, stays as it was.
      Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo(LanguageCode(language))
    Catch
      ' UI culture is a minor detail
    End Try
  End Sub

  ''' <summary>
  ''' Returns the text in the current language, using the text in English as the key of
  ''' translation. If there isn't one, or the program runs in English, it returns the text in
  ''' English itself; optional parameters are inserted in the text with
  ''' <see cref="String.Format(IFormatProvider, String, Object())" />.
  ''' </summary>
  Public Function Tr(english As String, ParamArray args As Object()) As String
    If english Is Nothing Then
      Return ""
    End If
    Dim text As String = Nothing
    ' An empty translation counts as missing, so an entry left blank in the file shows the English
    ' text rather than nothing.
    If _language = AppLanguage.English OrElse Not _table.TryGetValue(english, text) OrElse String.IsNullOrEmpty(text) Then
      text = english
    End If
    ' Without arguments the text is not formatted, so braces in it are shown as written.
    If args Is Nothing OrElse args.Length = 0 Then
      Return text
    End If
    Try
      Return String.Format(CultureInfo.CurrentCulture, text, args)
    Catch e As FormatException
      ' A translation with broken placeholders, such as "{2}" with only two arguments, falls back
      ' to the English template.
      Return String.Format(CultureInfo.CurrentCulture, english, args)
    End Try
  End Function

  ''' <summary>
  ''' Translation of a text that depends on a number (the number is the first argument):
  ''' "{0} conditions used" has a different form depending on whether {0} equals 1 or not.
  ''' </summary>
  Public Function Plural(count As Integer, one As String, many As String, ParamArray more As Object()) As String
    ' The count is always {0} and the extra arguments become {1}, {2}...; only a count of 1
    ' selects the singular, so 0 uses the plural form.
    Dim args As New List(Of Object) From {count}
    If more IsNot Nothing Then
      args.AddRange(more)
    End If
    Return Tr(If(count = 1, one, many), args.ToArray())
  End Function

  ' Translations of a language: key in English, value translated.
  Private Function LoadTable(language As AppLanguage) As Dictionary(Of String, String)
    Dim table As New Dictionary(Of String, String)
    If language = AppLanguage.English Then
      Return table
    End If
    Dim fileName As String = $"Strings-{LanguageCode(language)}.json"
    Try
      ' A file in the Lang folder next to the program takes precedence over the embedded copy.
      Dim path As String = IO.Path.Combine(AppContext.BaseDirectory, "Lang", fileName)
      Dim text As String = Nothing
      If File.Exists(path) Then
        text = File.ReadAllText(path)
      Else
        ' The embedded resource is looked up by the bare file name.
        Using stream As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(fileName)
          If stream IsNot Nothing Then
            Using reader As New StreamReader(stream, System.Text.Encoding.UTF8)
              text = reader.ReadToEnd()
            End Using
          End If
        End Using
      End If
      If text Is Nothing Then
        Log.Warn($"Translations {fileName} not found in the program; text will show in English.")
        Return table
      End If
      ' Comments and trailing commas are accepted so that hand-edited files still load.
      Using document = JsonDocument.Parse(text, New JsonDocumentOptions With {
                                          .CommentHandling = JsonCommentHandling.Skip,
                                          .AllowTrailingCommas = True})
        For Each key As JsonProperty In document.RootElement.EnumerateObject()
          ' Non-string values are skipped; when a key is repeated, the last value wins.
          If key.Value.ValueKind = JsonValueKind.String Then
            table(key.Name) = key.Value.GetString()
          End If
        Next
      End Using
    Catch ex As Exception
      Log.Warn($"Could not load translations {fileName}: {ex.Message}")
    End Try
    Return table
  End Function

End Module

''' <summary>The interface languages, in the order of Lang.Languages.</summary>
Public Enum AppLanguage
  English
  French
  German
  Italian
  Spanish
End Enum
