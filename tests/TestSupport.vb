' The windows of these tests share one display and the settings folder, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Folders for the tests, and a settings folder of the test run in place of the user's.
''' </summary>
Friend Module TestFolders
    Private ReadOnly Root As String = CreateRoot()

    Private Function CreateRoot() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "pelnorix-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Mono finds LocalApplicationData in XDG_DATA_HOME, so settings, profiles and the account
    ''' file stay inside the test run. Test classes call it in their constructor: Mono reads the
    ''' folder when it compiles the first method that uses it, which may be before that method runs.
    ''' </summary>
    Friend Sub UseTestAppData()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "data"))
    End Sub

    Friend Function NewFolder() As String
        Dim folder = Path.Combine(Root, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Writes a file, and its folders, below root.
    ''' </summary>
    Friend Function WriteFile(root As String, relativePath As String, Optional content As String = "data") As String
        Dim filePath = Path.Combine(root, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        File.WriteAllText(filePath, content)
        Return filePath
    End Function

    ''' <summary>
    ''' A small World of Warcraft folder: game files, an add-on and saved settings.
    ''' </summary>
    Friend Function NewGameFolder() As String
        Dim source = NewFolder()
        WriteFile(source, Path.Combine("_retail_", "Wow.exe"))
        WriteFile(source, Path.Combine("_retail_", "Interface", "AddOns", "Bags", "Bags.lua"))
        WriteFile(source, Path.Combine("_retail_", "WTF", "Config.wtf"))
        Return source
    End Function
End Module

''' <summary>
''' The main window with its messages recorded and answered instead of shown.
''' </summary>
Friend Class TestMainForm
    Inherits MainForm

    Friend ReadOnly Messages As New List(Of String)
    Friend Answer As DialogResult = DialogResult.OK

    ''' <summary>
    ''' Fills in and closes each dialog once it is shown, as a user would.
    ''' </summary>
    Friend AnswerDialog As Action(Of Form)

    Friend Overrides Function ShowMessage(message As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
        Messages.Add(message)
        Return Answer
    End Function

    Friend Overrides Function ShowDialogBox(dialog As Form) As DialogResult
        AddHandler dialog.Shown, Sub(sender, e) AnswerDialog(dialog)
        Return MyBase.ShowDialogBox(dialog)
    End Function

    ''' <summary>
    ''' The control of a dialog that shows the text, at any depth.
    ''' </summary>
    Friend Shared Function Find(Of T As Control)(parent As Control, text As String) As T
        For Each child As Control In parent.Controls
            If TypeOf child Is T AndAlso child.Text = text Then Return DirectCast(child, T)
            Dim found = Find(Of T)(child, text)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Answers a profile name dialog with the name, by its button.
    ''' </summary>
    Friend Shared Function TypeProfileName(name As String, button As String) As Action(Of Form)
        Return Sub(dialog)
                   dialog.Controls.OfType(Of TextBox)().Single().Text = name
                   Find(Of Button)(dialog, button).PerformClick()
               End Sub
    End Function

    ''' <summary>
    ''' Mono's Windows Forms hands every await back to the thread that first made a window, so all
    ''' window tests run on this one thread.
    ''' </summary>
    Private Shared ReadOnly WindowWork As New Concurrent.BlockingCollection(Of Action)

    Shared Sub New()
        Dim windowThread As New Thread(
            Sub()
                SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                For Each work As Action In WindowWork.GetConsumingEnumerable()
                    work()
                Next
            End Sub) With {.IsBackground = True}
        windowThread.SetApartmentState(ApartmentState.STA)
        windowThread.Start()
    End Sub

    Friend Shared Sub OnWindowThread(test As Action)
        Dim failure As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
        Using done As New ManualResetEventSlim()
            WindowWork.Add(Sub()
                               Try
                                   test()
                               Catch ex As Exception
                                   failure = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
                               Finally
                                   done.Set()
                               End Try
                           End Sub)
            done.Wait()
        End Using
        failure?.Throw()
    End Sub

    ''' <summary>
    ''' Shows the window, on the window thread. It opens with default settings unless the saved
    ''' ones are kept.
    ''' </summary>
    Friend Shared Function Open(Optional keepSavedSettings As Boolean = False) As TestMainForm
        If Not keepSavedSettings Then File.Delete(Path.Combine(AppSettingsService.SettingsDirectory, "settings.json"))
        Dim form As New TestMainForm()
        form.Show()
        Return form
    End Function

    ''' <summary>
    ''' Runs the message loop until the condition holds, for 30 seconds at the most.
    ''' </summary>
    Friend Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline = DateTime.UtcNow.AddSeconds(30)
        While Not condition()
            If DateTime.UtcNow > deadline Then Throw New TimeoutException("The window did not finish in time.")
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub
End Class

''' <summary>
''' Records each report at once, on the copying thread, and may act on it.
''' </summary>
Friend Class ProgressRecorder(Of T)
    Implements IProgress(Of T)

    Friend ReadOnly Reports As New List(Of T)
    Friend OnReport As Action(Of T)

    Public Sub Report(value As T) Implements IProgress(Of T).Report
        Reports.Add(value)
        OnReport?.Invoke(value)
    End Sub
End Class

''' <summary>
''' A website on this machine that gives every request the same answer.
''' </summary>
Friend NotInheritable Class LocalWebsite
    Implements IDisposable

    Private ReadOnly listener As New HttpListener()
    Friend ReadOnly Url As String
    Friend RequestedPath As String

    Friend Sub New(status As Integer, body As String)
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Url = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}"
        probe.Stop()
        listener.Prefixes.Add(Url & "/")
        listener.Start()
        Task.Run(Sub()
                     Try
                         While True
                             Dim context = listener.GetContext()
                             RequestedPath = context.Request.Url.AbsolutePath
                             Dim bytes = Encoding.UTF8.GetBytes(body)
                             context.Response.StatusCode = status
                             context.Response.ContentType = "application/json"
                             context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                             context.Response.Close()
                         End While
                     Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                     End Try
                 End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class

''' <summary>
''' Answers the account service's requests in place of the website, and keeps them.
''' </summary>
Friend Class FakeWebsiteHandler
    Inherits HttpMessageHandler

    Friend ReadOnly Requests As New List(Of HttpRequestMessage)
    Friend Respond As Func(Of HttpRequestMessage, HttpResponseMessage)

    Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
        Requests.Add(request)
        Return Task.FromResult(Respond(request))
    End Function
End Class
