Imports System.IO
Imports Xunit

Public Class LogSettingTests
    <Fact>
    Public Sub WriteToEventlogWritesTheEntryAndMirrorsItToTheFile()
        MonoHost.ResetRegistry("LogToFile", "true")
        ' With LogToFile set to true, the entry goes both to the event log and to
        ' Email2EventLog.log in the working directory. Warning is EntryType 2 and Error is 1.
        LogSetting.WriteToEventlog(EventLogEntryType.Warning, "First entry")
        Dim Entry As String = MonoHost.Entries().Last()
        Assert.Contains("InstanceID: 12345" & vbLf & "EntryType: 2" & vbLf & "Source: Email2EventLog", Entry)
        Assert.EndsWith("First entry", Entry)
        Assert.Contains(" - First entry" & vbCrLf, File.ReadAllText("Email2EventLog.log"))

        ' Resetting the key drops LogToFile, so the next entry is expected only in the event log,
        ' under the configured event ID.
        MonoHost.ResetRegistry("EventID", "777")
        LogSetting.WriteToEventlog(EventLogEntryType.Error, "Second entry")
        Assert.StartsWith("InstanceID: 777" & vbLf & "EntryType: 1", MonoHost.Entries().Last())
        Assert.DoesNotContain("Second entry", File.ReadAllText("Email2EventLog.log"))

        ' A log file that can't be written (a folder of its name) and an event ID out of range:
        ' each failure gives one error entry instead of the same failing call again
        Dim Folder As String = Path.Combine(MonoHost.Scratch, "unwritable")
        ' A directory that has the log file's name makes the file write fail, and 70000 lies
        ' outside the 0 to 65535 range that event IDs accept.
        Directory.CreateDirectory(Path.Combine(Folder, "Email2EventLog.log"))
        Dim Before As Integer = MonoHost.Entries().Count
        Dim WorkingFolder As String = Environment.CurrentDirectory
        MonoHost.ResetRegistry("LogToFile", "true", "EventID", "70000")
        Try
            Environment.CurrentDirectory = Folder
            LogSetting.WriteToEventlog(EventLogEntryType.Warning, "Third entry")
        Finally
            ' The directory is restored in Finally so that later tests still find the log file
            ' against the original working directory.
            Environment.CurrentDirectory = WorkingFolder
        End Try
        ' Skip(Before) keeps only the entries written by the third call. The second of these
        ' carries the ArgumentException caused by the event ID.
        Dim Errors As List(Of String) = MonoHost.Entries().Skip(Before).ToList()
        Assert.Equal(2, Errors.Count)
        Assert.All(Errors, Sub(e) Assert.Contains("EntryType: 1" & vbLf & "Source: Email2EventLog", e))
        Assert.Contains("ArgumentException", Errors(1))
    End Sub

    <Fact>
    Public Sub GetSettingsSetsTheServiceIntervalAndDebug()
        MonoHost.ResetRegistry("CheckInterval", "120000", "CheckDebug", "TRUE")
        Service1.Debug = False
        LogSetting.GetSettings()
        Assert.Equal(120000, Service1.TimerInterval)
        Assert.True(Service1.Debug)
        ' 120000 ms is 120 s, which is reported as 2 minutes.
        Assert.Contains(MonoHost.Entries(), Function(e) e.EndsWith("TimerInterval is set to: 2 minutes."))
    End Sub

    <Fact>
    Public Sub GetTimerIntervalIsFiveMinutesWhenUnset()
        MonoHost.ResetRegistry()
        ' With no key, the interval falls back to 300000 ms, which is five minutes.
        Assert.Equal(300000, LogSetting.GetTimerInterval())
    End Sub

    <Fact>
    Public Sub CheckDebugReadsTheFlag()
        ' On a registry without the key the lookup fails, which leaves "False"
        MonoHost.ResetRegistry()
        Assert.Equal("False", LogSetting.CheckDebug())
        MonoHost.ResetRegistry("CheckDebug", "True")
        ' A set flag comes back in lowercase. Any other value, such as yes, reads as false.
        Assert.Equal("true", LogSetting.CheckDebug())
        MonoHost.ResetRegistry("CheckDebug", "yes")
        Assert.Equal("false", LogSetting.CheckDebug())
    End Sub
End Class
