Imports System.Net.Sockets
Imports System.IO
Imports System.Text

Public Class POP3
    Private TCP As TcpClient
    Private POP3Stream As Stream
    Private inStream As StreamReader
    Private strDataIn As String
    Dim strNumMails(2) As String
    Dim intNoEmails As Integer

    ' True once the server has accepted the login; False after an error, which POPErrors reports.
    Public Function POPConnect(ByVal strServer As String,
                          ByVal strUserName As String,
                          ByVal strPassword As String) As Boolean
        Try
            ' Determines if the connection succed etc..
            TCP = New TcpClient()
            TCP.Connect(strServer, 110)
            POP3Stream = TCP.GetStream
            inStream = New StreamReader(POP3Stream)
            If Not WaitFor("+OK") Then
                POPErrors("Unexpected Response from mail server when connecting" & vbNewLine & strDataIn)
                Exit Function
            End If
            SendData("USER " & strUserName)

            If Not WaitFor("+OK") Then
                POPErrors("Unexpected Response from mail server when sending user" & vbNewLine & strDataIn)
                Exit Function
            End If

            SendData("PASS " & strPassword)

            If Not WaitFor("+OK") Then
                POPErrors("Unexpected Response from mail server when sending Password" & vbNewLine & strDataIn)
                Exit Function
            End If
            POPConnect = True
        Catch ex As Exception
            ' Handles any errors that may have occured in trying to connect.
            POPErrors(ex.Message)
        Finally
            ' A session that is not logged in is closed here, as the caller asks no more of it
            If Not POPConnect Then TCP.Close()
        End Try
    End Function

    Public Function GetMailStat() As Integer
        Try
            'The STAT command queries the number of emails in the Inbox

            'Send The command
            SendData("STAT")

            'Checks for a Normal Reply
            If Not WaitFor("+OK") Then
                POPErrors("Unexpected Response from mail server when Getting No of Messages" & vbNewLine & strDataIn)
                Exit Function
            End If
            'Returns a STRING that contains the number of emails
            'This is stored in the array strNumMails
            strNumMails = Split(strDataIn)

            GetMailStat = CInt(strNumMails(1))
            intNoEmails = CInt(strNumMails(1))

        Catch ex As Exception
            POPErrors("Unexpected Error when getting number of emails:" & vbNewLine & ex.Message)
            GetMailStat = 0
            intNoEmails = 0
        End Try
    End Function

    Public Function POPErrors(ByVal strMsg As String)

        ' Errors go to the event log: a service has no desktop to show a message box on.
        LogSetting.WriteToEventlog(EventLogEntryType.Error, "POP3 ERROR - " & vbNewLine & strMsg)

    End Function

    Public Function WaitFor(ByVal strTarget As String) As Boolean
        ' Used to compare what the server is sending to what 
        ' we expect, e.g "+OK" indicates a normal response

        strDataIn = inStream.ReadLine
        If InStr(strDataIn, strTarget) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetMailMessage(ByVal intNum As Integer) As String
        Dim strTemp As String = ""
        Dim strCurrentLine As String

        Try
            SendData("RETR " & intNum)
            If Not WaitFor("+OK") Then
                POPErrors("Unexpected Response from mail server getting email body" & vbNewLine & strDataIn)
                Return "No Email was Retrived"
            End If
            ' Keeps reading the lines until it finds the . count
            strCurrentLine = inStream.ReadLine
            Do Until strCurrentLine = "."
                ' Nothing: the connection closed before the end of the mail
                If strCurrentLine Is Nothing Then Throw New EndOfStreamException()
                ' Builds the string of what is being received
                ' Vbnewline is used to make it easier to process later.
                strTemp &= strCurrentLine & vbNewLine
                strCurrentLine = inStream.ReadLine
            Loop
            Return strTemp
        Catch ex As Exception
            ' only error tray would be a messy line or a network failur
            Return "No Email was Retrived"
        End Try
    End Function

    Public Function MarkForDelete(ByVal intMailItem As Integer)
        ' Mailbox is not changed untill the QUIT command is given to the server
        ' So this routine just makes the server "flag" messages for deleteion.
        Try
            SendData("DELE " & intMailItem)
            If Not WaitFor("+OK") Then
                POPErrors("Unexpected Response Marking email for deletion" & vbNewLine & strDataIn)
            End If
        Catch ex As Exception
            POPErrors(ex.Message)
        End Try
    End Function

    Public Function CloseConn()
        Try
            SendData("QUIT")
            inStream.Close()
            POP3Stream.Close()
        Catch ex As Exception
            POPErrors(ex.Message)
        Finally
            ' Closes the socket also when QUIT could not be sent
            TCP.Close()
        End Try
    End Function

    Public Function SendData(ByVal strCommand As String)
        Dim byteCommand() As Byte
        byteCommand = ConvertStringToByteArray(strCommand & vbNewLine)
        POP3Stream.Write(byteCommand, 0, strCommand.Length + 2)
    End Function

    Public Shared Function _
    ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        Return (New System.Text.ASCIIEncoding).GetBytes(stringToConvert)
    End Function

End Class
