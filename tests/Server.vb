Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>A local HTTP server for the update tests: serves the files of one folder on
''' 127.0.0.1 at a free port, and 404 for anything else.</summary>
Public NotInheritable Class Server
   Implements IDisposable

   Private ReadOnly _listener As New HttpListener
   ''' <summary>
   ''' A folder of its own under the temp path, named by a new GUID, so servers made one after
   ''' another do not share files.
   ''' </summary>
   Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "served-" & Guid.NewGuid().ToString("N"))
   Public ReadOnly Address As String

   Public Sub New()
      Directory.CreateDirectory(Folder)
      ' Binding a TcpListener to port 0 lets the system pick a free loopback port; it is stopped
      ' again so that the HttpListener can take that port.
      Dim probe As New TcpListener(IPAddress.Loopback, 0)
      probe.Start()
      Dim port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
      probe.Stop()
      Address = $"http://127.0.0.1:{port}/"
      _listener.Prefixes.Add(Address)
      _listener.Start()
      ' Serve blocks on GetContext, so it runs on its own background thread, which does not keep
      ' the test process alive.
      Dim thread As New Thread(AddressOf Serve) With {.IsBackground = True}
      thread.Start()
   End Sub

   ''' <summary>Writes update.json of the given version, beside an installer of the given bytes.</summary>
   Public Function Offer(version As String, installer As Byte()) As UpdateInfo
      File.WriteAllBytes(Path.Combine(Folder, "setup.exe"), installer)
      Program.Settings.UpdateUrl = Address & "update.json"
      ' The installer is written first, because the info returned is built from that file.
      Return PublishUpdateDialog.WriteUpdateInfo(Path.Combine(Folder, "setup.exe"), New Version(version), "Notes")
   End Function

   Private Sub Serve()
      Try
         Do
            Dim context = _listener.GetContext()
            ' The request path maps straight onto Folder, so "/update.json" becomes update.json
            ' inside Folder once the leading slash is trimmed.
            Dim file = Path.Combine(Folder, context.Request.Url.AbsolutePath.TrimStart("/"c))
            If IO.File.Exists(file) Then
               Dim bytes = IO.File.ReadAllBytes(file)
               context.Response.ContentLength64 = bytes.Length
               context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            Else
               context.Response.StatusCode = 404
            End If
            ' Closing the response ends it in both branches, so a 404 is sent back too rather than
            ' left hanging.
            context.Response.Close()
         Loop
      Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
         ' Stopped.
      End Try
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      ' Closing the listener makes the blocked GetContext in Serve throw one of the caught
      ' exceptions, which ends its loop and its thread.
      _listener.Close()
   End Sub
End Class
