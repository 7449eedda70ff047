''' <summary>
''' The one mailbox of stubs/mailserver, which start.sh must have started: emptied, filled and
''' read straight through its Maildir.
''' </summary>
Friend Module Mailbox
    Friend Const User As String = "tester"
    Friend Const Password As String = "secret"
    Friend Const Pop3Port As Integer = 10110
    Friend Const SmtpPort As Integer = 10025
    Friend ReadOnly Maildir As String = Path.Combine(If(Environment.GetEnvironmentVariable("MAILSERVER_DIR"), "/tmp/mailserver-stub"), "Maildir")

    Friend Sub Empty()
        For Each file As String In Directory.GetFiles(Maildir, "*", SearchOption.AllDirectories)
            IO.File.Delete(file)
        Next
    End Sub

    ''' <summary>
    ''' Empties the mailbox and puts count messages in it; their UIDLs are their file names.
    ''' </summary>
    Friend Function Fill(ByVal count As Integer) As String()
        Empty()
        Dim ids(count - 1) As String
        For i As Integer = 0 To count - 1
            ids(i) = "100000000" & (i + 1) & ".M1P1.test"
            IO.File.WriteAllText(Path.Combine(Maildir, "new", ids(i)), "From: sender@example.com" & vbCrLf & "Subject: Message " & (i + 1) & vbCrLf & vbCrLf & "Body " & (i + 1) & vbCrLf)
        Next
        Return ids
    End Function

    Friend Function Connect() As POP3
        Dim pop As New POP3("localhost", Pop3Port, User, Password, False)
        pop.Connect()
        Return pop
    End Function
End Module
