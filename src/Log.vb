Imports System.IO

''' <summary>
''' Simple journal of the program: one text file per day under
''' %APPDATA%\LanviMex\Logs\, files older than thirty days being removed.
'''
''' Nothing is ever thrown from here: logging must never be the cause of a crash.
''' </summary>
Public NotInheritable Class Log

  ''' <summary>Folder holding the daily files (existing on disk or not).</summary>
  Public Shared ReadOnly Property Folder() As String
    Get
      Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LanviMex", "Logs")
    End Get
  End Property

  Public Shared Sub Info(message As String)
    Write("INFO ", message)
  End Sub

  Public Shared Sub Warn(message As String)
    Write("WARN ", message)
  End Sub

  ''' <summary>Records an error (and the exception attached to it, if there is one).</summary>
  Public Shared Sub [Error](where As String, ex As Exception)
    Write("ERROR", where & ": " & If(ex Is Nothing, "(no details)", ex.ToString()))
  End Sub

  Public Shared Sub [Error](message As String)
    Write("ERROR", message)
  End Sub

  Private Sub New()
  End Sub

  Private Shared ReadOnly _lock As New Object

  Private Shared _cleaned As Boolean

  Private Shared Sub Write(level As String, message As String)
    ' The line is built before the lock is taken, so its time is that of the call; the thread id
    ' separates lines from different threads.
    Dim line As String = String.Format("{0:HH:mm:ss.fff} {1} [{2}] {3}", DateTime.Now, level, Threading.Thread.CurrentThread.ManagedThreadId, message)
    SyncLock _lock
      Try
        ' Creating an existing folder does nothing, and a folder deleted while running is
        ' recreated.
        Directory.CreateDirectory(Folder)
        If Not _cleaned Then
          ' Set before the loop, so cleanup runs at most once per process even if it fails
          ' partway.
          _cleaned = True
          ' keeps the last thirty days only
          For Each oldFile As String In Directory.GetFiles(Folder, "*.log")
            If File.GetLastWriteTime(oldFile) < DateTime.Now.AddDays(-30) Then
              File.Delete(oldFile)
            End If
          Next
        End If
        ' The date is taken at each write, so a run that crosses midnight continues in the next
        ' day's file.
        File.AppendAllText(IO.Path.Combine(Folder, DateTime.Now.ToString("yyyy-MM-dd") & ".log"), line & Environment.NewLine)
      Catch
        ' the journal must never be the cause of a crash
      End Try
    End SyncLock
  End Sub
End Class
