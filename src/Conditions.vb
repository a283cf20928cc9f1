''' <summary>
''' Immutable pair of code and English name; Name is translated again on every read, so it follows a
''' language change made after the conditions were created.
''' </summary>
Public NotInheritable Class Condition
  Public Sub New(code As String, englishName As String)
    _Code = code
    _EnglishName = englishName
  End Sub

  ''' <summary>Short code of the condition in English (CR, LR, SV...), used to choose pictures.</summary>
  Public ReadOnly Property Code() As String
  ''' <summary>Full name of the condition in English, also the key of its translation.</summary>
  Public ReadOnly Property EnglishName() As String

  ''' <summary>Full name of the condition in the current language.</summary>
  Public ReadOnly Property Name() As String
    Get
      Return Tr(EnglishName)
    End Get
  End Property

  ''' <summary>
  ''' List controls that show Condition objects display this translated name.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return Name
  End Function
End Class

Public NotInheritable Class Conditions
  Public Const MaxGrade As Integer = 4 ' every condition is graded 0 .. 4

  ''' <summary>
  ''' The 16 grading conditions, in the order in which they are displayed.
  ''' </summary>
  Public Shared ReadOnly All As IReadOnlyList(Of Condition) = New List(Of Condition) From
  {
    New Condition("CR", "Conjunctival redness"),
    New Condition("LR", "Limbal redness"),
    New Condition("SV", "Corneal neovascularisation"),
    New Condition("EM", "Epithelial microcysts"),
    New Condition("SO", "Corneal oedema"),
    New Condition("KS", "Corneal staining"),
    New Condition("CS", "Conjunctival staining"),
    New Condition("PC", "Papillary conjunctivitis"),
    New Condition("MB", "Blepharitis"),
    New Condition("MG", "Meibomian gland dysfunction"),
    New Condition("SL", "Superior limbic keratoconjunctivitis"),
    New Condition("CI", "Corneal infiltrates"),
    New Condition("CU", "Corneal ulcer"),
    New Condition("EP", "Endothelial polymegethism"),
    New Condition("EB", "Endothelial blebs"),
    New Condition("CD", "Corneal distortion")
  }

  ''' <summary>
  ''' Only shared members are used, so no instance is ever created.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>Index (0..15) of a condition from its code, or -1 if the code is not a condition.</summary>
  Public Shared Function IndexOfCode(code As String) As Integer
    For i As Integer = 0 To All.Count - 1
      ' Case is ignored, so "cr" gives 0; the codes are distinct, so the first match is the only
      ' one.
      If String.Equals(All(i).Code, code, StringComparison.OrdinalIgnoreCase) Then
        Return i
      End If
    Next
    Return -1
  End Function

  ''' <summary>Name of the grade (0..4) in the current language (normal, trace, mild, moderate, severe).</summary>
  Public Shared Function GradeName(grade As Integer) As String
    Select Case grade
      Case 0
        Return Tr("Normal")
      Case 1
        Return Tr("Trace")
      Case 2
        Return Tr("Mild")
      Case 3
        Return Tr("Moderate")
      ' Any grade outside 0..3, including negative values or values above MaxGrade, is named
      ' Severe.
      Case Else
        Return Tr("Severe")
    End Select
  End Function

  ''' <summary>The color associated to each grade (green, yellow-green, yellow, orange, red).</summary>
  Public Shared Function GradeColour(grade As Integer) As System.Drawing.Color
    Select Case grade
      Case 0
        Return System.Drawing.Color.FromArgb(&H0, &HA8, &H3C) ' green
      Case 1
        Return System.Drawing.Color.FromArgb(&H80, &HD6, &H60) ' yellow-green
      Case 2
        Return System.Drawing.Color.FromArgb(&HFA, &HD6, &H1E) ' yellow
      Case 3
        Return System.Drawing.Color.FromArgb(&HF7, &H8C, &H1E) ' orange
      ' As in GradeName, every grade outside 0..3 falls to red.
      Case Else
        Return System.Drawing.Color.FromArgb(&HDC, &H2D, &H28) ' red
    End Select
  End Function

  ''' <summary>Grade expressed in text format, in the current language.</summary>
  Public Shared Function GradeText(grade As Integer) As String
    ' In English, grade 2 gives "Grade 2: Mild".
    Return Tr("Grade {0}: {1}", grade, GradeName(grade))
  End Function

  ''' <summary>Full caption of a grading of a condition, in the current language.</summary>
  Public Shared Function Caption(c As Condition, grade As Integer) As String
    Return c.Name & " – " & GradeText(grade)
  End Function

  ''' <summary>Picture corresponding to a grading (embedded resource Images.&lt;code&gt;&lt;grade&gt;.jpg).</summary>
  Public Shared Function Picture(c As Condition, grade As Integer) As System.Drawing.Image
    ' The invariant culture keeps the digit plain ASCII; for example "CR" and 3 give the key "CR3"
    ' and the resource Images.CR3.jpg.
    Dim key As String = c.Code & grade.ToString(System.Globalization.CultureInfo.InvariantCulture)
    ' A Nothing result is cached too, so a missing picture is logged about once per key; the
    ' cached images are shared between callers, who must not dispose them.
    Return _images.GetOrAdd(key, Function(k As String) LoadPicture(k))
  End Function

  ' cache of pictures already loaded (by code and grade) to avoid reading the resource each time
  Private Shared ReadOnly _images As New System.Collections.Concurrent.ConcurrentDictionary(Of String, System.Drawing.Image)(StringComparer.OrdinalIgnoreCase)

  ''' <summary>
  ''' Never throws: a missing resource or a decoding failure is logged and gives Nothing.
  ''' </summary>
  Private Shared Function LoadPicture(key As String) As System.Drawing.Image
    Try
      Using stream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Images." & key & ".jpg")
        If stream Is Nothing Then
          Log.Warn("Picture " & key & ".jpg is missing from the program.")
          Return Nothing
        End If
        ' copy made so that the original stream can be closed
        Using image As System.Drawing.Image = System.Drawing.Image.FromStream(stream)
          Return New System.Drawing.Bitmap(image)
        End Using
      End Using
    Catch ex As Exception
      Log.Error("Loading picture " & key, ex)
      Return Nothing
    End Try
  End Function
End Class
