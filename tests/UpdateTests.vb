Imports System.IO
Imports System.Net
Imports System.Threading
Imports Xunit

' Each test starts Update as it starts itself (My.MyApplication.Main on an STA thread) against an update
' server that the test serves on 127.0.0.1, and reads the window's own controls.
Public Class UpdateTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own version file under a fresh GUID name in the startup folder, so runs
    ''' never read each other's version, and only the file name reaches Update through -FileVersion.
    ''' </summary>
    Private ReadOnly VersionFile As String = Path.Combine(Application.StartupPath, Guid.NewGuid().ToString() & ".txt")
    Private ReadOnly Server As New HttpListener
    Private ReadOnly Url As String
    Private ReadOnly Files As New Dictionary(Of String, Byte())
    Private ReadOnly Asked As New List(Of String)
    ''' <summary>
    ''' Starts set, so requests are answered at once; a test that resets it holds every request
    ''' inside Serve, which keeps the window in its checking state for as long as the test needs.
    ''' </summary>
    Private ReadOnly Answer As New ManualResetEventSlim(True)
    ' One thread shows every window: Mono's WinForms posts WebClient's events to the first thread that ran a window.
    Private Shared ReadOnly Runs As New Concurrent.BlockingCollection(Of String())
    ''' <summary>
    ''' The window thread sets this after each Main returns; Start resets it before queuing a run,
    ''' so a Set left by the previous window is not read as this window closing.
    ''' </summary>
    Private Shared ReadOnly Closed As New ManualResetEventSlim
    ''' <summary>
    ''' Initializing a shared field starts the one window thread when the class is first used, and
    ''' every later test queues its arguments to that same thread.
    ''' </summary>
    Private Shared ReadOnly Window As Thread = ShowWindows()
    Private Shown As Form1

    Public Sub New()
        ' Port 0 lets the system pick a free loopback port, which is freed again before
        ' HttpListener claims the same number.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        Server.Prefixes.Add(Url)
        Server.Start()
        ' Serve re-arms the listener before answering, so later requests are accepted even while
        ' one is blocked on Answer.
        Server.BeginGetContext(AddressOf Serve, Nothing)
        File.WriteAllText(VersionFile, "1.0")
        Files("notes.txt") = Text.Encoding.UTF8.GetBytes("Release notes")
    End Sub

    Private Sub Serve(result As IAsyncResult)
        Dim context = Server.EndGetContext(result)
        Server.BeginGetContext(AddressOf Serve, Nothing)
        ' A request for "/version.txt" becomes the key "version.txt"; any name missing from Files,
        ' such as setup.exe unless a test stores it, gets a 404.
        Dim name = context.Request.Url.AbsolutePath.TrimStart("/"c)
        SyncLock Asked
            Asked.Add(name)
        End SyncLock
        Answer.Wait()
        Dim body As Byte() = Nothing
        If Files.TryGetValue(name, body) Then context.Response.OutputStream.Write(body, 0, body.Length) Else context.Response.StatusCode = 404
        context.Response.Close()
    End Sub

    ''' <summary>
    ''' Stores the version the server will report, queues Update's arguments to the window thread,
    ''' then waits until a Form1 has a window handle so that Invoke on it works.
    ''' </summary>
    Private Function Start(servedVersion As String, Optional processId As Integer = 0, Optional versionUrl As String = Nothing,
                           Optional fileVersion As String = Nothing) As Form1
        Files("version.txt") = Text.Encoding.UTF8.GetBytes(servedVersion)
        ' If replaces only Nothing, so passing an empty fileVersion sends "-FileVersion=" with no
        ' name.
        Dim args = {"-FileVersion=" & If(fileVersion, Path.GetFileName(VersionFile)), "-versionurl=" & If(versionUrl, Url & "version.txt"),
                    "-updatetexturl=" & Url & "notes.txt", "-updatefileurl= " & Url & "setup.exe", "-processid=" & processId}
        Closed.Reset()
        Runs.Add(args)
        WaitFor(Function()
                    Shown = Application.OpenForms.OfType(Of Form1).FirstOrDefault()
                    Return Shown IsNot Nothing AndAlso Shown.IsHandleCreated
                End Function)
        Return Shown
    End Function

    Private Shared Function ShowWindows() As Thread
        Dim thread As New Thread(Sub()
                                     ' Runs one queued argument array at a time; Main returns only
                                     ' when its window closes, and Closed then marks that.
                                     For Each args In Runs.GetConsumingEnumerable()
                                         Try
                                             Global.Update.My.MyApplication.Main(args)
                                         Catch ex As Exception
                                             ' A crash leaves the window's work undone: the test that started it fails on that.
                                         End Try
                                         Closed.Set()
                                     Next
                                 End Sub) With {.IsBackground = True}
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        Return thread
    End Function

    ''' <summary>
    ''' Polls every 20 ms and fails the test through Assert once the deadline passes, so the default
    ''' 10 seconds allows about 500 checks.
    ''' </summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 10)
        Dim deadline = Now.AddSeconds(seconds)
        Do Until condition()
            Assert.True(Now < deadline, "timed out")
            Thread.Sleep(20)
        Loop
    End Sub

    Private Sub AssertClosesWithin(seconds As Integer)
        Assert.True(Closed.Wait(seconds * 1000), "the window is still open")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closes a window only while it is still open, doing so on the window thread, and waits
        ' for Main to return so the next test starts with no window.
        If Shown IsNot Nothing AndAlso Not Closed.IsSet Then
            Shown.Invoke(Sub() Shown.Close())
            Closed.Wait()
        End If
        ' A request held back stays unanswered: its answer would reach the closed window during a later test.
        If Answer.IsSet Then Server.Close()
        File.Delete(VersionFile)
    End Sub

    <Fact>
    Public Sub StartReadsTheArgumentsAndOpensTheWindow()
        ' Holding the answer keeps the label at its checking text while the test reads it.
        Answer.Reset()
        Dim form = Start("1.0")
        WaitFor(Function() Asked.Contains("version.txt"))
        Assert.Equal("Checking for Updates", form.Label1.Text)
        Assert.NotNull(form.PictureBox1.Image)
        Assert.NotNull(form.Icon)
    End Sub

    <Fact>
    Public Sub UpToDateSaysSoAndClosesByItself()
        File.WriteAllText(VersionFile, "3.5")
        ' The trailing CRLF on the served version must not stop it from matching the "3.5" stored
        ' locally.
        Dim form = Start("3.5" & vbCrLf)
        WaitFor(Function() form.Label1.Text = "You are using the latest version.")
        AssertClosesWithin(5)
    End Sub

    <Fact>
    Public Sub MissingVersionFileIsCreatedAndCountsAsOnePointZero()
        File.Delete(VersionFile)
        Dim form = Start("1.0")
        WaitFor(Function() form.Label1.Text = "You are using the latest version.")
        Assert.True(File.Exists(VersionFile))
        AssertClosesWithin(5)
    End Sub

    <Fact>
    Public Sub EmptyVersionFileNameCountsAsOnePointZero()
        Dim form = Start("1.0", fileVersion:="")
        WaitFor(Function() form.Label1.Text = "You are using the latest version.")
        AssertClosesWithin(5)
    End Sub

    <Fact>
    Public Sub UpdateAvailableShowsTheNotesAndTheButton()
        Dim form = Start("2.0")
        WaitFor(Function() form.ButtonUpdate.Visible)
        Assert.Equal("There are new updates available.", form.Label1.Text)
        Assert.Equal("Release notes", form.TextBox1.Text)
        Assert.True(form.ButtonUpdate.Enabled)
    End Sub

    <Fact>
    Public Sub DownloadAndInstallSavesAndStartsTheUpdateAndEndsTheProgram()
        Dim saved = Path.Combine(Application.StartupPath, "update_tmp.exe")
        ' The installer writes its log to the current folder, not the startup folder.
        Dim log = Path.Combine(Environment.CurrentDirectory, "installer.log")
        File.Delete(saved)
        File.Delete(log)
        Files("setup.exe") = File.ReadAllBytes(Path.Combine(Application.StartupPath, "Installer.exe"))
        ' The sleep process's id goes to -processid, and the test expects that process to be ended
        ' once the update starts.
        Dim program = Process.Start("sleep", "600")
        Dim form = Start("2.0", program.Id)
        WaitFor(Function() form.ButtonUpdate.Visible)
        form.Invoke(Sub() form.ButtonUpdate.PerformClick())
        AssertClosesWithin(10)
        Assert.Equal(Files("setup.exe"), File.ReadAllBytes(saved))
        Assert.True(program.WaitForExit(5000))
        WaitFor(Function() File.Exists(log))
    End Sub

    <Fact>
    Public Sub FailedDownloadIsAConnectionErrorAndEndsNothing()
        ' No setup.exe is stored here, so the download gets a 404.
        Dim program = Process.Start("sleep", "600")
        Dim form = Start("2.0", program.Id)
        WaitFor(Function() form.ButtonUpdate.Visible)
        form.Invoke(Sub() form.ButtonUpdate.PerformClick())
        WaitFor(Function() form.TextBox1.Text.Contains("Check you internet connection or firewall."))
        Assert.Equal("Connection Error", form.Label1.Text)
        ' Still running after 1.5 seconds shows the failed download ended nothing; the test then
        ' kills it itself.
        Assert.False(program.WaitForExit(1500))
        program.Kill()
    End Sub

    <Fact>
    Public Sub CancelClosesTheWindow()
        Answer.Reset()
        Dim form = Start("1.0")
        form.Invoke(Sub() form.ButtonCancel.PerformClick())
        AssertClosesWithin(5)
    End Sub

    <Fact>
    Public Sub CountdownInTheTitleClosesTheWindowAfterThirtySeconds()
        Answer.Reset()
        Dim started = Now
        Dim form = Start("1.0")
        Dim titles As New List(Of String)
        ' Samples the title every 100 ms and records only changes, failing if the window is still
        ' open after 40 seconds.
        Do Until Closed.Wait(100)
            If titles.LastOrDefault() <> form.Text Then titles.Add(form.Text)
            Assert.True(Now < started.AddSeconds(40), "the window is still open")
        Loop
        ' The first three distinct titles show the countdown starting at 30 after the plain title.
        Assert.Equal({"Software Update", "Software Update [30]", "Software Update [29]"}, titles.Take(3))
        Assert.InRange((Now - started).TotalSeconds, 29, 40)
    End Sub

    <Theory>
    <InlineData("http://127.0.0.1:1/version.txt")>
    <InlineData("not a url")>
    Public Sub UnreachableOrMalformedUrlIsAConnectionError(versionUrl As String)
        ' Port 1 on loopback is expected to refuse the connection, and "not a url" cannot be
        ' parsed; both must end as a connection error.
        Dim form = Start("1.0", versionUrl:=versionUrl)
        WaitFor(Function() form.TextBox1.Text.Contains("Check you internet connection or firewall."))
        Assert.Equal("Connection Error", form.Label1.Text)
    End Sub
End Class
