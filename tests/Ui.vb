Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

''' <summary>Runs the window tests on one thread of their own, as the program runs its windows,
''' answers the modal windows they open, and reaches the members a user reaches by mouse or key.</summary>
Public Module Ui
   Private ReadOnly Work As New BlockingCollection(Of Action)
   Private _thread As Thread
   Private _answerFailure As Exception

   ''' <summary>Runs body on the window thread with fresh settings (English, light scheme).</summary>
   Public Sub Run(body As Action)
      If _thread Is Nothing Then
         _thread = New Thread(Sub()
                                 For Each item In Work.GetConsumingEnumerable()
                                    item()
                                 Next
                              End Sub) With {.IsBackground = True}
         _thread.SetApartmentState(ApartmentState.STA)
         _thread.Start()
      End If
      Dim failure As Exception = Nothing
      Using done As New ManualResetEventSlim
         Work.Add(Sub()
                     Try
                        Fresh()
                        body()
                        failure = _answerFailure
                     Catch ex As Exception
                        failure = ex
                     Finally
                        For Each form In Application.OpenForms.Cast(Of Form)().ToList()
                           form.Dispose()
                        Next
                        done.Set()
                     End Try
                  End Sub)
         done.Wait()
      End Using
      If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
   End Sub

   Private Sub Fresh()
      _answerFailure = Nothing
      Answers.Clear()
      Busy.Clear()
      For Each file In Directory.GetFiles(AppSettings.SettingsFolder)
         IO.File.Delete(file)
      Next
      Program.Settings = New AppSettings()
      Theme.SetScheme(ColourScheme.Light)
      Lang.SetLanguage(AppLanguage.English)
      GetType(Program).GetField("_restartMainWindow", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, False)
   End Sub

   Private ReadOnly Answers As New Queue(Of KeyValuePair(Of Type, Action(Of Form)))
   Private ReadOnly Busy As New HashSet(Of Form)

   ''' <summary>Once a window of type T is open, not closing and not in the middle of an earlier
   ''' answer, hands it to answer from inside its modal loop; answers are given in the order they
   ''' were asked for. A failing answer closes the window and fails the test.</summary>
   Public Sub Answer(Of T As Form)(answer As Action(Of T))
      Answers.Enqueue(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(f) answer(DirectCast(f, T))))
      ' A timer for each answer, so that one can tick while another's answer waits in a dialog.
      Dim timer As New Windows.Forms.Timer With {.Interval = 50}
      AddHandler timer.Tick,
         Sub()
            If Answers.Count = 0 Then
               timer.Dispose()
               Return
            End If
            Dim form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(
               Function(f) Answers.Peek().Key.IsInstanceOfType(f) AndAlso f.Visible AndAlso
                           f.DialogResult = DialogResult.None AndAlso Not Busy.Contains(f))
            If form Is Nothing Then Return
            Busy.Add(form)
            Try
               Answers.Dequeue().Value.Invoke(form)
            Catch ex As Exception
               _answerFailure = If(_answerFailure, ex)
               form.Close()
            Finally
               Busy.Remove(form)
            End Try
         End Sub
      timer.Start()
   End Sub

   ''' <summary>Lets the window thread handle what is waiting, posted calls among them.</summary>
   Public Sub Pump(Optional milliseconds As Integer = 200)
      Dim until = Date.Now.AddMilliseconds(milliseconds)
      Do
         Application.DoEvents()
         Thread.Sleep(10)
      Loop While Date.Now < until
   End Sub

   ''' <summary>Waits for a task begun on the window thread, letting that thread run its
   ''' continuations meanwhile, as the program's message loop does; a failure is thrown.</summary>
   Public Function Completed(Of T)(task As Task(Of T)) As T
      Completed(DirectCast(task, Task))
      Return task.Result
   End Function

   Public Sub Completed(task As Task)
      While Not task.IsCompleted
         Pump(20)
      End While
      If task.IsFaulted Then ExceptionDispatchInfo.Capture(task.Exception.GetBaseException()).Throw()
   End Sub

   ''' <summary>A new main window, shown as the program shows it.</summary>
   Public Function ShowMain() As MainForm
      Dim main As New MainForm()
      main.Show()
      Pump()
      Return main
   End Function

   Public Function Find(Of T As Control)(root As Control) As List(Of T)
      Dim found As New List(Of T)
      For Each child As Control In root.Controls
         If TypeOf child Is T Then found.Add(DirectCast(child, T))
         found.AddRange(Find(Of T)(child))
      Next
      Return found
   End Function

   ''' <summary>All the texts of the labels below root, a line each.</summary>
   Public Function TextOf(root As Control) As String
      Return String.Join(vbLf, Find(Of Label)(root).Select(Function(l) l.Text))
   End Function

   ''' <summary>The button (rail item, tab, swatch...) whose text or accessible name is given.</summary>
   Public Function ButtonNamed(root As Control, name As String) As ButtonBase
      Return Find(Of ButtonBase)(root).First(Function(b) b.Text = name OrElse b.AccessibleName = name)
   End Function

   Public Function MenuNamed(main As MainForm, ParamArray path As String()) As ToolStripMenuItem
      Dim items = main.MainMenuStrip.Items
      Dim item As ToolStripMenuItem = Nothing
      For Each name In path
         item = items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = name)
         items = item.DropDownItems
      Next
      Return item
   End Function

   ''' <summary>Calls a member that is not public, as the framework calls it for a click or a key.</summary>
   Public Function CallMember(target As Object, name As String, ParamArray args As Object()) As Object
      Dim type = If(TryCast(target, Type), target.GetType())
      Dim instance = If(TypeOf target Is Type, Nothing, target)
      Do
         Dim method = type.GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or
                                      BindingFlags.NonPublic Or BindingFlags.DeclaredOnly).
            FirstOrDefault(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
         If method IsNot Nothing Then Return method.Invoke(instance, args)
         type = type.BaseType
      Loop
   End Function

   Public Function Field(target As Object, name As String) As Object
      Dim type = If(TryCast(target, Type), target.GetType())
      Dim instance = If(TypeOf target Is Type, Nothing, target)
      Return type.GetField(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic).GetValue(instance)
   End Function

   Public Sub Click(control As Control)
      CallMember(control, "OnClick", EventArgs.Empty)
   End Sub

   Public Function Key(control As Control, keyData As Keys) As Boolean
      Return CBool(CallMember(control, "ProcessCmdKey", New Message(), keyData))
   End Function

   ''' <summary>Runs body with folder alone on the PATH, so that the xdg-open the program hands
   ''' addresses to is the one in folder, or none, on any machine.</summary>
   Public Sub WithPath(folder As String, body As Action)
      Dim systemPath = Environment.GetEnvironmentVariable("PATH")
      Environment.SetEnvironmentVariable("PATH", folder)
      Try
         body()
      Finally
         Environment.SetEnvironmentVariable("PATH", systemPath)
      End Try
   End Sub

   ''' <summary>True when the main window was closed to be built again (scheme or language changed).</summary>
   Public ReadOnly Property Restarting As Boolean
      Get
         Return CBool(Field(GetType(Program), "_restartMainWindow"))
      End Get
   End Property
End Module
