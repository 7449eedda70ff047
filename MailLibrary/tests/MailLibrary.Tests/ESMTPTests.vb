''' <summary>
''' Tests sending through ESMTP to a local server whose Maildir is then read back to check what
''' arrived. Each test empties the mailbox, builds a sender with NewSender, calls Send, and inspects
''' the "new" folder. One test checks recipient parsing, name pairing and the read-receipt header;
''' the other checks the exception raised on a refused login.
''' </summary>
Public Class ESMTPTests
    Private Shared Function NewSender(ByVal password As String) As ESMTP
        Return New ESMTP(False) With {.ESMTPServer = "localhost", .Port = Mailbox.SmtpPort, .MailServerUserName = Mailbox.User, .MailServerPassWord = password,
                                      .FromName = "Sender", .FromAddress = "tester@localhost", .ToName = "Anna", .ToAddress = "anna@example.com, ;bob@example.com;",
                                      .Subject = "Receipt", .Body = "text", .HTMLBody = "<p>html</p>"}
    End Function

    <Fact>
    Public Sub Send_SkipsEmptyEntries_PairsNames_AndAsksForAReadReceipt()
        Mailbox.Empty()
        Dim sender As ESMTP = NewSender(Mailbox.Password)
        sender.MDNRequestOn = True
        sender.Send()

        ' Single throws unless exactly one file arrived, so both recipients must share one
        ' delivered message.
        Dim raw As Byte() = IO.File.ReadAllBytes(Directory.GetFiles(Path.Combine(Mailbox.Maildir, "new")).Single())
        ' The header block is everything before the first blank line.
        Dim head As String = Text.Encoding.ASCII.GetString(raw).Split({vbCrLf & vbCrLf}, StringSplitOptions.None)(0)
        Assert.Equal({"Delivered-To: <anna@example.com>", "Delivered-To: <bob@example.com>"}, head.Split({vbCrLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("Delivered-To:")))
        Dim message As New TMailMessage(raw)
        ' Only one name is given, so the second address gets an empty display name, hence the
        ' leading space.
        Assert.Equal({"Anna <anna@example.com>", " <bob@example.com>"}, message.To.Select(Function(a) a.DisplayName & " <" & a.Address & ">"))
        Assert.Equal("tester@localhost", message.DispositionNotificationTo.Single().Address)
        Assert.Equal("text", message.Body)
    End Sub

    <Fact>
    Public Sub Send_RefusedCommand_ThrowsSMTPExceptionNamingItAndTheReply()
        Mailbox.Empty()
        ' A wrong password makes the server reject AUTH LOGIN with reply 535.
        Dim refused As SMTPException = Assert.Throws(Of SMTPException)(Sub() NewSender("wrong").Send())
        Assert.StartsWith("AUTH LOGIN ", refused.Message)
        Assert.Contains("535", refused.Message)
        ' The refused command is named, but the Base64-encoded password must not appear in the
        ' message.
        Assert.DoesNotContain(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("wrong")), refused.Message)
        ' After a refusal nothing must be delivered.
        Assert.Empty(Directory.GetFiles(Path.Combine(Mailbox.Maildir, "new")))
    End Sub
End Class
