''' <summary>
''' DeviceDpi and LogicalToDeviceUnits for controls and forms: .NET Framework 4.6.2 and Mono's
''' Windows Forms have neither member, so the callers get them here, from the screen's real DPI.
''' </summary>
Public Module Dpi
   Private _dpi As Integer

   ''' <summary>DPI of the screen, read once (96 at 100%, 144 at 150%).</summary>
   Public ReadOnly Property DeviceDpi As Integer
      Get
         If _dpi = 0 Then
            Try
               Using screen = Graphics.FromHwnd(IntPtr.Zero)
                  _dpi = CInt(Math.Round(screen.DpiX))
               End Using
            Catch ex As Exception
               ' A system that cannot tell is drawn at 100%.
               _dpi = 96
            End Try
            If _dpi <= 0 Then _dpi = 96
         End If
         Return _dpi
      End Get
   End Property

   ''' <summary>A size given at 96 DPI in pixels of the screen: 40 at 150% gives 60.</summary>
   Public Function LogicalToDeviceUnits(value As Integer) As Integer
      Return CInt(Math.Round(value * DeviceDpi / 96.0))
   End Function
End Module
