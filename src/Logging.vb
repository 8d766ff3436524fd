Public Class Logging
    ''' <summary>
    ''' Set from the Debug setting in OnStart; when False, verbose entries are skipped.
    ''' </summary>
    Public Shared isDebug As Boolean = False
    ''' <summary>
    ''' Function to write to Windows Event Log
    ''' </summary>
    ''' <param name="Entry">Log message</param>
    ''' <param name="AppName">Name of application.  Default is "Timed Downloader"</param>
    ''' <param name="EventType">Type of Entry.  Default is iformational</param>
    ''' <param name="LogName">Name of log.  Default is "application"</param>
    Public Shared Function WriteToEventLog(ByVal Entry As String, Optional ByVal AppName As String = "Timed Downloader", Optional ByVal EventType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal LogName As String = "Application") As Boolean
        Dim objEventLog As New EventLog()
        Try
            'Register the App as an Event Source
            If Not EventLog.SourceExists(AppName) Then
                EventLog.CreateEventSource(AppName, LogName)
            End If

            objEventLog.Source = AppName

            ' WriteEntry is overloaded; this is one
            ' of 10 ways to call it.
            objEventLog.WriteEntry(Entry, EventType)
            Return True
        Catch ex As Exception
            ' Any failure, including source registration, is swallowed so logging never throws
            ' into a caller; no caller checks the result.
            Return False
        Finally
            objEventLog.Dispose()
        End Try
    End Function

End Class
