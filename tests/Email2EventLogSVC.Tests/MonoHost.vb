Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit

' The tests share the registry, the event log and dovecot's port, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What stands in for the Windows host in the tests: Mono's registry and local event log, kept in
''' a scratch folder, mono-service, and dovecot as the POP3 server.
''' </summary>
Public Class MonoHost
    Public Const PathOfKey As String = "SOFTWARE\WellaNor\Email2EventLog"
    Public Shared ReadOnly Scratch As String = Path.Combine(Path.GetTempPath(), "email2eventlog-tests-" & Guid.NewGuid().ToString("N"))
    Public Shared ReadOnly Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Email2EventLogSVC.exe")
    Private Shared Runs As Integer = 0

    ' This test process keeps its registry and event log in the scratch folder too
    Shared Sub New()
        Directory.CreateDirectory(Scratch)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Scratch, "reg"))
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Scratch, "ev"))
    End Sub

    ''' <summary>Empties the settings key of this process and gives it the values.</summary>
    Public Shared Sub ResetRegistry(ByVal ParamArray Values() As String)
        Registry.LocalMachine.DeleteSubKeyTree(PathOfKey, False)
        If Values.Length = 0 Then Return
        Dim Key As RegistryKey = Registry.LocalMachine.CreateSubKey(PathOfKey)
        For i As Integer = 0 To Values.Length - 1 Step 2
            Key.SetValue(Values(i), Values(i + 1))
        Next
    End Sub

    ''' <summary>The event log's entries in order; Mono's local log keeps each as Application/N.log.</summary>
    Public Shared Function Entries(Optional ByVal Folder As String = Nothing) As List(Of String)
        Dim Dir As String = Path.Combine(If(Folder, Scratch), "ev", "Application")
        If Not Directory.Exists(Dir) Then Return New List(Of String)
        Return Directory.GetFiles(Dir, "*.log").OrderBy(Function(f) CInt(Path.GetFileNameWithoutExtension(f))).Select(AddressOf File.ReadAllText).ToList()
    End Function

    Public Shared Sub Run(ByVal Command As String, ByVal Arguments As String)
        Using Started As Process = Process.Start(New ProcessStartInfo(Command, Arguments) With {.UseShellExecute = False})
            Started.WaitForExit()
        End Using
    End Sub

    Public Class ServiceRun
        Public Entries As List(Of String)
        Public MailsLeft As List(Of String)
        Public FileLog As String
    End Class

    ''' <summary>
    ''' Puts the mails into the mailbox, starts the service under mono-service with a registry of its
    ''' own holding the values (after the defaults here: the test mailbox, a 1 second interval, the
    ''' debug log on), lets the timer tick twice and stops the service with SIGTERM.
    ''' </summary>
    Public Shared Function RunService(ByVal Values As Dictionary(Of String, String), ByVal ParamArray Mails() As String) As ServiceRun
        Dim Folder As String = Path.Combine(Scratch, "run" & Interlocked.Increment(Runs))
        Dim Settings As New Dictionary(Of String, String) From {
            {"EmailServer", "localhost"}, {"EmailUsername", Dovecot.User}, {"Emailuserpassword", Dovecot.Password},
            {"EmailCheckInterval", "1"}, {"EnableDebugLog", "True"}}
        For Each Value In Values
            Settings(Value.Key) = Value.Value
        Next
        Dim KeyFolder As String = Path.Combine(Folder, "reg", "LocalMachine", "software", "wellanor", "email2eventlog")
        Directory.CreateDirectory(KeyFolder)
        Dim Xml = <values><%= From s In Settings Select <value name=<%= s.Key %> type="string"><%= s.Value %></value> %></values>
        Xml.Save(Path.Combine(KeyFolder, "values.xml"))
        Dovecot.FillMailbox(Mails)

        Dim FileLog As String = Path.Combine(Folder, "Email2EventLog.log")
        Dim Lock As String = Path.Combine(Folder, "lock")
        Dim Info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Lock & " " & Exe) With {.UseShellExecute = False, .WorkingDirectory = Folder}
        Info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Folder, "reg")
        Info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(Folder, "ev")
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using Service As Process = Process.Start(Info)
            ' The second tick starts after the first mail check has ended
            Dim Deadline As Date = Now.AddSeconds(30)
            Do While Now < Deadline AndAlso Not (File.Exists(FileLog) AndAlso Split(File.ReadAllText(FileLog), "CheckEmail is called").Length > 2)
                Thread.Sleep(200)
            Loop
            Run("kill", "-TERM " & File.ReadAllText(Lock).Trim())
            Assert.True(Service.WaitForExit(30000), "the service did not stop")
        End Using
        Return New ServiceRun With {.Entries = Entries(Folder), .MailsLeft = Dovecot.Mailbox(), .FileLog = File.ReadAllText(FileLog)}
    End Function
End Class

''' <summary>dovecot serving POP3 on 127.0.0.1:110 from its own config in the scratch folder.</summary>
Public Class Dovecot
    Implements IDisposable
    Public Const User As String = "svc"
    Public Const Password As String = "secret"
    Private Shared ReadOnly Folder As String = Path.Combine(MonoHost.Scratch, "dovecot")
    Private Shared ReadOnly Maildir As String = Path.Combine(Folder, "home", User, "Maildir")

    Public Sub New()
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "users"), User & ":" & Password & vbLf)
        File.WriteAllText(Path.Combine(Folder, "dovecot.conf"), String.Join(vbLf,
            "protocols = pop3", "listen = 127.0.0.1", "ssl = no", "disable_plaintext_auth = no", "first_valid_uid = 1",
            "base_dir = " & Folder & "/run", "state_dir = " & Folder & "/state", "log_path = " & Folder & "/dovecot.log",
            "passdb {", "  driver = passwd-file", "  args = scheme=PLAIN " & Folder & "/users", "}",
            "userdb {", "  driver = static", "  args = uid=dovecot gid=dovecot home=" & Folder & "/home/%u", "}",
            "mail_location = maildir:~/Maildir", ""))
        MonoHost.Run("dovecot", "-c " & Folder & "/dovecot.conf")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        MonoHost.Run("dovecot", "-c " & Folder & "/dovecot.conf stop")
    End Sub

    Public Shared Sub FillMailbox(ByVal Mails() As String)
        If Directory.Exists(Maildir) Then Directory.Delete(Maildir, True)
        Directory.CreateDirectory(Path.Combine(Maildir, "new"))
        For i As Integer = 0 To Mails.Length - 1
            File.WriteAllText(Path.Combine(Maildir, "new", "mail" & i), Mails(i))
        Next
        MonoHost.Run("chown", "-R dovecot:dovecot " & Path.Combine(Folder, "home"))
    End Sub

    Public Shared Function Mailbox() As List(Of String)
        Return Directory.GetFiles(Maildir, "mail*", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText).ToList()
    End Function
End Class

<CollectionDefinition("POP3")>
Public Class POP3Collection
    Implements ICollectionFixture(Of Dovecot)
End Class
