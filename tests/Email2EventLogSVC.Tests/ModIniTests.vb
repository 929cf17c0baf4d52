Imports System.IO
Imports Xunit

Public Class ModIniTests
    <Fact>
    Public Sub WritesUpdatesAndReadsKeys()
        Dim Ini As String = Path.Combine(MonoHost.Scratch, "settings.ini")
        modINI.writeIni(Ini, "Mail", "Server", "localhost")
        modINI.writeIni(Ini, "Log", "Level", "debug")
        modINI.writeIni(Ini, "Mail", "User", "svc")
        modINI.writeIni(Ini, "Mail", "Server", "mailhost")

        ' Writing Mail/Server again replaces its value in place, and User is added at the end of
        ' the Mail section, ahead of Log. Each line ends with a bare LF.
        Assert.Equal("[Mail]" & vbLf & "Server=mailhost" & vbLf & "User=svc" & vbLf & "[Log]" & vbLf & "Level=debug" & vbLf, File.ReadAllText(Ini))
        Assert.Equal("mailhost", modINI.ReadIni(Ini, "Mail", "Server", "none"))
        Assert.Equal("debug", modINI.ReadIni(Ini, "Log", "Level", "none"))
        ' A key is looked up only in its own section, so Server under Log gives the default.
        Assert.Equal("none", modINI.ReadIni(Ini, "Log", "Server", "none"))
    End Sub
End Class
