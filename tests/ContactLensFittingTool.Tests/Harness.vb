Imports System.Net
Imports System.Reflection

''' <summary>What the tests share: the program's settings as Main sets them up, pumping the
''' message loop, finding controls, answering dialogs and a small update server on 127.0.0.1.</summary>
Friend Module Harness

    ''' <summary>Starts each test from the user's settings file as Main does, English and Light,
    ''' with no update check at start unless a test turns it on.</summary>
    Sub Start(Optional settingsText As String = Nothing)
        If settingsText IsNot Nothing Then File.WriteAllText(AppSettings.SettingsFile, settingsText)
        If settingsText Is Nothing AndAlso File.Exists(AppSettings.SettingsFile) Then File.Delete(AppSettings.SettingsFile)
        Program.Settings = AppSettings.Load()
        Program.Settings.UpdateCheckAtStart = settingsText IsNot Nothing AndAlso settingsText.Contains("update_check_at_start=1")
        Program.ResumeState = Nothing
        Theme.SetScheme(Program.Settings.ColourScheme)
        Lang.SetLanguage(Program.Settings.Language)
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            f.Dispose()
        Next
        ' An answer a test left waiting for a dialog that never came must not answer the next test's.
        For Each pending In Waiting.ToList()
            pending.Dispose()
        Next
        Waiting.Clear()
    End Sub

    Private ReadOnly Waiting As New List(Of Timer)

    ''' <summary>Runs the message loop for a while, or until done is true.</summary>
    Sub Pump(milliseconds As Integer, Optional done As Func(Of Boolean) = Nothing)
        Dim clock = Stopwatch.StartNew()
        While clock.ElapsedMilliseconds < milliseconds AndAlso (done Is Nothing OrElse Not done())
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>The task's result, with the message loop running meanwhile, as the program awaits
    ''' it on the window's thread.</summary>
    Function Finish(Of T)(task As Threading.Tasks.Task(Of T)) As T
        Pump(20000, Function() task.IsCompleted)
        Return task.GetAwaiter().GetResult()
    End Function

    Function Find(Of T As Control)(root As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each c As Control In root.Controls
            If TypeOf c Is T Then found.Add(CType(c, T))
            found.AddRange(Find(Of T)(c))
        Next
        Return found
    End Function

    Function Button(root As Control, text As String) As ModernButton
        Return Find(Of ModernButton)(root).First(Function(b) b.Text = text)
    End Function

    ''' <summary>Every text shown in a control and its children.</summary>
    Function Texts(root As Control) As String
        Return root.Text & " " & String.Join(" ", Find(Of Control)(root).Select(Function(c) c.Text))
    End Function

    ''' <summary>Once a dialog of type T is on screen and ready, hands it to answer, which closes
    ''' it. A dialog still open after 30 s is closed so that no test hangs.</summary>
    Sub WhenOpen(Of T As Form)(answer As Action(Of T), Optional ready As Func(Of T, Boolean) = Nothing)
        Dim timer As New Timer With {.Interval = 50}
        Waiting.Add(timer)
        Dim clock = Stopwatch.StartNew()
        AddHandler timer.Tick,
            Sub()
                Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                If f Is Nothing AndAlso clock.ElapsedMilliseconds < 30000 Then Return
                If f IsNot Nothing AndAlso ready IsNot Nothing AndAlso Not ready(f) AndAlso clock.ElapsedMilliseconds < 30000 Then Return
                timer.Dispose()
                If f IsNot Nothing Then answer(f)
            End Sub
        timer.Start()
    End Sub

    ''' <summary>Answers a message box with the button of that text.</summary>
    Sub Answer(dialog As Form, buttonText As String)
        Button(dialog, buttonText).PerformClick()
    End Sub

    Function PrivateField(owner As Object, name As String) As Object
        Return owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner)
    End Function

    Function CallPrivate(owner As Object, name As String, ParamArray args As Object()) As Object
        Return owner.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(owner, args)
    End Function

    ''' <summary>Serves the files of a folder on 127.0.0.1 until disposed, as the update server
    ''' serves update.json and the installer.</summary>
    Function Serve(folder As String, ByRef url As String) As IDisposable
        Dim port = New Random().Next(20000, 60000)
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        url = $"http://127.0.0.1:{port}/update.json"
        ' Each request is answered from a callback, so no thread waits on the listener.
        Dim answer As AsyncCallback = Nothing
        answer = Sub(result)
                     Try
                         Dim context = listener.EndGetContext(result)
                         listener.BeginGetContext(answer, Nothing)
                         Dim file = Path.Combine(folder, Path.GetFileName(context.Request.Url.LocalPath))
                         If IO.File.Exists(file) Then
                             Dim bytes = IO.File.ReadAllBytes(file)
                             context.Response.ContentLength64 = bytes.Length
                             context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                         Else
                             context.Response.StatusCode = 404
                         End If
                         context.Response.Close()
                     Catch
                     End Try
                 End Sub
        listener.BeginGetContext(answer, Nothing)
        Return New Stopper(listener)
    End Function

    Private NotInheritable Class Stopper
        Implements IDisposable
        Private ReadOnly _listener As HttpListener
        Sub New(listener As HttpListener)
            _listener = listener
        End Sub
        Sub Dispose() Implements IDisposable.Dispose
            _listener.Close()
        End Sub
    End Class

    ''' <summary>A new empty folder under the temp folder.</summary>
    Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "clft-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Writes an installer and its update.json as the publish window does, and returns
    ''' the folder.</summary>
    Function Release(version As String, Optional installerBytes As Byte() = Nothing) As String
        Dim folder = NewFolder()
        Dim msi = Path.Combine(folder, $"ContactLensFittingTool-Setup-{version}.msi")
        File.WriteAllBytes(msi, If(installerBytes, Text.Encoding.ASCII.GetBytes("installer " & version)))
        File.WriteAllText(Path.Combine(folder, "update.json"),
            $"{{""version"":""{version}"",""released"":""2026-12-01"",""file"":""{Path.GetFileName(msi)}"",""size"":{New FileInfo(msi).Length},""sha256"":""{UpdateService.FileSha256(msi)}"",""notes"":""Faster fitting""}}")
        Return folder
    End Function

End Module

''' <summary>Keys as the user presses them on a control.</summary>
Friend Module Keyboard

    Sub Press(c As Control, key As Keys)
        If TypeOf c Is StepValue Then
            CallPrivate(c, "OnKeyDown", New KeyEventArgs(key))
        Else
            CallPrivate(c, "ProcessCmdKey", New Message(), key)
        End If
    End Sub

    ''' <summary>Types the text into a box and presses Enter.</summary>
    Sub TypeValue(box As StepValue, text As String)
        For Each ch In text
            CallPrivate(box, "OnKeyPress", New KeyPressEventArgs(ch))
        Next
        Press(box, Keys.Enter)
    End Sub

    Sub Wheel(box As StepValue, delta As Integer)
        CallPrivate(box, "OnMouseWheel", New HandledMouseEventArgs(MouseButtons.None, 0, 0, 0, delta))
    End Sub

End Module
