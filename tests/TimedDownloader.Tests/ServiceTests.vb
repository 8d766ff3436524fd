''' <summary>
''' Each test starts the real TimedDownloader.exe under mono-service and reads what it leaves:
''' downloaded files, the folders, and the entries in Mono's file event log.
''' </summary>
Public Class ServiceTests

    <Fact>
    Public Sub StartReadsSettingsStripsTheDotAndLogsStarted()
        ' VB disposes a multi-resource Using in reverse order, so the service is killed before the
        ' server closes.
        Using server As New TestServer, run As New ServiceRun(server.Url)
            ' The leading dot checks that the service strips it: the log must show "csv" and the
            ' file must end in ".csv", not "..csv".
            run.Settings("SavedFileExtension") = ".csv"
            run.Settings("Password") = "secret"
            run.Start()
            ' The first download is the point at which the test looks for the started entry.
            Assert.True(ServiceRun.WaitUntil(Function() run.Downloads().Length > 0))
            ' Single also asserts that exactly one entry contains the started text.
            Dim started = run.Entries().Single(Function(e) e.Contains("Timed downloader started."))
            Assert.Contains("Polling interval: 1100", started)
            Assert.Contains("Password: (Hidden)", started)
            Assert.DoesNotContain("secret", started)
            Assert.Contains("Extension: csv", started)
            Assert.Matches("\d{14}\.csv$", run.Downloads()(0))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadsEveryIntervalIntoDayFolders()
        Using server As New TestServer, run As New ServiceRun(server.Url)
            run.Start()
            ' Two files holding Body prove at least two polls at the 1100 ms interval.
            Assert.True(ServiceRun.WaitUntil(Function() run.Downloads().Count(Function(f) File.ReadAllText(f) = TestServer.Body) >= 2))
            For Each download In run.Downloads()
                Dim name = Path.GetFileNameWithoutExtension(download)
                Assert.Matches("^\d{14}$", name)
                ' The day folder is the first eight digits of the fourteen-digit file name,
                ' directly under FileDirectory.
                Assert.Equal(Path.Combine(run.FileDirectory, name.Substring(0, 8), name & ".csv"), download)
            Next
            ' An empty Username uses default credentials, which send no Basic header.
            Assert.All(server.Authorizations.ToArray(), Sub(a) Assert.Null(a))
        End Using
    End Sub

    <Fact>
    Public Sub UsernameAnswersTheBasicChallenge()
        ' Downloads pass only if the Basic header matches "reader:pa55"; otherwise every request
        ' gets a 401.
        Using server As New TestServer With {.Credentials = "reader:pa55"}, run As New ServiceRun(server.Url)
            run.Settings("Username") = "reader"
            run.Settings("Password") = "pa55"
            run.Start()
            Assert.True(ServiceRun.WaitUntil(Function() run.Downloads().Any(Function(f) File.ReadAllText(f) = TestServer.Body)))
        End Using
    End Sub

    <Fact>
    Public Sub CleanUpDeletesOldFilesWithTheExtensionAndEmptiedFolders()
        Using server As New TestServer, run As New ServiceRun(server.Url)
            Dim expired = Path.Combine(run.FileDirectory, "20200101", "20200101000000.csv")
            ' Wrong extensions (including .mycsv, which ends in "csv"), a nested .txt and a recent
            ' .csv show that a file is removed only when it is both old and has the configured
            ' extension.
            Dim kept = {"notes.mycsv", "old.txt", Path.Combine("outer", "inner", "old.txt"), "recent.csv"}.Select(Function(f) Path.Combine(run.FileDirectory, f)).ToArray()
            For Each name In kept.Append(expired)
                Directory.CreateDirectory(Path.GetDirectoryName(name))
                File.WriteAllText(name, "x")
                If Not name.EndsWith("recent.csv") Then
                    ' All files except recent.csv are dated 30 days back, well past
                    ' DaysToKeepFiles = 7.
                    File.SetCreationTime(name, Now.AddDays(-30))
                    ' Mono on Linux reads creation time as the older of the change and write times.
                    File.SetLastWriteTime(name, Now.AddDays(-30))
                End If
            Next
            ' Nested empty folders are expected to be removed up to and including the outer one.
            Directory.CreateDirectory(Path.Combine(run.FileDirectory, "empty", "empty"))
            run.Settings("Debug") = "True"
            run.Start()
            ' The assertions below rely on cleanup having run by the time the server has seen two
            ' requests.
            Assert.True(ServiceRun.WaitUntil(Function() server.Requests() >= 2))
            Assert.False(File.Exists(expired))
            Assert.False(Directory.Exists(Path.GetDirectoryName(expired)))
            Assert.False(Directory.Exists(Path.Combine(run.FileDirectory, "empty")))
            Assert.All(kept, Sub(f) Assert.True(File.Exists(f), f))
            Dim entries = run.Entries()
            Assert.Contains(entries, Function(e) e.Contains("Deleting '" & expired))
            Assert.Contains(entries, Function(e) e.Contains("Keeping '"))
            ' EntryType 1 is EventLogEntryType.Error, so no error entries may appear.
            Assert.DoesNotContain(entries, Function(e) e.Contains("EntryType: 1"))
        End Using
    End Sub

    <Fact>
    Public Sub StopEndsTheServiceAndLogsStopped()
        Using server As New TestServer, run As New ServiceRun(server.Url)
            run.Start()
            ' One request confirms that the service is running before it is stopped.
            Assert.True(ServiceRun.WaitUntil(Function() server.Requests() >= 1))
            Assert.True(run.Stop())
            Assert.Contains(run.Entries(), Function(e) e.Contains("Timed downloader stopped."))
        End Using
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub DebugDecidesVerboseEntriesAndDownloadErrors(debug As Boolean)
        ' Every request answers 404, so each download fails.
        Using server As New TestServer With {.Status = 404}, run As New ServiceRun(server.Url)
            run.Settings("Debug") = debug.ToString()
            run.Start()
            Assert.True(ServiceRun.WaitUntil(Function() server.Requests() >= 2))
            Dim entries = run.Entries()
            Assert.Contains(entries, Function(e) e.Contains("Timed downloader started."))
            Assert.All(entries, Sub(e) Assert.Contains("Source: Timed Downloader", e))
            ' Debug decides whether failed downloads are logged as error entries and whether
            ' "Downloading" entries appear.
            Assert.Equal(debug, entries.Any(Function(e) e.Contains("EntryType: 1") AndAlso e.Contains("Could not download")))
            Assert.Equal(debug, entries.Any(Function(e) e.Contains("Downloading '")))
            ' Entries naming FileDirectory itself are left out, so only the creation of other
            ' folders depends on Debug.
            Assert.Equal(debug, entries.Any(Function(e) e.Contains("' created.") AndAlso Not e.Contains("'" & run.FileDirectory & "'")))
        End Using
    End Sub

    <Theory>
    <InlineData("DaysToKeepFiles", "seven")>
    <InlineData("PollingInterval", "hourly")>
    <InlineData("SavedFileExtension", Nothing)>
    Public Sub BadSettingStopsTheServiceInOnStart(key As String, value As String)
        Using server As New TestServer, run As New ServiceRun(server.Url)
            run.Settings(key) = value
            run.Start()
            ' No Stop is sent; the process must end on its own within 20 seconds.
            Assert.True(run.Exited())
            Assert.DoesNotContain(run.Entries(), Function(e) e.Contains("Timed downloader started."))
            ' Zero requests shows that polling never started.
            Assert.Equal(0, server.Requests())
        End Using
    End Sub

    <Fact>
    Public Sub InstallUtilRunsProjectInstallerAndUndoesIt()
        ' The URL is empty because the service is never started; only the folder holding the
        ' copied exe is used.
        Using run As New ServiceRun("")
            Assert.Contains("OnCommitted", InstallUtil(run.Folder, "TimedDownloader.exe"))
            Assert.Contains("OnAfterUninstall", InstallUtil(run.Folder, "/u TimedDownloader.exe"))
        End Using
    End Sub

    Private Shared Function InstallUtil(folder As String, args As String) As String
        ' Running from the run folder lets the bare exe name resolve; stdout is redirected so the
        ' installer's output can be checked.
        Dim info As New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe " & args) With {.UseShellExecute = False, .WorkingDirectory = folder, .RedirectStandardOutput = True}
        Using tool = Process.Start(info)
            ' Reading to the end before WaitForExit avoids blocking on a full output pipe.
            Dim output = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Assert.Equal(0, tool.ExitCode)
            Return output
        End Using
    End Function
End Class
