' Describes one available update: its version, release text, file name, download address, byte
' size, SHA-256 text and notes, with the version formatted by UpdateService.VersionText.
Option Strict On
Imports System.Text.Json.Serialization
Imports System.Security.Cryptography

Public NotInheritable Class UpdateInfo
   Public Property Version As Version
   Public Property Released As String = ""
   Public Property FileName As String = ""
   Public Property DownloadUrl As String = ""
   Public Property Size As Long
   Public Property Sha256 As String = ""
   Public Property Notes As String = ""

   Public ReadOnly Property VersionText As String
      Get
         Return UpdateService.VersionText(Version)
      End Get
   End Property
End Class
