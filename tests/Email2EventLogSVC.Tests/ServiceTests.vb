Imports Xunit

''' <summary>
''' Joining the POP3 collection means one dovecot fixture serves all these runs, and they run one
''' after another.
''' </summary>
<Collection("POP3")>
Public Class ServiceTests
    ''' <summary>
    ''' Builds a mail with CRLF line ends and an empty line between the headers and the body.
    ''' </summary>
    Private Shared Function Mail(ByVal Subject As String, ByVal Body As String) As String
        Return "From: monitor@localhost" & vbCrLf & "To: svc@localhost" & vbCrLf & "Subject: " & Subject & vbCrLf & vbCrLf & Body & vbCrLf
    End Function

    ''' <summary>
    ''' The LF after the entry type stops EntryType 1 from matching a longer number. Every text must
    ''' occur in that same entry.
    ''' </summary>
    Private Shared Function HasEntry(ByVal Run As MonoHost.ServiceRun, ByVal EntryType As Integer, ByVal ParamArray Texts() As String) As Boolean
        Return Run.Entries.Any(Function(e) e.Contains("EntryType: " & EntryType & vbLf) AndAlso Texts.All(Function(t) e.Contains(t)))
    End Function

    <Fact>
    Public Sub StartCheckMailAndStop()
        ' With EmailSubject on, Error and Warning in a subject give entries of type 1 and 2.
        ' EmailDeleteInLog adds a type 4 entry for the deleted mail.
        Dim Run = MonoHost.RunService(New Dictionary(Of String, String) From {{"EmailSubject", "True"}, {"EmailDeleteInLog", "true"}},
            Mail("Disk Error on server1", "The disk failed."), Mail("Warning: low space", "Ten percent left."), Mail("Hello", "Nothing to see."))

        Assert.Contains(Run.Entries, Function(e) e.Contains("Source: Email2EventLog") AndAlso e.Contains("Email2EventLog service has been started."))
        Assert.True(HasEntry(Run, 1, "Disk Error on server1", "Message: The disk failed."))
        Assert.True(HasEntry(Run, 2, "Warning: low space", "Message: Ten percent left."))
        Assert.True(HasEntry(Run, 4, "Disk Error on server1 has been processed and is deleted."))
        ' Not always the last entry: a tick already under way when the service stops may log after it
        Assert.Contains(Run.Entries, Function(e) e.Contains("Email2EventLog service has been stopped."))
        ' Hello matches no keyword, so it is the one mail left on the server.
        Assert.Contains("Subject: Hello", Assert.Single(Run.MailsLeft))
    End Sub

    <Fact>
    Public Sub BodyFlagScansTheBodyAndSubjectFlagTheSubject()
        ' Emailbody on, EmailSubject and EmailDeleteInLog unset (false)
        Dim Run = MonoHost.RunService(New Dictionary(Of String, String) From {{"Emailbody", "True"}},
            Mail("Error in the subject only", "All fine."), Mail("Report", "A warning in the body."))

        ' The body check finds the lowercase warning, so the match does not depend on case.
        Assert.True(HasEntry(Run, 2, "Report", "A warning in the body."))
        Assert.False(HasEntry(Run, 1))
        ' Without EmailDeleteInLog there are no deletion entries. Still, only the Error mail,
        ' whose subject was not scanned, stays in the mailbox.
        Assert.DoesNotContain(Run.Entries, Function(e) e.Contains("has been processed and is deleted."))
        Assert.Contains("Subject: Error in the subject only", Assert.Single(Run.MailsLeft))
    End Sub

    <Fact>
    Public Sub EmptyUserNameOrPasswordChecksNothing()
        ' Each credential is blanked in its own run, while the other keeps the test default.
        For Each Missing In {"EmailUsername", "Emailuserpassword"}
            Dim Run = MonoHost.RunService(New Dictionary(Of String, String) From {{Missing, ""}, {"EmailSubject", "True"}},
                Mail("Error", "Matches, but is never read."))

            ' The complaint about the blank value is looked for in the file log, and the matching
            ' mail is neither logged nor removed.
            Assert.Contains(If(Missing = "EmailUsername", "No Username specified!", "No Password Specified!"), Run.FileLog)
            Assert.False(HasEntry(Run, 1))
            Assert.Single(Run.MailsLeft)
        Next
    End Sub

    <Fact>
    Public Sub RejectedLoginIsLoggedAndEndsTheCheck()
        Dim Run = MonoHost.RunService(New Dictionary(Of String, String) From {{"Emailuserpassword", "wrong"}, {"EmailSubject", "True"}},
            Mail("Error", "Matches, but is never read."))

        ' dovecot turns down the wrong password, and the failure at the password step is logged as
        ' an error.
        Assert.True(HasEntry(Run, 1, "POP3 ERROR", "when sending Password"))
        ' Nothing more is asked of a session that is not logged in
        Assert.DoesNotContain(Run.Entries, Function(e) e.Contains("Getting No of Messages"))
        Assert.Single(Run.MailsLeft)
    End Sub

    <Fact>
    Public Sub InstallAndUninstallRunProjectInstaller()
        ' An empty switch installs and /u uninstalls. The trailing space separates the switch from
        ' the file name.
        For Each Switch In {"", "/u "}
            ' installutil reads an argument that starts with / as an option, so the exe goes by its name
            Dim Info As New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe " & Switch & IO.Path.GetFileName(MonoHost.Exe)) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = IO.Path.GetDirectoryName(MonoHost.Exe)}
            Using Installer As Process = Process.Start(Info)
                ' Standard output is read to its end before waiting, so a full pipe cannot stall
                ' the installer.
                Dim Output As String = Installer.StandardOutput.ReadToEnd()
                Installer.WaitForExit()
                Assert.Equal(0, Installer.ExitCode)
                ' Each installer that ProjectInstaller adds runs its steps
                Assert.Contains(If(Switch = "", "OnAfterInstall", "OnAfterUninstall"), Output)
            End Using
        Next
    End Sub
End Class
