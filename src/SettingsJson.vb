' Converts objects to and from JSON by reflecting over their public instance fields, and writes or
' sets aside settings files on disk. Write turns each field into a node through ToNode. Read
' starts from a new T and overwrites fields through FromNode, which parses the same text forms
' that ToNode produces. Properties are not included, only fields.
Option Strict On
Imports System.Drawing.Drawing2D
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Encodings.Web
Imports System.Globalization
Imports System.IO

''' <summary>Settings objects as JSON, and safe writing of settings files.</summary>
Public NotInheritable Class SettingsJson
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Sub New()
    End Sub

    ''' <summary>Serialises a settings object to a JSON document.</summary>
    Public Shared Function Write(obj As Object) As String
        Dim document As New JsonObject()
        For Each field In obj.GetType().GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            document(field.Name) = ToNode(field.GetValue(obj))
        Next
        Return document.ToJsonString(New JsonSerializerOptions With {
            .WriteIndented = True, .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping})
    End Function

    ''' <summary>Reads a settings object from json, Keeping its current value
    ''' for any item that is missing or unreadable.</summary>
    Public Shared Function Read(Of T As New)(json As String) As T
        Dim result As New T()
        ' Trailing commas and comments are accepted. Text whose root is not an object gives the
        ' defaults, and malformed JSON throws from JsonNode.Parse to the caller.
        Dim document = TryCast(JsonNode.Parse(json, Nothing,
            New JsonDocumentOptions With {.AllowTrailingCommas = True,
                                          .CommentHandling = JsonCommentHandling.Skip}), JsonObject)
        If document Is Nothing Then Return result
        ' Fields are set on a boxed copy, so that when T is a structure every change lands in one
        ' object that is then unboxed; setting them on result directly would change only temporary
        ' copies.
        Dim boxed As Object = result
        For Each field In GetType(T).GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            Dim node As JsonNode = Nothing
            ' A missing item or a JSON null keeps the default from New T.
            If Not document.TryGetPropertyValue(field.Name, node) OrElse node Is Nothing Then Continue For
            Try
                Dim value = FromNode(node, field.FieldType)
                ' Nothing from FromNode means an unsupported field type, which keeps its default;
                ' a parse failure is logged and also keeps the default.
                If value IsNot Nothing Then field.SetValue(boxed, value)
            Catch ex As Exception
                Log.Warn($"Settings value '{field.Name}' ignored: {ex.Message}")
            End Try
        Next
        Return DirectCast(boxed, T)
    End Function

    ''' <summary>Writes a file so that a crash cannot cut it short, it either
    ''' has a complete previous state, or complete new content.</summary>
    Public Shared Sub WriteFileSafely(path As String, text As String)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        ' Content goes to a .tmp file beside the target first, so the target changes only once the
        ' full text is on disk.
        Dim temporary = path & ".tmp"
        File.WriteAllText(temporary, text)
        If File.Exists(path) Then
            ' File.Replace swaps the new file in over the old one; a first save has nothing to
            ' replace, so the file is moved instead.
            File.Replace(temporary, path, Nothing)
        Else
            File.Move(temporary, path)
        End If
    End Sub

    ''' <summary>Sets a file that can no longer be read aside, so a program that
    ''' will not open is recoverable, its contents are kept.</summary>
    Public Shared Sub SetAsideDamagedFile(path As String, ex As Exception)
        Log.Error($"Damaged settings file {path}", ex)
        Try
            ' The suffix adds the local time to the second, giving name.yyyyMMdd-HHmmss.bak, so
            ' damaged files set aside at different times do not collide; a failed move is only
            ' logged.
            Dim target = path & "." & DateTime.Now.ToString("yyyyMMdd-HHmmss", Inv) & ".bak"
            File.Move(path, target)
        Catch moveEx As Exception
            Log.Error("Could not set aside " & path, moveEx)
        End Try
    End Sub

    Private Shared Function ToNode(v As Object) As JsonNode
        If v Is Nothing Then Return Nothing
        Select Case True
            Case TypeOf v Is String : Return JsonValue.Create(CStr(v))
            Case TypeOf v Is Boolean : Return JsonValue.Create(CBool(v))
            Case TypeOf v Is Integer : Return JsonValue.Create(CInt(v))
            Case TypeOf v Is Long : Return JsonValue.Create(CLng(v))
            Case TypeOf v Is Single : Return JsonValue.Create(CSng(v))
            Case TypeOf v Is Double : Return JsonValue.Create(CDbl(v))
            Case TypeOf v Is Decimal : Return JsonValue.Create(CDec(v))
            ' Dates use the round-trip o format, and colours use #AARRGGBB, e.g. opaque red is
            ' #FFFF0000; FromNode parses both back.
            Case TypeOf v Is Date : Return JsonValue.Create(CDate(v).ToString("o", Inv))
            Case TypeOf v Is [Enum] : Return JsonValue.Create(v.ToString)
            Case TypeOf v Is Color
                Return JsonValue.Create("#" & CType(v, Color).ToArgb.ToString("X8", Inv))
            Case TypeOf v Is Rectangle
                Dim r = CType(v, Rectangle)
                Return JsonValue.Create(String.Join(",", r.X, r.Y, r.Width, r.Height))
            Case Else : Return JsonValue.Create(Convert.ToString(v, Inv))
        End Select
    End Function

    Private Shared Function FromNode(node As JsonNode, type As Type) As Object
        ' String nodes give their text, while numbers and booleans give their raw JSON, e.g. true
        ' or 12.5, so one parser per type handles both kinds.
        Dim text = If(node.GetValueKind = JsonValueKind.String, node.GetValue(Of String)(), node.ToJsonString())
        If type Is GetType(String) Then Return text
        If type Is GetType(Boolean) Then Return Boolean.Parse(text)
        ' Integers parse through Double, so forms such as 3.0 or 1e2 are accepted; CInt then
        ' rounds halves to even, e.g. 2.5 gives 2.
        If type Is GetType(Integer) Then Return CInt(Double.Parse(text, Inv))
        ' Long goes through Decimal, which holds all its digits where Double keeps only 15 to 17.
        If type Is GetType(Long) Then Return CLng(Decimal.Parse(text, NumberStyles.Float, Inv))
        If type Is GetType(Single) Then Return Single.Parse(text, Inv)
        If type Is GetType(Double) Then Return Double.Parse(text, Inv)
        If type Is GetType(Decimal) Then Return Decimal.Parse(text, Inv)
        If type Is GetType(Date) Then Return Date.Parse(text, Inv, DateTimeStyles.RoundtripKind)
        If type.IsEnum Then Return System.Enum.Parse(type, text, ignoreCase:=True)
        If type Is GetType(Color) Then
            If text.StartsWith("#") Then
                Dim argb = Convert.ToUInt32(text.Substring(1), 16)
                ' Six hex digits (#RRGGBB, length 7) get alpha FF added, so #FF0000 becomes
                ' FFFF0000. The bits are then reinterpreted as Int32, because FromArgb takes a
                ' signed value that an alpha of 80 or more would overflow. Text without # is taken
                ' as a colour name such as Red.
                If text.Length = 7 Then argb = argb Or &HFF000000UI
                Return Color.FromArgb(BitConverter.ToInt32(BitConverter.GetBytes(argb), 0))
            End If
            Return Color.FromName(text)
        End If
        If type Is GetType(Rectangle) Then
            Dim numbers = text.Split(","c) _
                .Select(Function(x) Integer.Parse(x.Trim(), Inv)).ToArray()
            ' A part that is not an integer throws, which Read logs; any count other than four
            ' gives Rectangle.Empty.
            Return If(numbers.Length = 4, New Rectangle(numbers(0), numbers(1), numbers(2), numbers(3)), Rectangle.Empty)
        End If
        Return Nothing
    End Function
End Class
