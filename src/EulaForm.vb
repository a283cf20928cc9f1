''' <summary>The licence agreement of the program, read-only and scrollable, from the plain text
''' file embedded in the program (Licence.txt).</summary>
Public NotInheritable Class EulaForm
   Inherits DialogBase

   Public Sub New()
      SetTitle(Tr("Licence agreement"), Program.ProductTitle)
      ClientSize = New Size(680, 540)
      Dim agreement As String = ""
      Using stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Licence.txt")
         If stream IsNot Nothing Then
            Using reader As New IO.StreamReader(stream, System.Text.Encoding.UTF8)
               agreement = reader.ReadToEnd()
            End Using
         End If
      End Using
      Body.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
                                          .Dock = DockStyle.Fill, .Font = Theme.BodyFont, .Text = agreement,
                                          .BorderStyle = BorderStyle.FixedSingle, .TabStop = False})
      Dim close = AddFooterButton(Tr("Close"), ButtonKind.Primary)
      ' Close is also the Escape key.
      close.DialogResult = DialogResult.Cancel
      CancelButton = close
   End Sub
End Class
