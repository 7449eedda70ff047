' Parses a raw mail message into readable parts. The constructor hands the bytes to TMailEntity,
' copies header values from its TMailHead, then walks its segments once, in order. Each segment is
' routed by disposition, content ID and content type into the attachment array, the inline
' resource array, the MDN data, or the plain or HTML body text, and the body text accumulates
' across segments. The private add helpers each grow their array by one slot and fill the last
' one, so items keep segment order. funGetSubject and funGetDecodeText name attached messages
' after their decoded Subject headers.
Imports System.Text.RegularExpressions
Public Class TMailMessage

    Private _strMailContentType As String = ""

    ''' <summary>
    ''' Parsed form of the message; set only in the constructor and read afterwards by
    ''' addImageToAtts for the header transfer encoding.
    ''' </summary>
    Private MEntity As TMailEntity = Nothing 'Mail Entity
    Private _strBoundary As String = ""

    ''' <summary>
    ''' Grows by one slot per added attachment; stays Nothing when the message has none, which
    ''' AttachmentCount reports as 0.
    ''' </summary>
    Private _arrAttachments As TMailAttachment()

    Private _To As New MailAddressCollection
    Private _CC As New MailAddressCollection

    Private _strSubject As String = ""

    Private _strMessageFromName As String = ""
    Private _From As MailAddress

    Private _strBody As String = ""

    Private _strHTMLBody As String = ""

    ''' <summary>
    ''' Has no initializer, so it stays Nothing until the constructor copies the header's
    ''' Message-ID.
    ''' </summary>
    Private _strMessageID As String
    Private _maildate As Nullable(Of DateTime)

    ''' <summary>
    ''' Comma-joined References header values; stays empty when the header has none.
    ''' </summary>
    Private _strReferences As String = ""
    Public Property InReplyTo As String = String.Empty

    ''' <summary>
    ''' Holds the array passed to the constructor, assigned before Utility.ReplaceB is applied to
    ''' the parameter.
    ''' </summary>
    Private _bytesMsg As Byte()
    Private _strMessageText As String = ""
    ''' <summary>
    ''' Nothing until the first inline segment is added; InlineResesCount maps that to 0.
    ''' </summary>
    Private _InlineReses As TMailInlineRes() = Nothing

    Private _ReceivedDate As Nullable(Of DateTime)
    ''' <summary>
    ''' Starts True and is overwritten with the entity's result in the constructor.
    ''' </summary>
    Private _Successed As Boolean = True
    ''' <summary>
    ''' The constructor replaces this empty dictionary with the one returned by
    ''' TMailEntity.ErrorMsg.
    ''' </summary>
    Private _ErrorMsg As New Dictionary(Of String, String)

    Private _ContactID As String = ""

    ''' <summary>
    ''' The Orignal fields are copied in the constructor from the TMailHead properties with matching
    ''' names.
    ''' </summary>
    Private _OrignalDate As String = ""
    Private _OrignalFrom As String = ""
    Private _OrignalTo As String = ""
    Private _OrignalCC As String = ""
    Private _OrignalReference As String = ""

    ''' <summary>
    ''' To is bracketed because it is a Visual Basic keyword; the empty collection is replaced by
    ''' the header's To list in the constructor.
    ''' </summary>
    Public ReadOnly Property [To] As MailAddressCollection
        Get
            Return _To
        End Get
    End Property
    Public ReadOnly Property CC As MailAddressCollection
        Get
            Return _CC
        End Get
    End Property
    Public ReadOnly Property Subject As String
        Get
            Return _strSubject
        End Get
    End Property
    Public ReadOnly Property MessageFromName As String ' partial format name -
        Get
            Return _strMessageFromName
        End Get
    End Property
    Public ReadOnly Property From As MailAddress ' partial format addresstype.
        Get
            Return _From
        End Get
    End Property

    ''' <summary>
    ''' Collects decoded text from plain-text segments and from segments of any unrecognized type,
    ''' appended in segment order.
    ''' </summary>
    Public Property Body As String
        Get
            Return _strBody
        End Get
        Set(ByVal value As String) ' modified in 20081031
            _strBody = value
        End Set
    End Property
    ''' <summary>
    ''' Concatenation of every text/html segment that no earlier branch of the constructor routed
    ''' elsewhere.
    ''' </summary>
    Public Property HTMLBody As String
        Get
            Return _strHTMLBody
        End Get
        Set(ByVal value As String)
            _strHTMLBody = value
        End Set
    End Property
    Public ReadOnly Property MessageID As String
        Get
            Return _strMessageID 'get the cotent of "Message-ID:<xxxxx@xxxx.xxx>"
        End Get
    End Property
    Public ReadOnly Property MailDate As Nullable(Of DateTime)
        Get
            Return _maildate
        End Get
    End Property
    Public ReadOnly Property References As String
        Get
            Return _strReferences
        End Get
    End Property

    Public ReadOnly Property MsgBytes As Byte()
        Get
            Return _bytesMsg
        End Get
    End Property

    Public ReadOnly Property MessageText As String
        Get
            Return _strMessageText
        End Get
    End Property

    Public ReadOnly Property AttachmentCount As Integer
        Get
            If (_arrAttachments Is Nothing) Then
                Return 0
            End If

            Return _arrAttachments.Length

        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing, not an empty array, when no attachment was added.
    ''' </summary>
    Public ReadOnly Property TMailAttachments As TMailAttachment()
        Get
            Return _arrAttachments
        End Get
    End Property

    Public ReadOnly Property InlineReses As TMailInlineRes()
        Get
            Return _InlineReses
        End Get
    End Property
    Public ReadOnly Property InlineResesCount As Integer
        Get
            If (_InlineReses Is Nothing) Then
                Return 0
            End If
            Return _InlineReses.Length
        End Get
    End Property
    Public ReadOnly Property ReceivedDate As Nullable(Of DateTime)
        Get
            Return _ReceivedDate
        End Get
    End Property
    Public ReadOnly Property Successed As Boolean
        Get
            Return _Successed
        End Get
    End Property
    Public ReadOnly Property ErrorMsg As Dictionary(Of String, String)
        Get
            Return _ErrorMsg
        End Get
    End Property
    Public ReadOnly Property ContactID As String
        Get
            Return _ContactID
        End Get
    End Property
    Public ReadOnly Property OrignalDate As String
        Get
            Return _OrignalDate
        End Get
    End Property
    Public ReadOnly Property OrignalFrom As String
        Get
            Return _OrignalFrom
        End Get
    End Property
    Public ReadOnly Property OrignalTo As String
        Get
            Return _OrignalTo
        End Get
    End Property
    Public ReadOnly Property OrignalCC As String
        Get
            Return _OrignalCC
        End Get
    End Property
    Public ReadOnly Property OrignalReference As String
        Get
            Return _OrignalReference
        End Get
    End Property
#Region "2018.06.11 增加"
    ''' <summary>
    ''' MDNInfo is set and IsMDN becomes True only when a message/disposition-notification segment
    ''' is met; a later such segment replaces the earlier one.
    ''' </summary>
    Public Property MDNInfo As MDNInfo
    Public Property IsMDN As Boolean = False
    Public Property DispositionNotificationTo As MailAddressCollection = Nothing
#End Region
    ''' <summary>
    ''' All parsing runs here; the properties only read its results.
    ''' </summary>
    Public Sub New(ByVal bytes As Byte())

        Try
            _bytesMsg = bytes

            ' The working copy passed through Utility.ReplaceB with byte value 13, the carriage
            ' return, is what TMailEntity parses.
            bytes = Utility.ReplaceB(bytes, 13)

            MEntity = New TMailEntity(bytes)

            ' Header fields are copied even when the entity reports failure; only the segment walk
            ' below depends on segments existing.
            _Successed = MEntity.Successed
            _ErrorMsg = MEntity.ErrorMsg
            _OrignalCC = MEntity.TMailHead.OrignalCC
            _OrignalDate = MEntity.TMailHead.OrignalDate
            _OrignalFrom = MEntity.TMailHead.OrignalFrom
            _OrignalReference = MEntity.TMailHead.OrignalReference
            _OrignalTo = MEntity.TMailHead.OrignalTo
            _ReceivedDate = MEntity.TMailHead.ReceivedDate
            InReplyTo = MEntity.TMailHead.InReplyTo
            _To = MEntity.TMailHead.To
            _CC = MEntity.TMailHead.Cc
            _strSubject = MEntity.TMailHead.Subject
            _strMessageFromName = MEntity.TMailHead.FromName
            _From = MEntity.TMailHead.FromAddress
            DispositionNotificationTo = MEntity.TMailHead.DispositionNotificationTo

            '得到邮件的主体
            Dim tmpTMailSeg As TMailSegment = Nothing

            ' With no segments both bodies stay empty and no attachments or inline resources are
            ' made, but the header values above and the Message-ID, date and references below are
            ' still set.
            If MEntity.CltTMailSeg.Count = 0 Then

                'Not support
                Me._strHTMLBody = ""
                Me._strBody = ""

            Else

                ' When the top header names no charset, the first segment that has one lends it to
                ' the header, so later body segments without their own charset decode with it.
                If String.IsNullOrEmpty(MEntity.TMailHead.Charset) Then
                    For Each o As Object In MEntity.CltTMailSeg
                        tmpTMailSeg = o
                        If Not String.IsNullOrEmpty(tmpTMailSeg.Charset) Then
                            MEntity.TMailHead.Charset = tmpTMailSeg.Charset
                            Exit For
                        End If
                    Next
                End If

                For Each o As Object In MEntity.CltTMailSeg
                    tmpTMailSeg = o

                    ' Segments marked UseHead take disposition, name, file name and content type
                    ' from the top header; their own transfer encoding is kept unless it is empty.
                    If (tmpTMailSeg.UseHead = True) Then
                        tmpTMailSeg.ContentDisposition = MEntity.TMailHead.ContentDisposition
                        tmpTMailSeg.Name = MEntity.TMailHead.Name
                        tmpTMailSeg.FileName = MEntity.TMailHead.FileName
                        tmpTMailSeg.ContentType = MEntity.TMailHead.ContentType
                        If String.IsNullOrEmpty(tmpTMailSeg.TransferEncoding) Then
                            tmpTMailSeg.TransferEncoding = MEntity.TMailHead.TransferEncoding
                        End If
                    End If

                    ' Branches are tested in order and the first match wins. A real attachment
                    ' needs disposition attachment, a file name or name, and a type other than the
                    ' report and embedded-message types handled below. An attachment segment with
                    ' neither name falls through, so a text/plain one ends up in Body.
                    If (tmpTMailSeg.ContentDisposition.ToLower.Trim = "attachment" AndAlso tmpTMailSeg.ContentType.ToLower.Trim <> "message/delivery-status" AndAlso tmpTMailSeg.ContentType.ToLower.Trim <> "message/rfc822") _
                        AndAlso Not (tmpTMailSeg.ContentType.ToLower.Trim.StartsWith("text/rfc822")) _
                       AndAlso Not (tmpTMailSeg.FileName = String.Empty AndAlso tmpTMailSeg.Name = String.Empty) Then
                        'message/rfc822 ,this format is a email.No charset ,can be a attachment 
                        'text/rfc822 ,this format is a email.No charset ,can be a attachment 
                        'tmpTMailSeg.ContentDisposition must have content like "attachment; filename=need-feebback-170330-1.msg" ;
                        'but, some mail is error :"ontent-Disposition: attachment;"

                        AddAttToAttachments(tmpTMailSeg)

                    ElseIf (tmpTMailSeg.ContentID.ToLower.Trim <> String.Empty OrElse tmpTMailSeg.ContentDisposition.ToLower.Trim = "inline") _
                        AndAlso Not (tmpTMailSeg.ContentType.ToLower.Trim = "text/plain" OrElse tmpTMailSeg.ContentType.ToLower.Trim = "text/html") Then

                        ' Reached by segments with a content ID or inline disposition that are not
                        ' plain or HTML text, such as an image/png with a Content-ID; inline text
                        ' parts drop through to the body branches instead.
                        addInlineToInlines(tmpTMailSeg)

                    ElseIf tmpTMailSeg.ContentType.ToLower.Trim = "message/delivery-status" Then

                        ' Delivery-status parts become a fixed-name attachment; this also catches
                        ' such parts marked as attachment, because the first branch excludes them.
                        addDeliveryStatusToAtts(tmpTMailSeg)

                    ElseIf tmpTMailSeg.ContentType.ToLower.Trim = "message/disposition-notification" Then
                        IsMDN = True
                        ' The raw segment body goes to MDNInfo as is; the segment adds nothing to
                        ' the bodies or the attachments.
                        MDNInfo = New MDNInfo(tmpTMailSeg.SegmentBody)

                    ElseIf tmpTMailSeg.ContentType.ToLower.Trim = "message/rfc822" Then

                        ' Embedded messages become .eml attachments named after their own subject.
                        addMessageRFC822ToAtts(tmpTMailSeg)

                    ElseIf tmpTMailSeg.ContentType.ToLower.Trim.StartsWith("text/rfc822") Then

                        ' StartsWith also covers text/rfc822-header, which addTextRFC822ToAtts
                        ' names differently.
                        addTextRFC822ToAtts(tmpTMailSeg)

                    ElseIf tmpTMailSeg.ContentType.ToLower.IndexOf("image") <> -1 Then

                        ' Matches any content type containing image, such as image/gif, that was
                        ' not taken as a named attachment or an inline resource.
                        addImageToAtts(tmpTMailSeg)
                    Else
                        ' Empty segment values fall back to the top header's content type, charset
                        ' and transfer encoding before decoding.
                        Dim mContentType As String = tmpTMailSeg.ContentType
                        Dim mCharset As String = tmpTMailSeg.Charset
                        Dim mTransferEncoding As String = tmpTMailSeg.TransferEncoding
                        If mContentType = String.Empty Then
                            mContentType = MEntity.TMailHead.ContentType
                        End If

                        If mCharset = String.Empty Then
                            mCharset = MEntity.TMailHead.Charset
                        End If

                        If mTransferEncoding = String.Empty Then
                            mTransferEncoding = MEntity.TMailHead.TransferEncoding
                        End If


                        ' Plain text and any unrecognized type go to Body; only text/html goes to
                        ' HTMLBody.
                        If mContentType.ToLower.Trim = "text/plain" Then
                            Me._strBody += Utility.DecodeMail(mCharset, mTransferEncoding, tmpTMailSeg.SegmentBody)

                        ElseIf mContentType.ToLower.Trim = "text/html" Then

                            Me._strHTMLBody += Utility.DecodeMail(mCharset, mTransferEncoding, tmpTMailSeg.SegmentBody)
                        Else

                            Me._strBody += Utility.DecodeMail(mCharset, mTransferEncoding, tmpTMailSeg.SegmentBody)

                        End If

                    End If

                Next

            End If

            _strMessageID = MEntity.TMailHead.MessageID
            _maildate = MEntity.TMailHead.Date

            ' Non-empty references are joined with commas and the trailing comma is trimmed, so
            ' {"<a>", "", "<b>"} gives "<a>,<b>".
            If MEntity.TMailHead.References IsNot Nothing Then
                Dim iCount As Integer
                For iCount = 0 To MEntity.TMailHead.References.Length - 1
                    If (MEntity.TMailHead.References(iCount) <> String.Empty) Then
                        _strReferences += MEntity.TMailHead.References(iCount) + ","
                    End If
                Next

                _strReferences = _strReferences.TrimEnd(",")
            End If

            revision()

        Catch ex As Exception
            ' The failure flag is set before the exception is rethrown to the caller.
            _Successed = False
            Throw ex

        End Try

    End Sub
    ''' <summary>
    ''' ReDim with the current length as upper bound adds exactly one slot: length 2 becomes 3 and
    ''' index 2 receives the new item. The first call creates a one-slot array.
    ''' </summary>
    Private Sub AddAttToAttachments(ByVal seg As TMailSegment)
        If (_arrAttachments Is Nothing) Then
            ReDim _arrAttachments(0)
        Else
            ReDim Preserve _arrAttachments(_arrAttachments.Length)
        End If

        Dim a As New TMailAttachment

        Dim strCharset As String

        a.Name = seg.Name
        a.FileName = seg.FileName
        a.FileBody = seg.SegmentBodyAtt

        ' When the segment yields no attachment bytes, its text body is encoded with its charset,
        ' or with gb2312 when it has none.
        If (a.FileBody Is Nothing) Then
            If (seg.Charset = "") Then
                strCharset = "gb2312"
            Else
                strCharset = seg.Charset
            End If

            a.FileBody = System.Text.Encoding.GetEncoding(strCharset).GetBytes(seg.SegmentBody)
        End If

        ' For names whose trimmed extension is exactly lowercase txt, each line feed byte 10
        ' becomes 13, 10, so bytes a LF b become a CR LF b. Names without a dot are left as they
        ' are.
        If seg.FileName.LastIndexOf(".") > -1 Then
            If seg.FileName.Substring(seg.FileName.LastIndexOf(".") + 1).Trim = "txt" Then
                Dim bodybytes As New Queue(Of Byte)

                Dim i As Integer
                For i = 0 To a.FileBody.Length - 1
                    If (a.FileBody(i) = 10) Then
                        bodybytes.Enqueue(13)
                        bodybytes.Enqueue(10)
                    Else
                        bodybytes.Enqueue(a.FileBody(i))
                    End If
                Next
                a.FileBody = bodybytes.ToArray
            End If
        End If
        _arrAttachments(_arrAttachments.Length - 1) = a
    End Sub
    ''' <summary>
    ''' Uses the same one-slot growth as the attachment helpers, but takes the bytes from
    ''' SegmentBodyInline and fills the inline array.
    ''' </summary>
    Private Sub addInlineToInlines(ByVal seg As TMailSegment)
        If (_InlineReses Is Nothing) Then
            ReDim _InlineReses(0)
        Else
            ReDim Preserve _InlineReses(_InlineReses.Length)
        End If

        Dim InlineRes As New TMailInlineRes

        Dim strCharset As String

        InlineRes.Name = seg.Name
        InlineRes.ContentID = seg.ContentID
        InlineRes.FileBody = seg.SegmentBodyInline

        ' Same fallback as AddAttToAttachments: the text body is encoded with the segment charset,
        ' or gb2312.
        If (InlineRes.FileBody Is Nothing) Then
            If (seg.Charset = "") Then
                strCharset = "gb2312"
            Else
                strCharset = seg.Charset
            End If

            InlineRes.FileBody = System.Text.Encoding.GetEncoding(strCharset).GetBytes(seg.SegmentBody)
        End If

        _InlineReses(_InlineReses.Length - 1) = InlineRes
    End Sub

    Private Sub addDeliveryStatusToAtts(ByVal seg As TMailSegment)
        If (_arrAttachments Is Nothing) Then
            ReDim _arrAttachments(0)
        Else
            ReDim Preserve _arrAttachments(_arrAttachments.Length)
        End If

        Dim a As New TMailAttachment

        ' Every delivery-status part gets this same name, so several reports in one message share
        ' it.
        a.Name = "Delivery reports.dat"
        a.FileName = "Delivery reports.dat"

        ' Encoding.ASCII turns characters outside ASCII into question marks.
        a.FileBody = System.Text.Encoding.ASCII.GetBytes(seg.SegmentBody)

        _arrAttachments(_arrAttachments.Length - 1) = a
    End Sub
    Private Sub addMessageRFC822ToAtts(ByVal seg As TMailSegment)
        If (_arrAttachments Is Nothing) Then
            ReDim _arrAttachments(0)
        Else
            ReDim Preserve _arrAttachments(_arrAttachments.Length)
        End If

        Dim a As New TMailAttachment
        Dim strName As String = ""

        ' Characters not allowed in Windows file names become spaces, so subject "Re: a/b?" gives
        ' "Re  a b " and the file "Re  a b .eml".
        strName = funGetSubject(seg.SegmentBody).Replace(":", " ").Replace("\", " ").Replace("/", " ").Replace("*", " ").Replace("?", " ").Replace("""", " ").Replace("<", " ").Replace(">", " ").Replace("|", " ")
        ' A missing or all-blank subject falls back to a fixed default name.
        If (strName.Trim = String.Empty) Then
            strName = "原信件"
        End If

        a.Name = strName & ".eml"
        a.FileName = strName & ".eml"

        ' Encoded back with the charset the segment was read with, so 8-bit text is kept.
        a.FileBody = If(seg.Charset = "", System.Text.Encoding.Default, System.Text.Encoding.GetEncoding(seg.Charset)).GetBytes(seg.SegmentBody)

        _arrAttachments(_arrAttachments.Length - 1) = a
    End Sub
    Private Sub addTextRFC822ToAtts(ByVal seg As TMailSegment)
        If (_arrAttachments Is Nothing) Then
            ReDim _arrAttachments(0)
        Else
            ReDim Preserve _arrAttachments(_arrAttachments.Length)
        End If

        Dim a As New TMailAttachment
        Dim strName As String = ""
        ' The name is taken from Name, then FileName, then a default chosen by whether the type
        ' starts with text/rfc822-header.
        strName = seg.Name

        If strName = String.Empty Then
            strName = seg.FileName
        End If

        If strName = String.Empty Then
            If seg.ContentType.ToLower.Trim.StartsWith("text/rfc822-header") Then
                strName = "Undelivered Message Headers.txt"
            Else
                strName = "Delivery report.txt"
            End If

        End If

        a.Name = strName
        a.FileName = strName
        ' Bytes use the segment charset or, when it has none, the platform default encoding.
        a.FileBody = If(seg.Charset = "", System.Text.Encoding.Default, System.Text.Encoding.GetEncoding(seg.Charset)).GetBytes(seg.SegmentBody)

        _arrAttachments(_arrAttachments.Length - 1) = a
    End Sub

    Private Sub addImageToAtts(ByVal seg As TMailSegment)
        If (_arrAttachments Is Nothing) Then
            ReDim _arrAttachments(0)
        Else
            ReDim Preserve _arrAttachments(_arrAttachments.Length)
        End If

        Dim a As New TMailAttachment


        a.Name = seg.Name
        a.FileName = seg.FileName

        If a.FileName = String.Empty Then
            ' Without a file name, the extension is the text after the first slash or backslash,
            ' so image/png gives png; a type with neither keeps the whole type string because
            ' index is -1. Name stays as the segment's Name, possibly empty.
            Dim index As Integer = seg.ContentType.IndexOfAny(New Char() {"\", "/"})
            Dim contentType As String = seg.ContentType.Substring(index + 1)
            a.FileName = "图片." & contentType
        End If

        Dim encoding As String
        encoding = seg.TransferEncoding
        ' Only the transfer encoding is used for decoding; an empty one falls back to the top
        ' header's.
        If encoding = String.Empty Then
            encoding = MEntity.TMailHead.TransferEncoding
        End If

        a.FileBody = Utility.DecodeMail(encoding, seg.SegmentBody)

        _arrAttachments(_arrAttachments.Length - 1) = a
    End Sub
    Private Sub revision()
    End Sub
#Region "Methods"
    ''' <summary>
    ''' The header is the text up to the first vbLf &amp; vbLf, with its first line feed; with no
    ''' blank line it is empty. The regex also takes whitespace-led continuation lines.
    ''' Whitespace-separated words are decoded one by one and joined with a space, while adjacent
    ''' encoded words are joined directly, so "Subject: Hello world" yields "Hello world".
    ''' Multiple Subject headers are concatenated.
    ''' </summary>
    Private Function funGetSubject(ByVal strMessage As String) As String
        Dim strSubject As String = String.Empty
        Dim blnPrevEncoded As Boolean = False
        Try

            ' Group 1 captures the first header line and group 2 each continuation line. The loop
            ' from index 1 skips the whole-match group 0 and concatenates each group's captures
            ' before splitting on whitespace.
            Dim SubjectRegex As New Regex("^Subject:(.+\n)(\s+.+\n)*", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            Dim strHead As String = strMessage.Substring(0, strMessage.IndexOf(vbLf & vbLf) + 1)
            Dim SubMatches As MatchCollection = SubjectRegex.Matches(strHead)
            For Each m As Match In SubMatches
                Dim FoldSpaceRegex As New Regex("\s+", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                Dim strWords() As String
                For i As Integer = 1 To m.Groups.Count - 1
                    strWords = FoldSpaceRegex.Split(String.Concat(m.Groups(i).Captures.Cast(Of Capture)().Select(Function(c) c.Value)))
                    If (strWords IsNot Nothing) Then
                        For index As Integer = 0 To strWords.Length - 1
                            If strWords(index).Trim <> String.Empty Then
                                ' Same five-part test that funGetDecodeText uses, repeated here to
                                ' decide the spacing.
                                Dim blnEncoded As Boolean = strWords(index).Split("?"c).Length = 5
                                If strSubject <> String.Empty AndAlso Not (blnEncoded AndAlso blnPrevEncoded) Then strSubject += " "
                                strSubject += funGetDecodeText(strWords(index))
                                blnPrevEncoded = blnEncoded
                            End If
                        Next
                    End If


                Next
            Next

        Catch ex As Exception
            Throw ex
        End Try
        Return strSubject
    End Function
    ''' <summary>
    ''' Takes the first line starting with From: (case-sensitive) and returns what follows its first
    ''' '&lt;', with angle brackets trimmed, so From: Name &lt;addr&gt; gives addr. With no such
    ''' line the result is empty.
    ''' </summary>
    Private Function funGetFrom(ByVal msglines As ArrayList) As String
        Dim enu As IEnumerator = msglines.GetEnumerator
        Dim temp As String
        Dim strP() As String

        Do While enu.MoveNext
            temp = enu.Current.ToString
            If temp.StartsWith("From:") Then
                strP = temp.Split(New Char() {"<"c})
                Return strP(1).Trim(New Char() {"<"c, ">"c})
            End If
        Loop
        Return ""
    End Function
    Private Function funGetDecodeText(ByVal strValue As String) As String
        ' An encoded word =?cs?Q?text?= splits into "=", "cs", "Q", "text", "=", and parts 1 to 3
        ' go to Utility.DecodeMail as charset, encoding and text. A word with any other number of
        ' ? parts is returned unchanged.
        Dim strParts() As String = strValue.Split(New Char() {"?"c})
        If strParts.Length = 5 Then
            Return (Utility.DecodeMail(strParts(1), strParts(2), strParts(3)))

        Else
            Return strValue
        End If
    End Function
    ''' <summary>
    ''' Skips lines up to and including the first empty line, then appends every later line followed
    ''' by a CRLF, so lines h, "", a, b give a CRLF b CRLF. With no empty line the result is empty.
    ''' </summary>
    Private Function GetMessageBody(ByVal msglines As ArrayList) As String
        Dim enu As IEnumerator = msglines.GetEnumerator
        Dim msgbody As String = ""
        Dim temp As String = ""

        Do While enu.MoveNext
            temp = enu.Current.ToString
            If temp.CompareTo("") = 0 Then
                Exit Do
            End If
        Loop

        Do While enu.MoveNext
            msgbody += (enu.Current.ToString & vbCrLf)
        Loop

        Return msgbody
    End Function
#End Region
End Class
