Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

Public Class POP3Tests
    <Fact>
    Public Sub GetMailMessageEndsWhenTheConnectionClosesInAMail()
        ' A server on 127.0.0.1:110 that logs the user in, sends one line of the mail and hangs up.
        ' dovecot, stopped after the service tests, may hold the port a moment longer.
        Dim Listener As New TcpListener(IPAddress.Loopback, 110)
        ' Up to 50 tries are made, 200 ms apart. The When filter lets the fiftieth failure escape
        ' and fail the test.
        For Attempt As Integer = 1 To 50
            Try
                Listener.Start()
                Exit For
            Catch ex As SocketException When Attempt < 50
                Thread.Sleep(200)
            End Try
        Next
        Dim Server = Tasks.Task.Run(
            Sub()
                Using Client As TcpClient = Listener.AcceptTcpClient(), Reader As New StreamReader(Client.GetStream())
                    Dim Writer As New StreamWriter(Client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                    Writer.WriteLine("+OK ready")
                    ' Each line the client sends gets the next reply. The third reply opens a mail
                    ' with a Subject line, and then the connection closes without the closing dot
                    ' line.
                    For Each Reply In {"+OK", "+OK", "+OK" & vbCrLf & "Subject: cut short"}
                        Reader.ReadLine()
                        Writer.WriteLine(Reply)
                    Next
                End Using
            End Sub)
        Try
            Dim Mailbox As New POP3
            Mailbox.POPConnect("127.0.0.1", "svc", "secret")
            ' The call runs on a task so that a client still waiting for the end of the mail fails
            ' the test after 10 s instead of hanging it.
            Dim Retrieval = Tasks.Task.Run(Function() Mailbox.GetMailMessage(1))
            Assert.True(Retrieval.Wait(10000), "GetMailMessage still waits for the end of the mail")
            Assert.Equal("No Email was Retrived", Retrieval.Result)
            Server.Wait()
        Finally
            ' Stopping the listener in Finally frees port 110 for whatever runs next.
            Listener.Stop()
        End Try
    End Sub
End Class
