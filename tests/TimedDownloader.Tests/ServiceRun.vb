''' <summary>
''' Runs a copy of TimedDownloader.exe under mono-service, as a user does, with its own config,
''' lock file and Mono file event log in a temp folder.
''' </summary>
Public Class ServiceRun
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own folder, named from a GUID in "N" form (no hyphens), so parallel
    ''' runs never share a config, lock file or event log, and Dispose deletes the whole tree.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "td-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Nothing here creates this folder, so Downloads returns an empty array until something else
    ''' creates it.
    ''' </summary>
    Public ReadOnly FileDirectory As String = Path.Combine(Folder, "files")
    ''' <summary>
    ''' Start writes these pairs into the config, so tests change them between the constructor and
    ''' Start; a value of Nothing drops the key from the config entirely.
    ''' </summary>
    Public ReadOnly Settings As New Dictionary(Of String, String)
    Private service As Process

    Public Sub New(downloadUrl As String)
        Directory.CreateDirectory(Folder)
        ' The copy sits beside the TimedDownloader.exe.config that Start writes, which is where
        ' the runtime looks for an executable's configuration file.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TimedDownloader.exe"), Path.Combine(Folder, "TimedDownloader.exe"))
        Settings("FileDirectory") = FileDirectory
        Settings("DaysToKeepFiles") = "7"
        Settings("PollingInterval") = "1100"
        Settings("DownloadURL") = downloadUrl
        Settings("Username") = ""
        Settings("Password") = ""
        Settings("SavedFileExtension") = "csv"
        Settings("Debug") = "False"
    End Sub

    Public Sub Start()
        ' The Where clause turns a Nothing value into a missing key, which is how a test removes a
        ' setting such as SavedFileExtension.
        Dim config = <configuration><appSettings>
                         <%= From s In Settings Where s.Value IsNot Nothing Select <add key=<%= s.Key %> value=<%= s.Value %>/> %>
                     </appSettings></configuration>
        config.Save(Path.Combine(Folder, "TimedDownloader.exe.config"))
        ' --no-daemon keeps mono-service in the foreground, so the started Process is the one Stop
        ' signals and Exited waits on; -l: puts the lock file in the run folder.
        Dim info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Path.Combine(Folder, "lock") & " TimedDownloader.exe") With {.UseShellExecute = False, .WorkingDirectory = Folder}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' This makes Mono write EventLog entries as files under Folder/log, where Entries reads
        ' them back.
        info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(Folder, "log")
        ' Start must run once, after all Settings changes; Stop, Exited and Dispose all use this
        ' handle.
        service = Process.Start(info)
    End Sub

    ''' <summary>Ends the service as `kill $(cat LOCKFILE)` does; True when it has exited.</summary>
    Public Function [Stop]() As Boolean
        ' kill without a signal option sends SIGTERM; WaitForExit here waits only for kill itself,
        ' and Exited then waits for the service.
        Process.Start("kill", service.Id.ToString()).WaitForExit()
        Return Exited()
    End Function

    Public Function Exited() As Boolean
        ' Waits up to 20 seconds and returns False if the process is still running by then.
        Return service.WaitForExit(20000)
    End Function

    Public Function Entries() As String()
        ' Entries returns the text of each .log file, and the tests treat each file as one entry.
        Dim logDir = Path.Combine(Folder, "log", "Application")
        ' An empty array before the first entry is written lets WaitUntil conditions call this
        ' safely.
        If Not Directory.Exists(logDir) Then Return {}
        Return Directory.GetFiles(logDir, "*.log").Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    Public Function Downloads() As String()
        If Not Directory.Exists(FileDirectory) Then Return {}
        ' Downloads land in day subfolders, so the search is recursive; only .csv names are
        ' matched.
        Return Directory.GetFiles(FileDirectory, "*.csv", SearchOption.AllDirectories)
    End Function

    ''' <summary>
    ''' The condition is checked before any sleep, so it returns True at once if it already holds;
    ''' otherwise it polls every 100 ms for about 20 seconds.
    ''' </summary>
    Public Shared Function WaitUntil(condition As Func(Of Boolean)) As Boolean
        Dim watch = Stopwatch.StartNew()
        Do Until condition()
            If watch.Elapsed.TotalSeconds > 20 Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills a service that is still running, so a failed assertion inside Using does not leave
        ' it behind.
        If service IsNot Nothing AndAlso Not service.HasExited Then service.Kill()
        Try
            ' An IOException from the delete is ignored so that Dispose does not throw out of a
            ' Using block.
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>
''' The download server on 127.0.0.1: serves Body, or asks for Basic credentials when set.
''' </summary>
Public Class TestServer
    Implements IDisposable

    ''' <summary>
    ''' Lines end in LF only, and tests compare downloaded file contents to this string exactly.
    ''' </summary>
    Public Const Body As String = "id,value" & vbLf & "1,42" & vbLf
    Public ReadOnly Url As String
    ''' <summary>
    ''' Holds one item per request received: the Authorization header, or Nothing when none was
    ''' sent.
    ''' </summary>
    Public ReadOnly Authorizations As New List(Of String)
    ''' <summary>
    ''' A "user:password" pair; when Nothing, every request is served without any check.
    ''' </summary>
    Public Credentials As String
    ''' <summary>
    ''' Any value other than 200 is sent back as the status with an empty body.
    ''' </summary>
    Public Status As Integer = 200
    Private ReadOnly listener As New HttpListener

    Public Sub New()
        ' Binding to port 0 lets the OS pick a free port, which is released again for HttpListener
        ' to use.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Url = "http://127.0.0.1:" & port & "/data.csv"
        ' The prefix covers the whole root, so any path on this port is answered, not only
        ' /data.csv.
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        ' A background thread does not keep the test process alive after the tests finish.
        Dim worker As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Function Requests() As Integer
        ' Serve adds to the list on the worker thread, so reads take the same lock.
        SyncLock Authorizations
            Return Authorizations.Count
        End SyncLock
    End Function

    Private Sub Serve()
        Try
            Do
                ' GetContext blocks until a request arrives and throws once the listener is
                ' closed, which ends the loop.
                Dim context = listener.GetContext()
                Dim auth = context.Request.Headers("Authorization")
                SyncLock Authorizations
                    Authorizations.Add(auth)
                End SyncLock
                ' The whole header must equal "Basic " plus the Base64 of the UTF-8 credentials; a
                ' missing header (Nothing) fails this check and gets the 401 challenge.
                If Credentials IsNot Nothing AndAlso auth <> "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(Credentials)) Then
                    context.Response.StatusCode = 401
                    context.Response.AddHeader("WWW-Authenticate", "Basic realm=""test""")
                ElseIf Status = 200 Then
                    Dim bytes = Encoding.UTF8.GetBytes(Body)
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                Else
                    context.Response.StatusCode = Status
                End If
                context.Response.Close()
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes the blocked GetContext throw, which ends the Serve thread.
        listener.Close()
    End Sub
End Class
