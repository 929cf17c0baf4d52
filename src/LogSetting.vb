' Reads settings from a fixed key under HKEY_LOCAL_MACHINE and writes log messages to the Windows
' event log, optionally copying them to a text file. Each method reopens the key itself, and all
' but CheckDebug create it when it is absent, so no registry handle is shared between calls.
' Errors are caught and reported through WriteToEventlog, whose own failures go straight to
' EventLog.WriteEntry so logging never calls itself again.
Imports Microsoft.Win32
Imports System.IO

Public Class LogSetting

    Public Shared Function GetSettings()
        Try

            Dim RegKey As RegistryKey
            Dim regSubKey As RegistryKey
            RegKey = Registry.LocalMachine
            ' Opening with write access throws if the process lacks rights to the key; the Catch
            ' then logs it and the remaining settings keep their current values.
            regSubKey = RegKey.OpenSubKey("SOFTWARE\WellaNor\Email2EventLog", True)

            If regSubKey Is Nothing Then
                regSubKey = RegKey.CreateSubKey("SOFTWARE\WellaNor\Email2EventLog")
            End If

            ' A missing value yields 60000 milliseconds, logged as 60000 / 60000 = 1 minute.
            Service1.TimerInterval = regSubKey.GetValue("CheckInterval", "60000")
            WriteToEventlog(EventLogEntryType.Information, "TimerInterval is set to: " & Service1.TimerInterval / 60000 & " minutes.")

            ' Debug is only ever switched on here; any value other than "true" in some letter case
            ' leaves it as it was.
            If LCase(regSubKey.GetValue("CheckDebug")) = "true" Then
                Service1.Debug = True
            End If

            If Service1.Debug = True Then
                WriteToEventlog(EventLogEntryType.Information, "Debug mode is set to: " & UCase(Service1.Debug))
            End If

        Catch ex As Exception
            WriteToEventlog(EventLogEntryType.Error, "ERROR: " & ex.ToString)
        End Try
    End Function

    Public Shared Function WriteToFilelog(Logtext As String)
        Try
            ' Appends one line per message, prefixed with the current date and time, to a path
            ' relative to the current working directory.
            My.Computer.FileSystem.WriteAllText(".\Email2EventLog.log", Now & " - " & Logtext & vbCrLf, True)
        Catch ex As Exception
            ' Straight to the event log: WriteToEventlog would mirror the error into this file again
            EventLog.WriteEntry("Email2EventLog", "ERROR: " & ex.ToString, EventLogEntryType.Error)
        End Try
    End Function

    Public Shared Function WriteToEventlog(Severity As EventLogEntryType, Logtext As String)
        Dim log As New System.Diagnostics.EventLog

        Try
            Dim RegKey As RegistryKey
            Dim regSubKey As RegistryKey
            RegKey = Registry.LocalMachine
            regSubKey = RegKey.OpenSubKey("SOFTWARE\WellaNor\Email2EventLog", True)

            If regSubKey Is Nothing Then
                regSubKey = RegKey.CreateSubKey("SOFTWARE\WellaNor\Email2EventLog")
            End If

            'Check if LogToFile is set to "true" if so, we log to a file also
            If LCase(regSubKey.GetValue("LogToFile")) = "true" Then
                ' The file copy is written before the event log entry, so it is still made when
                ' the event log write fails.
                WriteToFilelog(Logtext)
            End If

            'Write everything to the event log also
            log.Source = "Email2EventLog"
            ' The event ID comes from the EventID value, defaulting to 12345.
            log.WriteEntry(Logtext, Severity, regSubKey.GetValue("EventID", "12345"))
            log.Close()

        Catch ex As Exception
            ' Straight to the event log: calling WriteToEventlog again would fail the same way
            EventLog.WriteEntry("Email2EventLog", "ERROR: " & ex.ToString, EventLogEntryType.Error)
        End Try
    End Function

    Public Shared Function GetTimerInterval() As Double
        Try
            Dim RegKey As RegistryKey
            Dim regSubKey As RegistryKey
            RegKey = Registry.LocalMachine
            regSubKey = RegKey.OpenSubKey("SOFTWARE\WellaNor\Email2EventLog", True)

            If regSubKey Is Nothing Then
                regSubKey = RegKey.CreateSubKey("SOFTWARE\WellaNor\Email2EventLog")
            End If

            ' Defaults to 300000 milliseconds, logged as 5 minutes; if an exception is caught, the
            ' function returns 0.
            GetTimerInterval = regSubKey.GetValue("CheckInterval", "300000")
            WriteToEventlog(EventLogEntryType.Information, "TimerInterval is set to: " & GetTimerInterval / 60000 & " minutes.")
        Catch ex As Exception
            WriteToEventlog(EventLogEntryType.Error, "ERROR: " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns the text "true" or "false". If an exception occurs first, it keeps "False".
    ''' </summary>
    Public Shared Function CheckDebug() As String
        Dim RegKey As RegistryKey
        Dim regSubKey As RegistryKey
        CheckDebug = "False"

        Try
            RegKey = Registry.LocalMachine
            ' This method never creates the key, so a missing key leaves regSubKey as Nothing, the
            ' GetValue call below throws, and the initial "False" is kept.
            regSubKey = RegKey.OpenSubKey("SOFTWARE\WellaNor\Email2EventLog", True)

            If LCase(regSubKey.GetValue("CheckDebug")) = "true" Then
                CheckDebug = "true"
            Else
                CheckDebug = "false"
            End If

            WriteToEventlog(EventLogEntryType.Information, "Debug mode is set to: " & UCase(CheckDebug))

        Catch ex As Exception
            WriteToEventlog(EventLogEntryType.Error, "ERROR: " & ex.ToString)
        End Try
    End Function

End Class
