Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Timers

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class TimedDownloaderService
    Inherits System.ServiceProcess.ServiceBase

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Private fileDirectoryPath As String
    Private daysToKeepFiles As Integer
    Private pollingInterval As Integer
    Private downloadUrl As String
    Private username As String
    Private password As String
    Private ext As String

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread and keeps repeating; a tick that
    ''' comes while the last run still goes is skipped, so runs never overlap.
    ''' </summary>
    Private WithEvents timer1 As New Timers.Timer

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New TimedDownloaderService, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New TimedDownloaderService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'TimedDownloaderService
        '
        Me.AutoLog = False
        Me.ServiceName = "TimedDownloader"

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        'Load configuration file values
        fileDirectoryPath = ConfigurationManager.AppSettings("FileDirectory")
        ' CInt throws on a missing or non-numeric value, so bad settings stop the service during
        ' start.
        daysToKeepFiles = CInt(ConfigurationManager.AppSettings("DaysToKeepFiles"))
        ' Milliseconds, as Timer.Interval expects; 3600000 polls hourly. Zero or negative makes
        ' the Interval assignment throw.
        pollingInterval = CInt(ConfigurationManager.AppSettings("PollingInterval"))
        downloadUrl = ConfigurationManager.AppSettings("DownloadURL")
        username = ConfigurationManager.AppSettings("Username")
        password = ConfigurationManager.AppSettings("Password")
        ext = ConfigurationManager.AppSettings("SavedFileExtension")
        Logging.isDebug = CBool(ConfigurationManager.AppSettings("Debug"))

        'Strip leading period if present.
        If ext.StartsWith(".") Then
            ' A missing SavedFileExtension leaves ext Nothing and StartsWith throws. A value of
            ' '.csv' becomes 'csv' because DownloadFile adds the dot itself.
            ext = ext.Substring(1, ext.Length - 1)
        End If

        ' Initialize the polling timer
        Me.timer1.Interval = pollingInterval
        Me.timer1.Enabled = True

        Me.timer1.Start()

        Logging.WriteToEventLog("Timed downloader started. " & vbCrLf _
        & "File Directory: " & fileDirectoryPath & vbCrLf _
        & "Days to keep files: " & daysToKeepFiles & vbCrLf _
        & "Polling interval: " & pollingInterval & vbCrLf _
        & "Download URL: " & downloadUrl & vbCrLf _
        & "Username: " & username & vbCrLf _
        & "Password: (Hidden)" & vbCrLf _
        & "Extension: " & ext & vbCrLf _
        & "Debug: " & Logging.isDebug _
        )

    End Sub

    Protected Overrides Sub OnStop()
        Me.timer1.Stop()
        Logging.WriteToEventLog("Timed downloader stopped.")
    End Sub

    ''' <summary>
    ''' Does the file download and the downloaded file cleanup
    ''' </summary>
    Private Sub DoWork()
            Try
                DownloadFile()
                ' Cleanup runs only if DownloadFile returns; download errors are swallowed there,
                ' but a directory creation error skips cleanup for this tick.
                CleanDownloadedFiles(fileDirectoryPath)
            Catch ex As Exception
                Logging.WriteToEventLog("Unexpected error - " & ex.Message, , EventLogEntryType.Error)
            End Try
    End Sub

    ''' <summary>
    ''' Handle the polling timer's tick
    ''' </summary>
    Private Sub timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timer1.Elapsed
        If Not Monitor.TryEnter(timer1) Then Exit Sub
        Try
            DoWork()
        Finally
            Monitor.Exit(timer1)
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the specified file
    ''' </summary>
    Private Sub DownloadFile()
        Dim wc As New WebClient
        Dim newDirectoryPath As String
        Dim newFilePath As String
        Dim runTime As Date = Now

        ' Build the new filename, directory, and directory path
        newDirectoryPath = fileDirectoryPath & "\" & Format(runTime, "yyyyMMdd")
        ' Now is read once, so folder and file name share the day. A run at 14:30:05 writes
        ' yyyyMMdd\yyyyMMdd143005.ext; two runs in one second share a path.
        newFilePath = newDirectoryPath & "\" & Format(runTime, "yyyyMMddHHmmss") & "." & ext

        ' If the directory doesn't exist, create it
        If Not System.IO.Directory.Exists(fileDirectoryPath) Then
            System.IO.Directory.CreateDirectory(fileDirectoryPath)
            Logging.WriteToEventLog("Directory '" & fileDirectoryPath & "' created.")

        End If

        ' If the directory doesn't exist, creat it.
        If Not System.IO.Directory.Exists(newDirectoryPath) Then
            System.IO.Directory.CreateDirectory(newDirectoryPath)
            If Logging.isDebug Then Logging.WriteToEventLog("Directory '" & newDirectoryPath & "' created.")
        End If


        ' Download the file
        Try
            If Logging.isDebug Then Logging.WriteToEventLog("Downloading '" & downloadUrl & "' to '" & newFilePath & "'")
            ' Use specified credentials.  If none or username, then use default credentials.
            If username <> "" Then
                ' In VB, Nothing equals an empty string, so a missing Username setting also falls
                ' back to default credentials.
                wc.Credentials = New NetworkCredential(username, password)
            Else
                wc.UseDefaultCredentials = True
            End If
            wc.DownloadFile(downloadUrl, newFilePath)
        Catch ex As Exception
            ' Download failures are logged only in debug mode; otherwise they pass silently.
            If Logging.isDebug Then Logging.WriteToEventLog("Could not download '" & downloadUrl & " - " & ex.Message, , EventLogEntryType.Error)
        Finally
            wc.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes files and directories as necessary according to parameters in .config file
    ''' </summary>
    ''' <param name="dir">The directory to clean</param>
    Private Sub CleanDownloadedFiles(ByVal dir As String)
        Dim intDaysOld As Integer
        Dim filePath As String
        Dim subDir As String

        ' Log start 
        If Logging.isDebug Then Logging.WriteToEventLog("Cleaning directory '" & dir & "'")

        Try
            ' Clean files
            For Each filePath In Directory.GetFiles(dir)
                ' DateDiff counts calendar-day boundaries, not 24-hour spans: created 23:00,
                ' checked 01:00 next day gives 1. Creation time decides age, not the name. With
                ' DaysToKeepFiles 7 a file goes after 8 boundaries. The extension test is a
                ' case-sensitive suffix with the dot, so 'csv' does not match 'x.mycsv'.
                intDaysOld = CInt(DateDiff(DateInterval.Day, File.GetCreationTime(filePath), Now))
                ' Only delete if older than the specified max date AND it matches the specified extension
                If (intDaysOld > daysToKeepFiles) And filePath.EndsWith("." & ext) Then
                    Try
                        If Logging.isDebug Then Logging.WriteToEventLog("Deleting '" & filePath & "'")
                        File.Delete(filePath)
                    Catch ex As Exception
                        Logging.WriteToEventLog("Could not delete expired file '" & filePath & "' - " & ex.Message, , EventLogEntryType.Error)
                    End Try
                Else
                    If Logging.isDebug Then Logging.WriteToEventLog("Keeping '" & filePath & "'")
                End If
            Next

            ' Clean sub directories
            For Each subDir In Directory.GetDirectories(dir)
                ' Recursively clean this subdirectory
                CleanDownloadedFiles(subDir)

                ' Delete empty directory
                If Directory.GetFileSystemEntries(subDir).Length = 0 Then
                    ' Files and folders are counted, so only an empty folder is deleted. An empty
                    ' folder for today is deleted too and recreated on the next download.
                    Try
                        If Logging.isDebug Then Logging.WriteToEventLog("Directory '" & subDir & "' empty, deleting")
                        Directory.Delete(subDir)
                    Catch ex As Exception
                        Logging.WriteToEventLog("Could not delete expired directory '" & subDir & "' - " & ex.Message, , EventLogEntryType.Error)
                    End Try
                End If
            Next

        Catch ex As Exception
            Logging.WriteToEventLog("Error cleaning downloaded files - " & ex.Message, , EventLogEntryType.Error)
        End Try


    End Sub

End Class
