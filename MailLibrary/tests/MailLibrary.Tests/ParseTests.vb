<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Parses sample messages into TMailMessage and checks decoded headers, bodies, attachments and
''' read-receipt details.
''' </summary>
Public Class ParseTests
    Private Shared Function Parse(ByVal fileName As String) As TMailMessage
        ' Samples are read as raw bytes from the Data folder beside the test assembly, so all
        ' decoding is left to TMailMessage.
        Return New TMailMessage(IO.File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", fileName)))
    End Function

    <Fact>
    Public Sub QuotedPrintableAndBase64InGB2312AndUTF8_AreDecoded()
        Dim message As TMailMessage = Parse("Charsets.eml")
        Assert.Equal("测试主题", message.Subject)
        Assert.Equal("lisi@example.com", message.From.Address)
        Assert.Equal("李四", message.MessageFromName)
        Assert.Equal({"王五 <wangwu@example.com>", "赵六 <zhaoliu@example.com>"}, message.To.Select(Function(a) a.DisplayName & " <" & a.Address & ">"))
        Assert.Equal({"qian@example.com"}, message.CC.Select(Function(a) a.Address))
        ' The expected date is given in +08:00 and compared after conversion to local time, so the
        ' check holds in any time zone.
        Assert.Equal(New DateTimeOffset(2026, 12, 15, 10, 0, 0, TimeSpan.FromHours(8)).LocalDateTime, message.MailDate.Value)
        Assert.Equal("parse1@example.com", message.MessageID)
        ' Several references are expected as one comma-separated string.
        Assert.Equal("r1@example.com,r2@example.com", message.References)
        ' Body lines are expected to be separated by LF alone.
        Assert.Equal("你好，世界" & vbLf & "Second line = two", message.Body)
        Assert.Equal("<p>你好 <img src=""cid:dot@example.com""></p>", message.HTMLBody)
        Assert.Equal("报告.bin", message.TMailAttachments.Single().FileName)
        ' FileBody holds the decoded attachment bytes.
        Assert.Equal(New Byte() {0, 1, 2, 3, 4, 5}, message.TMailAttachments.Single().FileBody)
        Assert.Equal("dot@example.com", message.InlineReses.Single().ContentID)
        ' The inline image is tied to the HTML body's cid: reference through its ContentID.
        Assert.Equal(Convert.FromBase64String("R0lGODlhAQABAIAAAP///wAAACH5BAEAAAAALAAAAAABAAEAAAICRAEAOw=="), message.InlineReses.Single().FileBody)
    End Sub

    <Fact>
    Public Sub ReadReceipt_GivesMDNInfo_AndItsReportsAsAttachments()
        Dim message As TMailMessage = Parse("ReadReceipt.eml")
        Assert.True(message.IsMDN)
        ' The original message ID keeps its angle brackets and is trimmed before comparison.
        Assert.Equal("<orig@example.com>", message.MDNInfo.OriginalMessageID.Trim())
        Assert.Equal("rfc822", message.MDNInfo.FinalRecipient.AddressType)
        Assert.Equal("reader@example.com", message.MDNInfo.FinalRecipient.AddressSpecification)
        Assert.Equal(ActionMode.ManualAction, message.MDNInfo.Disposition.ActionMode)
        Assert.Equal(SendingMode.MDNSentManually, message.MDNInfo.Disposition.SendingMode)
        Assert.Equal(DispositionType.Displayed, message.MDNInfo.Disposition.DispositionType)
        Assert.Equal("Your message was displayed.", message.Body)
        ' Both the delivery report part and the embedded message part are expected as attachments
        ' under these file names.
        Assert.Equal({"Delivery reports.dat", "Hello.eml"}, message.TMailAttachments.Select(Function(a) a.FileName))
        Assert.StartsWith("Reporting-MTA: dns; mail.example.com", Text.Encoding.ASCII.GetString(message.TMailAttachments(0).FileBody))
        ' The second attachment must end with the embedded message's blank line and its body text.
        Assert.EndsWith(vbLf & vbLf & "Original text.", Text.Encoding.ASCII.GetString(message.TMailAttachments(1).FileBody))
    End Sub

    <Fact>
    Public Sub FoldedNamesEncodedSubjectAndPartsWithoutType_AreKept()
        Dim message As TMailMessage = Parse("Parts.eml")
        Assert.Equal("Re: report café menu", message.Subject)
        Assert.Equal("Text part.Plain part.", message.Body)
        Dim attachment As TMailAttachment = message.TMailAttachments(0)
        ' Name and FileName are expected to differ for this attachment.
        Assert.Equal({"abc.bin", "abc.dat"}, {attachment.Name, attachment.FileName})
        Assert.Equal(New Byte() {0, 1, 2}, attachment.FileBody)
        ' The embedded message is compared as UTF-8 text with LF line breaks.
        Assert.Equal("Subject: Grüße" & vbLf & "From: other@example.com" & vbLf & vbLf & "Schöne Grüße.", Text.Encoding.UTF8.GetString(message.TMailAttachments(1).FileBody))
    End Sub
End Class
