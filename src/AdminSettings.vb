Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Password protection of the program's administration.
'''
''' The built-in password is only stored as a hash, checked against a hash calculated from a
''' fixed salt and the password entered. If the administrator sets another password, its
''' salt and hash go into Admin.json in the settings folder.
'''
''' This is not cryptography to withstand attacks by a technical person: it's just a lock
''' against casual use of the administration. Removing Admin.json restores the built-in password.
''' </summary>
Public NotInheritable Class AdminSettings

  ' Hash to verify the built-in password (SHA256 of salt followed by the password)
  Private Const BuiltInSalt As String = "DChart.Publish.v1" & "|"
  ''' <summary>
  ''' Upper-case hex, as produced by Hash; the comparison is byte-exact, so the case
  ''' matters.
  ''' </summary>
  Private Const BuiltInHash As String = "CEE35F4E3BAB43B5BC059E356DBBF07100215976BD5A422CACB1BE2BAFC9E762"

  Public Const MinimumLength As Integer = 6

  ''' <summary>Hash of the password set by the administrator (empty if the built-in password is in use).</summary>
  Public PasswordHash As String = ""

  ''' <summary>Salt used for the password set by the administrator (empty if the built-in password is in use).</summary>
  Public PasswordSalt As String = ""

  ''' <summary>
  ''' Loaded on first access; a missing or unreadable Admin.json leaves default settings, that is,
  ''' the built-in password.
  ''' </summary>
  Private Shared _current As AdminSettings

  Public Shared ReadOnly Property Current() As AdminSettings
    Get
      If _current Is Nothing Then
        _current = If(TryLoad(), New AdminSettings())
      End If
      Return _current
    End Get
  End Property

  ''' <summary>True when the administrator has set his own password.</summary>
  Public ReadOnly Property HasOwnPassword() As Boolean
    Get
      ' An empty hash is what selects the built-in password everywhere in this class.
      Return PasswordHash <> ""
    End Get
  End Property

  ''' <summary>Verifies a password entered: the built-in one or the one set by the administrator.</summary>
  Public Function CheckPassword(entered As String) As Boolean
    ' An empty entry is rejected before any hashing.
    If String.IsNullOrEmpty(entered) Then
      Return False
    End If
    If PasswordHash = "" Then
      ' The built-in salt already ends in "|", so both checks hash salt, "|", then the password.
      Return SameHash(Hash(BuiltInSalt & entered), BuiltInHash)
    End If
    Return SameHash(Hash(PasswordSalt & "|" & entered), PasswordHash)
  End Function

  ''' <summary>Sets a password of the administrator and writes Admin.json in its new state.</summary>
  Public Sub SetPassword(newPassword As String)
    ' A fresh 16-byte random salt on every change, stored as 24 Base64 characters.
    Dim salt(15) As Byte
    Using random = RandomNumberGenerator.Create()
      random.GetBytes(salt)
    End Using
    Dim oldSalt = PasswordSalt, oldHash = PasswordHash
    PasswordSalt = Convert.ToBase64String(salt)
    PasswordHash = Hash(PasswordSalt & "|" & newPassword)
    Try
      Save()
    Catch
      ' Admin.json was not written, so the password before stays in force.
      PasswordSalt = oldSalt
      PasswordHash = oldHash
      Throw
    End Try
  End Sub

  ''' <summary>Eliminates the password set: it goes back to the built-in one.</summary>
  Public Sub ResetPassword()
    Dim oldSalt = PasswordSalt, oldHash = PasswordHash
    PasswordSalt = ""
    PasswordHash = ""
    Try
      Save()
    Catch
      ' Admin.json was not written, so the own password stays in force.
      PasswordSalt = oldSalt
      PasswordHash = oldHash
      Throw
    End Try
  End Sub

  Private Shared Function Hash(text As String) As String
    ' Upper-case hex without separators, as the stored hashes are written.
    Using sha = SHA256.Create()
      Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "")
    End Using
  End Function

  Private Shared Function SameHash(a As String, b As String) As Boolean
    ' Every byte is compared whatever the first difference, so the time taken does not tell where
    ' it is. Different lengths give False at once; every hash here is 64 hex characters.
    Dim x = Encoding.ASCII.GetBytes(a), y = Encoding.ASCII.GetBytes(b)
    If x.Length <> y.Length Then Return False
    Dim difference = 0
    For i = 0 To x.Length - 1
      difference = difference Or (x(i) Xor y(i))
    Next
    Return difference = 0
  End Function
#Region "Persistence"

  Public Shared ReadOnly Property AdminFile() As String
    Get
      Return IO.Path.Combine(AppSettings.SettingsFolder, "Admin.json")
    End Get
  End Property

  Private Shared Function TryLoad() As AdminSettings
    If Not File.Exists(AdminFile) Then
      Return Nothing
    End If
    Try
      Return SettingsJson.Read(Of AdminSettings)(File.ReadAllText(AdminFile))
    Catch ex As Exception
      ' On a read failure the settings stay at their defaults, so the built-in password applies.
      SettingsJson.SetAsideDamagedFile(AdminFile, ex)
      Return Nothing
    End Try
  End Function

  Public Sub Save()
    SettingsJson.WriteFileSafely(AdminFile, SettingsJson.Write(Me))
  End Sub

#End Region

End Class
