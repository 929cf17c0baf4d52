<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase
    Public Timer As New System.Timers.Timer
    Public Shared TimerInterval As Integer
    Private EventLogServer As String
    Private EmailServer As String
    Private EmailProtocol As String = "POP3"
    Private EMailPort As String = 110
    Private EmailUserName As String
    Private EmailUserPassword As String
    Private LookFor(25, 1) As String
    Private LookForNr As Integer = 0
    Public Shared Debug As Boolean = False
    Private MailDone As Boolean = False

    Public Sub New()
        MyBase.New()

        ' This call is required by the Service Component Designer.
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
        '   ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'Service1
        '
        Me.AutoLog = False
        Me.CanShutdown = True
        Me.ServiceName = "Email2EventLog"

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Settings
        Dim MyRegistry As Microsoft.Win32.RegistryKey
        Dim MyRegistrySoftware As Microsoft.Win32.RegistryKey
        Dim PathOfKey As String = "SOFTWARE\WellaNor\Email2EventLog"
        ' Read from Registry
        MyRegistry = Microsoft.Win32.Registry.LocalMachine
        MyRegistrySoftware = MyRegistry.OpenSubKey(PathOfKey, True)
        If MyRegistrySoftware Is Nothing Then
            MyRegistrySoftware = MyRegistry.CreateSubKey(PathOfKey)
        End If
        TimerInterval = MyRegistrySoftware.GetValue("EmailCheckInterval", "60")
        LogSetting.WriteToEventlog(EventLogEntryType.Warning, "TimerInterval is set to: " & TimerInterval / 60 & " minutes (" & TimerInterval & " Sec.)")
        LogSetting.WriteToEventlog(EventLogEntryType.Information, "Email2EventLog service has been started.")

        Debug = MyRegistrySoftware.GetValue("EnableDebugLog", "False")
        LogSetting.WriteToEventlog(EventLogEntryType.Information, "Debug mode is set to: " & UCase(Debug))

        EmailServer = MyRegistrySoftware.GetValue("EmailServer", "localhost")
        EmailUserName = MyRegistrySoftware.GetValue("EmailUsername", "")
        EmailUserPassword = MyRegistrySoftware.GetValue("Emailuserpassword", "")

        Read_LookFor()

        AddHandler Timer.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf Timer_Tick)
        Timer.Interval = TimerInterval * 1000
        Timer.Enabled = True
        If Debug = True Then
            LogSetting.WriteToFilelog(Now() & " - TimerInterval: " & Timer.Interval.ToString)
        End If

        LogSetting.WriteToEventlog(EventLogEntryType.Information, "Email2EventLog version:  " & My.Application.Info.Version.ToString & vbNewLine & _
                                   "Loaded settings: " & vbNewLine & _
                                   "Timerinterval  : " & TimerInterval.ToString & vbNewLine & _
                                   "MailServer     : " & EmailServer & vbNewLine & _
                                   "ErrorLookFor   : " & MyRegistrySoftware.GetValue("ErrorLookFor", "") & vbNewLine & _
                                   "WarningLookFor : " & MyRegistrySoftware.GetValue("WarningLookFor", "") & vbNewLine & _
                                   "Info.LookFor   : " & MyRegistrySoftware.GetValue("InformationLookFor", "") _
                                   )
        Timer.Start()
    End Sub

    Protected Overrides Sub OnStop()
        Timer.Enabled = False
        Timer.Stop()
        LogSetting.WriteToEventlog(EventLogEntryType.Information, "Email2EventLog service has been stopped.")
    End Sub

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If Debug = True Then
            LogSetting.WriteToEventlog(EventLogEntryType.Information, "DEBUG: Timer Tick has been executed....")
            ' Log debug data to file
            My.Computer.FileSystem.WriteAllText(".\Email2EventLog.log", Now() & " - Timer has ticked.", True)
        End If
        ' One check at a time: a tick that comes while a check still runs waits for its end
        SyncLock Me
            CheckEmail()
        End SyncLock
    End Sub

    Private Sub CheckEmail()
        Dim myMsg As EmailMessage
        Dim myPOP3 As POP3
        Dim strFromQ As String
        Dim strToQ As String
        Dim strBodyQ As String
        Dim strSubjectQ As String
        Dim i As Integer
        Dim strThisMail As String
        Dim intNumber As Integer
        Dim MyRegistry As Microsoft.Win32.RegistryKey
        Dim MyRegistrySoftware As Microsoft.Win32.RegistryKey
        Dim PathOfKey As String = "SOFTWARE\WellaNor\Email2EventLog"

        If Debug = True Then
            LogSetting.WriteToFilelog(Now() & " - CheckEmail is called")
        End If

        If EmailServer = "" Then
            If Debug = True Then
                LogSetting.WriteToFilelog(Now() & "No Mail server specified!")
            End If
        ElseIf EmailUserName = "" Then
            If Debug = True Then
                LogSetting.WriteToFilelog(Now() & "No Username specified!")
            End If
        ElseIf EmailUserPassword = "" Then
            If Debug = True Then
                LogSetting.WriteToFilelog(Now() & "No Password Specified!")
            End If
        Else
            myPOP3 = New POP3
            myMsg = New EmailMessage
            If myPOP3.POPConnect(EmailServer, EmailUserName, EmailUserPassword) Then
                Try
                    intNumber = myPOP3.GetMailStat()
                    If intNumber > 0 Then
                        If Debug = True Then
                            LogSetting.WriteToFilelog(Now() & " - Starting to process " & intNumber & " emails")
                        End If
                        For i = 1 To intNumber
                            MailDone = False
                            ' Grabs each message in turn ' We start from 1 as there are no Zero based messages
                            ' in pop3
                            strThisMail = myPOP3.GetMailMessage(i)
                            ' Parse the whole email into the parts.
                            strFromQ = myMsg.ParseEmail(strThisMail, "From:")
                            strSubjectQ = myMsg.ParseEmail(strThisMail, "Subject:")
                            strToQ = myMsg.ParseEmail(strThisMail, "To:")
                            strBodyQ = myMsg.ParseBody
                            ' Logic around which scan to apply
                            MyRegistry = Microsoft.Win32.Registry.LocalMachine
                            MyRegistrySoftware = MyRegistry.OpenSubKey(PathOfKey, True)
                            If MyRegistrySoftware Is Nothing Then
                                MyRegistrySoftware = MyRegistry.CreateSubKey(PathOfKey)
                            End If
                            If MyRegistrySoftware.GetValue("Emailbody", "False") Then CheckContent(strSubjectQ, strBodyQ)
                            If MyRegistrySoftware.GetValue("EmailSubject", "False") Then CheckSubject(strSubjectQ, strBodyQ)
                            ' Log when to delete emails from inbox 
                            If MailDone = True Then
                                ' Delete the message
                                myPOP3.MarkForDelete(i)
                                ' Log debug data to EventLog
                                If LCase(MyRegistrySoftware.GetValue("EmailDeleteInLog", "False")) = "true" Then LogSetting.WriteToEventlog(EventLogEntryType.Information, strSubjectQ & " has been processed and is deleted.")
                            End If
                            If Debug = True Then
                                LogSetting.WriteToFilelog(Now() & " - Finished to process EMail: " & i)
                            End If
                        Next
                    End If
                Finally
                    ' Also after an error, so that QUIT commits the deletes marked so far
                    myPOP3.CloseConn()
                End Try
            End If
        End If
    End Sub

    Public Sub ListEmails(ByVal FolderName As String)
    End Sub

    Public Function CheckContent(ByVal SubjectText As String, ByVal BodyText As String) As String
        Dim i As Integer
        ' Logs the Entire Email into the eventlog.
        Dim strEvent As String = SubjectText & vbNewLine & "Message: " & BodyText

        ' Convert body to Lower
        BodyText = LCase(BodyText)

        ' Check the LookFor array contents against current email
        For i = 0 To LookForNr - 1
            If BodyText.Contains(LCase(LookFor(i, 0))) = True Then
                LogSetting.WriteToEventlog(LookFor(i, 1), strEvent)
                MailDone = True
            End If
        Next
        Return ("OK")

    End Function

    Public Function CheckSubject(ByVal SubjectText As String, ByVal BodyText As String) As String
        Dim i As Integer
        ' Logs the Entire Email into the eventlog.
        Dim strEvent As String = SubjectText & vbNewLine & "Message: " & BodyText

        'Convert subject to Lower
        SubjectText = LCase(SubjectText)

        ' Check the LookFor array contents against current email
        For i = 0 To LookForNr - 1
            If SubjectText.Contains(LCase(LookFor(i, 0))) = True Then
                LogSetting.WriteToEventlog(LookFor(i, 1), strEvent)
                MailDone = True
            End If
        Next

        Return ("OK")

    End Function

    Public Sub Read_LookFor()
        Dim MyRegistry As Microsoft.Win32.RegistryKey
        Dim MyRegistrySoftware As Microsoft.Win32.RegistryKey
        Dim PathOfKey As String = "SOFTWARE\WellaNor\Email2EventLog"
        Dim strAdd As String
        Dim intCount As Integer
        ' Read from Registry settings
        MyRegistry = Microsoft.Win32.Registry.LocalMachine
        MyRegistrySoftware = MyRegistry.OpenSubKey(PathOfKey, True)
        If MyRegistrySoftware Is Nothing Then
            MyRegistrySoftware = MyRegistry.CreateSubKey(PathOfKey)
        End If

        'reset variables
        intCount = 0
        ' One row for each word of the three lists
        ReDim LookFor(MyRegistrySoftware.GetValue("ErrorLookFor", "Error").Split(",").Length +
                      MyRegistrySoftware.GetValue("WarningLookFor", "Warning").Split(",").Length +
                      MyRegistrySoftware.GetValue("InformationLookFor", "Ok").Split(",").Length - 1, 1)

        ' Gather error lookfor
        For Each strAdd In MyRegistrySoftware.GetValue("ErrorLookFor", "Error").Split(",")
            LookFor(intCount, 0) = strAdd
            LookFor(intCount, 1) = MyRegistrySoftware.GetValue("ErrorEventLogEntryType", "1")
            intCount += 1
        Next
        ' Gather warning lookfor
        For Each strAdd In MyRegistrySoftware.GetValue("WarningLookFor", "Warning").Split(",")
            LookFor(intCount, 0) = strAdd
            LookFor(intCount, 1) = MyRegistrySoftware.GetValue("WarningEventLogEntryType", "2")
            intCount += 1
        Next
        ' Gather Information LookFor
        For Each strAdd In MyRegistrySoftware.GetValue("InformationLookFor", "Ok").Split(",")
            LookFor(intCount, 0) = strAdd
            LookFor(intCount, 1) = MyRegistrySoftware.GetValue("InformationEventLogEntryType", "4")
            intCount += 1
        Next
        LookForNr = intCount
    End Sub


End Class
