Public Class EmailMessage
    Private strMail As String = ""

    ' Returns the value of a header, e.g. "Subject:", from the header lines of a mail as
    ' POP3.GetMailMessage returns it (the lines joined by vbNewLine). "" when the header is absent.
    Public Function ParseEmail(ByVal strEmail As String, ByVal strHeader As String) As String
        Dim strLine As String
        strMail = strEmail
        For Each strLine In Split(strEmail, vbNewLine)
            ' The headers end at the first empty line
            If strLine = "" Then Exit For
            If LCase(Left(strLine, Len(strHeader))) = LCase(strHeader) Then Return Trim(Mid(strLine, Len(strHeader) + 1))
        Next
        Return ""
    End Function

    ' Returns the body of the mail last handed to ParseEmail: all that follows the first empty line.
    Public Function ParseBody() As String
        Dim intStart As Integer = InStr(vbNewLine & strMail, vbNewLine & vbNewLine)
        If intStart = 0 Then Return ""
        Return Mid(strMail, intStart + Len(vbNewLine))
    End Function
End Class
