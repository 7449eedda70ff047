''' <summary>
''' Runs the POP3 client against the stub mail server, and once against an in-process listener that
''' records what the client sends. Each test refills the mailbox with Mailbox.Fill, so counts and
''' UIDLs are known. HaltAll and StartAll reach every session, so the halt test restores them in a
''' Finally block.
''' </summary>
Public Class POP3Tests
    <Fact>
    Public Sub Session_CountsSizesAndFindsMessages()
        Dim ids As String() = Mailbox.Fill(2)
        Dim pop As New POP3("localhost", Mailbox.Pop3Port, Mailbox.User, Mailbox.Password, False)
        Dim connections As Integer = 0
        ' Test and Connect are each expected to raise onConnected once, and ReConnect once more,
        ' hence the counts 2 and 3.
        pop.onConnected = Sub() connections += 1
        Dim progress As New List(Of Integer())
        ' Stores the first two event arguments as {received, total}; only the later download is
        ' expected to raise it, exactly once.
        AddHandler pop.RecivingEmail, Sub(received, total, subject) progress.Add({received, total})

        pop.Test()
        pop.Connect()
        Assert.Equal(2, connections)
        Assert.Equal(2, pop.GetNumberOfMessages())
        ' After connecting, the message file is looked up under cur by a name starting with its
        ' UIDL; its length is the size GetMsgSize must report.
        Dim size As Integer = CInt(New FileInfo(Directory.GetFiles(Path.Combine(Mailbox.Maildir, "cur"), ids(1) & "*").Single()).Length)
        Assert.Equal(size, pop.GetMsgSize(2))
        Assert.True(pop.IsMessageIDExist(ids(1)))
        Assert.False(pop.IsMessageIDExist("no.such.id"))

        pop.ReConnect()
        Assert.Equal(3, connections)
        Dim raw As String = Text.Encoding.ASCII.GetString(pop.GetNewMessage(ids(1)))
        Assert.StartsWith("From: sender@example.com" & vbCrLf & "Subject: Message 2", raw)
        ' The event's total must equal the file size, while its received count must exceed it.
        Assert.Equal(size, progress.Single()(1))
        Assert.True(progress.Single()(0) > size)
        pop.Disconnect()
    End Sub

    <Fact>
    Public Sub TwoSessionsOnTwoThreads_EachGetTheirOwnMessage()
        Dim ids As String() = Mailbox.Fill(2)
        ' Each body is 3000 lines of 70 equal letters plus CRLF, 216,000 bytes, so downloads take
        ' many reads and any mixing of sessions shows as a wrong letter.
        Dim texts As String() = {"A", "B"}.Select(Function(c) "Subject: " & c & vbCrLf & vbCrLf & String.Concat(Enumerable.Repeat(New String(c(0), 70) & vbCrLf, 3000))).ToArray()
        For i As Integer = 0 To 1
            IO.File.WriteAllText(Path.Combine(Mailbox.Maildir, "new", ids(i)), texts(i))
        Next
        Dim downloads As Threading.Tasks.Task(Of Byte())() = ids.Select(Function(id) Threading.Tasks.Task.Run(Function()
                                                                                                                  Dim pop As POP3 = Mailbox.Connect()
                                                                                                                  Dim raw As Byte() = pop.GetNewMessage(id)
                                                                                                                  pop.Disconnect()
                                                                                                                  Return raw
                                                                                                              End Function)).ToArray()
        For i As Integer = 0 To 1
            ' The download is expected without the trailing CRLF, hence TrimEnd on the expected
            ' text.
            Assert.Equal(texts(i).TrimEnd(), Text.Encoding.ASCII.GetString(downloads(i).Result))
        Next
    End Sub

    <Fact>
    Public Sub Disconnect_ClosesTheConnection()
        ' Port 0 lets the system pick a free port, read back from LocalEndpoint for the client.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim server As Threading.Tasks.Task(Of String) = Threading.Tasks.Task.Run(Function()
                                                                                     Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                                                                                         client.ReceiveTimeout = 10000
                                                                                         ' Three +OK replies are sent up front, for the
                                                                                         ' greeting, USER and PASS.
                                                                                         Dim replies As Byte() = Text.Encoding.ASCII.GetBytes(String.Concat(Enumerable.Repeat("+OK" & vbCrLf, 3)))
                                                                                         client.GetStream().Write(replies, 0, replies.Length)
                                                                                         ' ReadToEnd returns only once the client closes its
                                                                                         ' side, so the result proves Disconnect closed the
                                                                                         ' socket; the timeout stops a hang after ten
                                                                                         ' seconds.
                                                                                         Return New StreamReader(client.GetStream()).ReadToEnd()
                                                                                     End Using
                                                                                 End Function)
        Dim pop As New POP3("localhost", CType(listener.LocalEndpoint, Net.IPEndPoint).Port, Mailbox.User, Mailbox.Password, False)
        pop.Connect()
        pop.Disconnect()
        ' Commands must arrive in lower case with CRLF, QUIT coming from Disconnect.
        Assert.Equal("user tester" & vbCrLf & "pass secret" & vbCrLf & "quit" & vbCrLf, server.Result)
        listener.Stop()
    End Sub

    <Fact>
    Public Sub Halt_StopsOneSession_HaltAll_StopsEverySessionUntilStartAll()
        Mailbox.Fill(1)
        Dim halted As POP3 = Mailbox.Connect()
        Dim other As POP3 = Mailbox.Connect()

        halted.Halt()
        Assert.Throws(Of MandatoryStopIOException)(Function() halted.GetNumberOfMessages())
        Assert.Equal(1, other.GetNumberOfMessages())

        POP3.HaltAll()
        Try
            Assert.Throws(Of MandatoryStopIOException)(Function() other.GetNumberOfMessages())
        Finally
            ' Runs even if the assertion fails, so later tests never inherit halted sessions.
            POP3.StartAll()
        End Try
        Assert.Equal(1, other.GetNumberOfMessages())
        ' StartAll does not undo the earlier per-session Halt.
        Assert.Throws(Of MandatoryStopIOException)(Function() halted.GetNumberOfMessages())
        other.Disconnect()
        halted.Disconnect()
    End Sub
End Class
