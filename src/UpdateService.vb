Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading

''' <summary>The program's version, and the check for a newer one against update.json (an
''' UpdateInfo in JSON) on the update server.</summary>
Public NotInheritable Class UpdateService
   Private Sub New()
   End Sub

   Friend Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
      .PropertyNameCaseInsensitive = True, .WriteIndented = True}

   ''' <summary>The running program's version, as VersionText gives it.</summary>
   Public Shared ReadOnly Property CurrentVersionText As String
      Get
         Return VersionText(GetType(UpdateService).Assembly.GetName().Version)
      End Get
   End Property

   ''' <summary>Three parts, such as "1.0.1"; Nothing gives "".</summary>
   Public Shared Function VersionText(version As Version) As String
      If version Is Nothing Then Return ""
      Return $"{version.Major}.{version.Minor}.{Math.Max(0, version.Build)}"
   End Function

   ''' <summary>The address of update.json: the settings' update_url, else one under the website.</summary>
   Friend Shared ReadOnly Property UpdateAddress As String
      Get
         Dim url = Program.Settings.UpdateUrl
         Return If(String.IsNullOrWhiteSpace(url), Program.Website & "/lanvimex/update.json", url.Trim())
      End Get
   End Property

   ''' <summary>Reads update.json and returns it when its version is newer than the running one,
   ''' else Nothing. Failures throw, for the callers to log or show.</summary>
   Public Shared Async Function CheckAsync(token As CancellationToken) As Task(Of UpdateInfo)
      Dim json As String
      Using client As New HttpClient()
         Using response = Await client.GetAsync(UpdateAddress, token)
            response.EnsureSuccessStatusCode()
            json = Await response.Content.ReadAsStringAsync()
         End Using
      End Using
      Dim info = JsonSerializer.Deserialize(Of UpdateInfo)(json, JsonOptions)
      If info Is Nothing OrElse info.Version Is Nothing Then
         Throw New InvalidDataException(Tr("The update information holds no version."))
      End If
      ' Compared as shown, so "1.0.1" is newer than 1.0.0.0 and "1.0.0" is the same version.
      If New Version(info.VersionText) > New Version(CurrentVersionText) Then Return info
      Return Nothing
   End Function

   ''' <summary>SHA-256 of a file, in upper-case hex as update.json holds it.</summary>
   Friend Shared Function Sha256Of(file As String) As String
      Using sha = SHA256.Create(), stream = IO.File.OpenRead(file)
         Return BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", "")
      End Using
   End Function
End Class
