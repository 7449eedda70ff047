' Parses a block of raw mail header bytes into typed fields. All of the work happens in one long
' constructor, and the read-only properties expose what it found. The bytes are first decoded with
' the ANSI code page only to find a charset, then decoded again with Utility.TecEncoding; every
' later step runs a multiline regular expression over that one string. Each header has its own Try
' block, so a bad header does not stop the rest. A failure either clears Successed and adds an
' ErrorMsg entry, or keeps the undecoded text in one of the Orignal* fields.
Imports System.IO
Imports System.Text
Imports System.Data
Imports System.Net.Mail
Imports System.Text.RegularExpressions

''' <summary>
''' Holds the parsed header values, filled only by the constructor. Apart from Charset and the
''' auto-properties, the fields have no setters, so an instance reflects a single parse of one byte
''' array.
''' </summary>
Class TMailHead
    ''' <summary>
    ''' A VB Collection, so it is 1-based. Items are stored in header order, with the "Received:"
    ''' prefix removed and continuation lines kept.
    ''' </summary>
    Private _Received As Collection = New Collection
    ''' <summary>
    ''' Stays Nothing when there is no Date header or when its text cannot be converted.
    ''' </summary>
    Private _Date As DateTime? = Nothing
    ''' <summary>
    ''' The whole From header text, including the "From:" name and any folded lines.
    ''' </summary>
    Private _From As String = String.Empty
    Private _FromName As String = String.Empty
    Private _FromAddress As MailAddress = Nothing
    Private _To As New MailAddressCollection
    Private _Cc As New MailAddressCollection
    Private _MessageID As String = String.Empty
    Private _InReplyTo As String = String.Empty
    Private _References As String() = Nothing
    Private _Subject As String = String.Empty
    Private _MIMEVersion As String = String.Empty
    Private _ContentType As String = String.Empty
    Private _Charset As String = String.Empty
    Private _TransferEncoding As String = String.Empty
    Private _BoundaryLevel1 As String = String.Empty
    Private _BoundaryLevel2 As String = String.Empty
    Private _XOriginatingIP As String = String.Empty
    Private _XPriority As String = String.Empty
    Private _XMailer As String = String.Empty
    Private _XCMCTRLDATA As String = String.Empty
    Private _XCMTRANSID As String = String.Empty
    Private _XCMSenderInfo As String = String.Empty
    Private _XCoremailAntispam As String = String.Empty
    Private _ReturnPath As String = String.Empty
    Private _XOriginalArrivalTime As String = String.Empty
    Private _Name As String = String.Empty
    Private _FileName As String = String.Empty
    Private _ContentDisposition As String = String.Empty
    ''' <summary>
    ''' The Orignal* fields hold raw, undecoded header text, kept only when parsing that header
    ''' threw. They stay "" otherwise.
    ''' </summary>
    Private _OrignalDate As String = ""
    Private _OrignalFrom As String = ""
    Private _OrignalTo As String = ""
    Private _OrignalCC As String = ""
    Private _OrignalReference As String = ""
    Private _bytesHead As Byte()
    ''' <summary>
    ''' Starts True. Only the sections that report into _ErrorMsg set it to False; the sections with
    ''' Orignal* fallbacks leave it unchanged.
    ''' </summary>
    Private _Successed As Boolean = True
    ''' <summary>
    ''' Keyed by a header label, with the exception message as the value. Each section uses its own
    ''' key, so one constructor run adds each key at most once.
    ''' </summary>
    Private _ErrorMsg As New Dictionary(Of String, String)
    ''' <summary>
    ''' Taken from the first Received header, after its ";". It is Nothing when that header is
    ''' missing, has no ";", or cannot be converted.
    ''' </summary>
    Private _ReceivedDate As DateTime?

    Public ReadOnly Property FileName() As String
        Get
            Return _FileName
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property
    Public ReadOnly Property ContentDisposition() As String
        Get
            Return _ContentDisposition
        End Get
    End Property
    Public ReadOnly Property OrignalDate() As String
        Get
            Return _OrignalDate
        End Get
    End Property
    Public ReadOnly Property OrignalFrom() As String
        Get
            Return _OrignalFrom
        End Get
    End Property
    Public ReadOnly Property OrignalTo() As String
        Get
            Return _OrignalTo
        End Get
    End Property
    Public ReadOnly Property OrignalCC() As String
        Get
            Return _OrignalCC
        End Get
    End Property
    Public ReadOnly Property OrignalReference() As String
        Get
            Return _OrignalReference
        End Get
    End Property
    Public ReadOnly Property Successed() As Boolean
        Get
            Return _Successed
        End Get
    End Property
    Public ReadOnly Property ErrorMsg() As Dictionary(Of String, String)
        Get
            Return _ErrorMsg
        End Get
    End Property
    ''' <summary>
    ''' The returned Collection is the live instance field, so callers that change it change this
    ''' object's list.
    ''' </summary>
    Public ReadOnly Property Received() As Collection
        Get
            Return _Received
        End Get
    End Property
    ''' <summary>
    ''' Only the first (topmost) Received header is used, converted to local time.
    ''' </summary>
    Public ReadOnly Property ReceivedDate() As DateTime?
        Get
            Return _ReceivedDate
        End Get
    End Property
    ''' <summary>
    ''' When several Date headers are present, the last one that converts is kept.
    ''' </summary>
    Public ReadOnly Property [Date]() As DateTime?
        Get
            Return _Date

        End Get
    End Property
    Public ReadOnly Property From() As String
        Get

            Return _From
        End Get

    End Property
    Public ReadOnly Property FromName() As String
        Get
            Return _FromName
        End Get

    End Property
    ''' <summary>
    ''' Built from the address and display name split out of From. It stays Nothing when building it
    ''' threw.
    ''' </summary>
    Public ReadOnly Property FromAddress() As MailAddress
        Get
            Return _FromAddress
        End Get

    End Property
    Public ReadOnly Property [To]() As MailAddressCollection
        Get
            Return _To
        End Get

    End Property
    Public ReadOnly Property Cc() As MailAddressCollection
        Get

            Return _Cc
        End Get

    End Property
    Public ReadOnly Property MessageID() As String
        Get
            Return _MessageID
        End Get

    End Property
    Public ReadOnly Property InReplyTo() As String
        Get

            Return _InReplyTo
        End Get

    End Property
    ''' <summary>
    ''' Set from the last single-line Reply-To header, with surrounding angle brackets removed.
    ''' Callers may also overwrite it.
    ''' </summary>
    Public Property ReplyTo() As String
    ''' <summary>
    ''' Nothing when no References header produced a non-empty entry. Otherwise it holds one element
    ''' per comma- or line-separated token.
    ''' </summary>
    Public ReadOnly Property _
    References() As String()
        Get
            Return _References
        End Get

    End Property
    Public ReadOnly Property Subject() As String
        Get

            Return _Subject
        End Get

    End Property
    Public ReadOnly Property MIMEVersion() As String
        Get
            Return _MIMEVersion
        End Get

    End Property
    Public ReadOnly Property ContentType() As String
        Get

            Return _ContentType
        End Get

    End Property
    ''' <summary>
    ''' The only hand-written property with a setter. Changing it after construction does not decode
    ''' the text again.
    ''' </summary>
    Public Property Charset() As String
        Get
            Return _Charset
        End Get
        Set(ByVal value As String)
            _Charset = value
        End Set

    End Property
    Public ReadOnly Property TransferEncoding() As String
        Get

            Return _TransferEncoding
        End Get

    End Property
    ''' <summary>
    ''' The boundary parameter found anywhere in the header text, with quotes removed. The last
    ''' occurrence wins.
    ''' </summary>
    Public ReadOnly Property BoundaryLevel1() As String
        Get
            Return _BoundaryLevel1
        End Get

    End Property

    Public ReadOnly Property XOriginatingIP() As String
        Get
            Return _XOriginatingIP
        End Get
    End Property
    Public ReadOnly Property XPriority() As String
        Get
            Return _XPriority
        End Get
    End Property
    Public ReadOnly Property XMailer() As String
        Get
            Return _XMailer
        End Get
    End Property
    Public ReadOnly Property XCMCTRLDATA() As String
        Get
            Return _XCMCTRLDATA
        End Get
    End Property
    Public ReadOnly Property XCMTRANSID() As String
        Get
            Return _XCMTRANSID
        End Get
    End Property
    Public ReadOnly Property XCMSenderInfo() As String
        Get
            Return _XCMSenderInfo
        End Get
    End Property
    Public ReadOnly Property XCoremailAntispam() As String
        Get
            Return _XCoremailAntispam
        End Get
    End Property
    Public ReadOnly Property ReturnPath() As String
        Get
            Return _ReturnPath
        End Get
    End Property
    Public ReadOnly Property XOriginalArrivalTime() As String
        Get
            Return _XOriginalArrivalTime
        End Get
    End Property
    ''' <summary>
    ''' Holds the raw Disposition-Notification-To text only when parsing that header threw.
    ''' </summary>
    Public Property OriginDNT() As String = String.Empty
    ''' <summary>
    ''' Nothing unless at least one Disposition-Notification-To header is present. Callers must
    ''' check for Nothing before using it.
    ''' </summary>
    Public Property DispositionNotificationTo() As MailAddressCollection
    Public Property ReportType() As String

    ''' <summary>
    ''' Runs every header section in a fixed order over one decoded string. The charset must be
    ''' found and the text decoded before any section that reads tempStrHead. Exceptions thrown
    ''' outside the per-header Try blocks propagate to the caller; for example, a Nothing bytesHead
    ''' fails at .Length.
    ''' </summary>
    Public Sub New(ByVal bytesHead As Byte())
        Dim regex As Regex = Nothing
        Dim mc As MatchCollection = Nothing
        Dim m As Match = Nothing
        Dim pos As Integer = 0
        Dim pos1 As Integer = 0
        Dim pos2 As Integer = 0
        Dim pos3 As Integer = 0
        Dim tempString As String = String.Empty
        Dim tempStrHead As String = ""
        Try

            _bytesHead = bytesHead
            ' A separate byte array is handed to the decoders, while _bytesHead keeps the caller's
            ' array.
            Dim bytesCharset As Byte() = New Byte(_bytesHead.Length - 1) {}
            _bytesHead.CopyTo(bytesCharset, 0)
            ' Encoding.Default is the system ANSI code page. This first decoding only has to be
            ' good enough to find the charset, and is replaced below when one is found.
            tempStrHead = Encoding.Default.GetString(bytesCharset)
            ' An extra line feed makes sure the last header line also ends in "\n". Most patterns
            ' below need that to match it.
            tempStrHead &= vbLf
            'charset
            Try
                ' The three charset patterns are tried in order. The first is a value ended by ";"
                ' on the same line, then a quoted value, then the rest of the line. Only the first
                ' match of the winning pattern is used. For example, `text/plain;
                ' charset="gb2312"` fails the first pattern, and the second captures the text
                ' between the quotes.
                regex = New Regex("charset=(.+?);{1,1}", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                If mc.Count = 0 Then
                    regex = New Regex("charset\s*?=\s*?""(.+?)""", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                    mc = regex.Matches(tempStrHead)
                End If
                If mc.Count = 0 Then
                    regex = New Regex("charset=(.+?)\n", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                    mc = regex.Matches(tempStrHead)
                End If
                If mc.Count > 0 Then
                    ' Strips the line feed, surrounding spaces and quotes, so a value taken by the
                    ' first or third pattern ends up as a bare charset name.
                    _Charset = mc.Item(0).Groups(1).Value.Trim(ControlChars.Lf).Trim().Trim(""""c)
                End If
                ' The charset is always passed through Utility.DistinguishCharset, even when no
                ' pattern matched and it is still empty.
                _Charset = Utility.DistinguishCharset(_Charset)
                ' Utility._CharsetTemp is set only while it is empty. The first header parsed with
                ' it empty leaves its charset there, and later instances do not overwrite it.
                If Utility._CharsetTemp = "" Then
                    Utility._CharsetTemp = _Charset
                End If
            Catch ex As Exception
                ' A failure here is not recorded in ErrorMsg; the empty charset just skips the
                ' second decoding below.
                _Charset = ""

            End Try

            Try
                If _Charset.Trim <> "" Then
                    ' The result of Utility.TecEncoding for the detected charset, with the same
                    ' appended line feed, replaces the text that every later pattern searches.
                    tempStrHead = Utility.TecEncoding(_Charset, bytesCharset) & vbLf
                End If

            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("charset", ex.Message)
            End Try
            Try
                ' Captures a header line plus any following lines that begin with whitespace
                ' (folded continuation lines). Multiline makes ^ match at each line start.
                regex = New Regex("^Received:(.+\n)(\s+.+\n)*", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    ' m.Value starts with the header name, so a fixed-length Substring removes
                    ' "Received:". Any internal line breaks of folded lines remain.
                    _Received.Add(m.Value.Trim(ControlChars.Lf).Substring("Received:".Length).Trim)
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("Received", ex.Message)
            End Try

            Try
                If _Received.Count > 0 Then
                    ' _Received(1) is the first item, because Collection indexes from 1.
                    tempString = _Received(1).ToString
                    pos = tempString.IndexOf(";")
                    If pos = -1 Then
                        _ReceivedDate = Nothing
                        ' Skips the rest of the Received-date block. A missing ";" means there is
                        ' no date part to convert.
                        GoTo ok
                    End If
                    Dim tempRecBack As String = String.Empty
                    tempRecBack = tempString.Substring(pos + 1).Trim()    'get All contain after ;
                    pos1 = tempRecBack.IndexOf("(")
                    If pos1 = -1 Then
                        ' With no "(", pos1 becomes Length + 1, so Substring(0, pos1 - 1) takes
                        ' the whole string. When "(" is at index k, the result ends at k - 1,
                        ' which drops the character before it, usually a space. For "… +0800
                        ' (CST)" the comment in parentheses is cut off before conversion.
                        pos1 = tempRecBack.Length + 1
                    End If
                    Dim tempRecTime As String = tempRecBack.Substring(0, pos1 - 1).Trim
                    ' Convert.ToDateTime uses current-culture parsing and honors the numeric
                    ' offset. ToLocalTime then moves the value into the machine's zone.
                    _ReceivedDate = Convert.ToDateTime(tempRecTime).ToLocalTime()
                Else
                    _ReceivedDate = Nothing
                End If

            Catch ex As Exception
                ' A conversion failure only leaves ReceivedDate empty. It is not reported through
                ' Successed or ErrorMsg.
                _ReceivedDate = Nothing
            End Try
ok:
            Try
                tempString = String.Empty
                regex = New Regex("^Date:(.+\n)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    ' Uses the same Length + 1 trick as the Received date: a trailing "(…)"
                    ' comment and the character before it are dropped.
                    Dim tempDateString As String = m.Groups(1).Value.Trim(ControlChars.Lf).Trim()
                    pos = tempDateString.IndexOf("(")
                    If pos = -1 Then
                        pos = tempDateString.Length + 1
                    End If
                    Dim dateString As String = tempDateString.Substring(0, pos - 1).Trim
                    ' Remembers the text being converted so the catch can keep it in _OrignalDate.
                    ' A failure also stops the loop, so any later Date headers are not tried.
                    tempString = dateString
                    _Date = Convert.ToDateTime(dateString).ToLocalTime()
                Next
            Catch ex As Exception
                _OrignalDate = tempString
            End Try

            Try
                Dim email As String = String.Empty
                tempString = String.Empty
                ' Takes the From line and its folded continuations. m.Value, not a group, is used,
                ' so _From still starts with "From:".
                regex = New Regex("^From:(.+\n)(\s+.+\n)*", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    _From = m.Value.Trim.Trim(vbLf)
                    ' 5 is the length of "From:". This undecoded remainder is what the catch
                    ' blocks store in _OrignalFrom.
                    tempString = _From.Substring(5)
                    ' There are three shapes. With "<", the name comes before it and the address
                    ' sits inside the brackets. Without "<" but with "@", the whole rest is the
                    ' address. Otherwise the whole rest is a name and the address is empty.
                    If _From.IndexOf("<") <> -1 Then
                        Try
                            Dim tmpFromName As String = ""
                            ' Length = index of "<" minus the end of "From:". This takes exactly
                            ' the text between the header name and the opening bracket; the
                            ' case-insensitive search also handles "FROM:".
                            tmpFromName = _From.Substring(_From.IndexOf("From:", StringComparison.CurrentCultureIgnoreCase) + "From:".Length, _From.IndexOf("<") - (_From.IndexOf("From:", StringComparison.CurrentCultureIgnoreCase) + "From:".Length))
                            tmpFromName = tmpFromName.Trim.Trim(""""c).Trim("'"c).Trim()
                            _FromName = Utility.Decode(tmpFromName)
                            ' The address is the text strictly between the first "<" and the first
                            ' ">".
                            email = _From.Substring(_From.IndexOf("<") + 1, _From.IndexOf(">") - _From.IndexOf("<") - 1)  'get mail address
                            email = email.Trim.Trim(""""c).Trim("'"c).Trim()
                        Catch ex As Exception
                            ' An inner failure keeps the raw text but still falls through to
                            ' building _FromAddress with whatever email holds.
                            _OrignalFrom = tempString
                        End Try


                    Else
                        If _From.IndexOf("@") > 0 Then
                            Try
                                _FromName = String.Empty
                                email = _From.Substring(_From.IndexOf("From:", StringComparison.CurrentCultureIgnoreCase) + "From:".Length, _From.Length - (_From.IndexOf("From:", StringComparison.CurrentCultureIgnoreCase) + "From:".Length))
                                email = email.Trim.Trim(""""c).Trim("'"c).Trim()
                            Catch ex As Exception
                                _OrignalFrom = tempString
                            End Try
                        Else
                            Try
                                _FromName = _From.Substring(_From.IndexOf("From:", StringComparison.CurrentCultureIgnoreCase) + "From:".Length, _From.Length - (_From.IndexOf("From:", StringComparison.CurrentCultureIgnoreCase) + "From:".Length))
                                _FromName = _FromName.Trim.Trim(""""c).Trim("'"c).Trim()
                                _FromName = Utility.Decode(_FromName)
                                email = String.Empty
                            Catch ex As Exception
                                _OrignalFrom = tempString
                            End Try
                        End If
                    End If
                    ' Underscores in the display name become spaces. MailAddress throws for an
                    ' empty or malformed address, so the name-only shape ends in the outer catch;
                    ' _FromAddress then stays unset, and the raw text goes to _OrignalFrom.
                    _FromAddress = New System.Net.Mail.MailAddress(email, _FromName.Replace("_"c, " "c))
                Next
            Catch ex As Exception
                _OrignalFrom = tempString
            End Try
            Try
                tempString = String.Empty
                regex = New Regex("^To:(.+\n)(\s+.+\n)*", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                Dim strTo As String = String.Empty
                Dim displayName As String = String.Empty
                Dim mailAddress As String = String.Empty
                For Each m In mc
                    ' A To header containing "Undisclosed-Recipient" in any case adds no
                    ' addresses; only the marker is kept in _OrignalTo.
                    If m.Value.IndexOf("Undisclosed-Recipient", StringComparison.CurrentCultureIgnoreCase) < 0 Then
                        ' Collects the text of all To headers, without line feeds, so the catch
                        ' can keep it.
                        tempString = tempString & m.Value.Trim.Trim(vbLf)
                        ' Removing the 3-character "To:" and splitting on commas gives one
                        ' candidate per recipient. Folded lines stay inside the parts and are
                        ' trimmed below.
                        Dim toParts As String() = m.Value.Substring("To:".Length).Split(","c)
                        For i As Integer = 0 To toParts.Length - 1
                            mailAddress = toParts(i).Trim(vbLf).Trim
                            If Not mailAddress = String.Empty Then
                                ' A part like "<addr>" becomes "addr", so it is then treated as a
                                ' bare address rather than as a name with brackets.
                                If mailAddress.IndexOf("<") = 0 Then
                                    mailAddress = mailAddress.TrimStart("<"c)
                                    mailAddress = mailAddress.TrimEnd(">"c)
                                End If

                                If mailAddress.IndexOf("<") > -1 Then
                                    displayName = mailAddress.Substring(0, mailAddress.IndexOf("<"))
                                    displayName = displayName.Trim.Trim(""""c).Trim("'"c).Trim

                                    displayName = Utility.Decode(displayName)
                                    ' The address keeps its angle brackets, from the first "<" to
                                    ' the first ">" inclusive, and is handed to MailAddress in
                                    ' that form.
                                    strTo = mailAddress.Substring(mailAddress.IndexOf("<"), (mailAddress.IndexOf(">") - mailAddress.IndexOf("<") + 1))
                                Else
                                    If mailAddress.IndexOf("@") > -1 Then
                                        displayName = String.Empty
                                        strTo = mailAddress
                                    Else
                                        displayName = mailAddress.Trim.Trim(""""c).Trim("'"c).Trim
                                        displayName = Utility.Decode(displayName)
                                        strTo = String.Empty
                                    End If
                                End If

                                ' Each recipient is added as soon as it is parsed, so recipients
                                ' before a failing part stay in _To.
                                _To.Add(New System.Net.Mail.MailAddress(strTo.Trim, displayName.Trim().Replace("_"c, " "c)))
                            End If
                        Next
                    Else
                        _OrignalTo = "Undisclosed-Recipient"
                    End If
                Next
            Catch ex As Exception
                ' The raw text after "To:" is kept. _To still holds whatever was added before the
                ' failure.
                _OrignalTo = tempString.Substring(3)
            End Try
            Try
                Dim strCC As String = ""
                Dim displayCCName As String = ""
                Dim mailCCAddress As String = ""
                tempString = String.Empty
                regex = New Regex("^Cc:(.+\n)(\s+.+\n)*", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    tempString = tempString & m.Value.Trim.Trim(vbLf)
                    ' Cc is parsed like To, except that there is no undisclosed-recipient check.
                    Dim ccParts As String() = m.Value.Substring("Cc:".Length).Split(","c)
                    For i As Integer = 0 To ccParts.Length - 1
                        mailCCAddress = ccParts(i).Trim(vbLf).Trim
                        If mailCCAddress <> "" Then
                            If mailCCAddress.IndexOf("<") = 0 Then
                                mailCCAddress = mailCCAddress.TrimStart("<"c)
                                mailCCAddress = mailCCAddress.TrimEnd(">"c)
                            End If
                            If mailCCAddress.IndexOf("<") > -1 Then
                                displayCCName = mailCCAddress.Substring(0, mailCCAddress.IndexOf("<")).Trim.Trim(""""c).Trim("'"c)
                                displayCCName = Utility.Decode(displayCCName)
                                strCC = mailCCAddress.Substring(mailCCAddress.IndexOf("<"), (mailCCAddress.IndexOf(">") - mailCCAddress.IndexOf("<") + 1))
                            Else
                                ' For a bare address, the text before "@" is used as the display
                                ' name. For example, "user@host" is added with the name "user".
                                displayCCName = mailCCAddress.Substring(0, mailCCAddress.IndexOf("@"))
                                strCC = mailCCAddress
                            End If
                            _Cc.Add(New MailAddress(strCC.Trim, displayCCName.Trim.Replace("_"c, " "c)))
                        End If
                    Next
                Next
            Catch ex As Exception
                ' The 3-character "Cc:" prefix of the collected raw text is removed before it is
                ' stored.
                _OrignalCC = tempString.Substring(3)
            End Try
            Try
                Dim strDNT As String = ""
                Dim displayDNTName As String = ""
                Dim mailDNTAddress As String = ""
                tempString = String.Empty
                regex = New Regex("^Disposition-Notification-To:(.+\n)(\s+.+\n)*", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                If mc.Count > 0 Then
                    ' The collection is created only when the header exists, so
                    ' DispositionNotificationTo remains Nothing for messages without it.
                    DispositionNotificationTo = New MailAddressCollection
                End If
                For Each m In mc
                    tempString = tempString & m.Value.Trim.Trim(vbLf)
                    ' Each part is parsed the same way as a Cc entry: either "name <addr>", or a
                    ' bare address whose local part becomes the name.
                    Dim dntParts As String() = m.Value.Substring("Disposition-Notification-To:".Length).Split(","c)
                    For i As Integer = 0 To dntParts.Length - 1
                        mailDNTAddress = dntParts(i).Trim(vbLf).Trim
                        If mailDNTAddress <> "" Then
                            If mailDNTAddress.IndexOf("<") = 0 Then
                                mailDNTAddress = mailDNTAddress.TrimStart("<"c)
                                mailDNTAddress = mailDNTAddress.TrimEnd(">"c)
                            End If
                            If mailDNTAddress.IndexOf("<") > -1 Then
                                displayDNTName = mailDNTAddress.Substring(0, mailDNTAddress.IndexOf("<")).Trim.Trim(""""c).Trim("'"c)
                                displayDNTName = Utility.Decode(displayDNTName)
                                strDNT = mailDNTAddress.Substring(mailDNTAddress.IndexOf("<"), (mailDNTAddress.IndexOf(">") - mailDNTAddress.IndexOf("<") + 1))
                            Else
                                displayDNTName = mailDNTAddress.Substring(0, mailDNTAddress.IndexOf("@"))
                                strDNT = mailDNTAddress
                            End If
                            DispositionNotificationTo.Add(New MailAddress(strDNT.Trim, displayDNTName.Trim.Replace("_"c, " "c)))
                        End If
                    Next
                Next
            Catch ex As Exception
                ' The raw text after the header name is kept in OriginDNT instead of reporting an
                ' error.
                OriginDNT = tempString.Substring("Disposition-Notification-To:".Length)
            End Try
            Try
                ' The first group may be empty, because of .* instead of .+, so an ID placed on a
                ' folded next line still matches.
                regex = New Regex("^Message-ID:(.*\n)(\s+.+\n)*", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    ' Group 1 is the text on the header line. Group 2 is a repeated group, so it
                    ' holds only the last continuation line. The first non-empty one is taken, and
                    ' its angle brackets are removed.
                    For i As Integer = 1 To m.Groups.Count - 1
                        If m.Groups(i).Value.Trim(ControlChars.Lf).Trim <> "" Then
                            _MessageID = m.Groups(i).Value.Trim(ControlChars.Lf).Trim.Trim("<"c).Trim(">"c)
                            Exit For
                        End If
                    Next
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("Message-ID", ex.Message)
            End Try

            Try
                ' Only the header line itself is read; folded continuation lines are ignored. Each
                ' match overwrites, so the last Reply-To wins.
                regex = New Regex("^Reply-To:(.+\n)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    ReplyTo = m.Groups(1).Value.Trim(ControlChars.Lf).Trim.Trim("<"c).Trim(">"c)
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("Reply-To", ex.Message)
            End Try
            Try
                regex = New Regex("^In-Reply-To:(.+\n)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    ' Like Reply-To, only the header line is read; the last match wins and the
                    ' brackets are stripped.
                    _InReplyTo = m.Groups(1).Value.Trim(ControlChars.Lf).Trim.Trim("<"c).Trim(">"c)
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("In-Reply-To", ex.Message)
            End Try
            Try
                tempString = String.Empty
                regex = New Regex("^References:(.+\n)(\s+.+\n)*", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    ' Collects the raw text of all References headers so the catch can keep it in
                    ' _OrignalReference.
                    tempString = tempString & m.Value.Substring("References:".Length)
                    Dim sReference As String() = m.Value.Substring("References:".Length).Split(","c)
                    For i As Integer = 0 To sReference.Length - 1
                        ' Each comma-separated piece is split again on line feeds, so IDs on
                        ' separate folded lines become separate entries.
                        Dim strReference As String() = sReference(i).Trim(ControlChars.Lf).Trim.Split(ControlChars.Lf)
                        For j As Integer = 0 To strReference.Length - 1
                            If Not strReference(j).Trim = String.Empty Then
                                If _References Is Nothing Then
                                    ' The array grows by one element per non-empty token. The
                                    ' first token creates a 1-element array, and later ones extend
                                    ' it by Length, so the new slot is always at Length - 1.
                                    ReDim Preserve _References(0)
                                Else
                                    ReDim Preserve _References(_References.Length)
                                End If
                                ' Angle brackets and quotes at both ends of the token are removed
                                ' before it is stored.
                                _References(_References.Length - 1) = strReference(j).Trim(ControlChars.Lf).Trim.Trim("<"c).Trim(">"c).Trim(""""c)
                            End If

                        Next

                    Next
                Next
            Catch ex As Exception
                _OrignalReference = tempString
            End Try
            Try
                tempString = String.Empty
                ' Uses .* so an empty Subject line still matches, with folded lines captured after
                ' it.
                regex = New Regex("^Subject:(.*\n)(\s+.+\n)*", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                _Subject = String.Empty
                Dim subjectString As String = String.Empty
                For Each m In mc
                    subjectString = m.Value.Trim(ControlChars.Lf).Trim
                    ' 8 is the length of "Subject:". This undecoded remainder becomes _Subject if
                    ' decoding throws.
                    tempString = subjectString.Substring(8)
                    ' Recomputes the same offset with a case-insensitive search, so everything
                    ' after "Subject:", including folded lines, is passed to Utility.Decode.
                    subjectString = subjectString.Substring(subjectString.IndexOf("Subject:", StringComparison.CurrentCultureIgnoreCase) + "Subject:".Length, subjectString.Length - (subjectString.IndexOf("Subject:", StringComparison.CurrentCultureIgnoreCase) + "Subject:".Length))
                    ' The last Subject match is kept.
                    _Subject = Utility.Decode(subjectString)
                Next
            Catch ex As Exception
                ' On failure the subject falls back to the raw text, so Subject is never left
                ' holding a partly decoded value.
                _Subject = tempString
            End Try

            Try
                ' Single-line value; when there are several headers, the last match wins.
                regex = New Regex("^Mime-Version:(.+\n)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    _MIMEVersion = m.Groups(1).Value.Trim(ControlChars.Lf).Trim
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("Mime-Version", ex.Message)
            End Try

            Try
                regex = New Regex("^Content-Type:(.+\n)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    _ContentType = m.Value.Trim(ControlChars.Lf).Trim
                    ' The search for ";" starts after the header name, so only the media type
                    ' before the parameters is kept. For example, "Content-Type: multipart/mixed;
                    ' boundary=…" gives "multipart/mixed".
                    pos = _ContentType.IndexOf(";", "Content-Type:".Length)
                    If pos = -1 Then
                        ' Without parameters, the whole remainder of the line is used.
                        pos = _ContentType.Length
                    End If
                    tempString = _ContentType.Substring("Content-Type:".Length, pos - "Content-Type:".Length)
                    _ContentType = tempString.Trim()
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("Content-Type", ex.Message)
            End Try
            Try
                ' Not anchored to a line start, so it finds "boundary=" anywhere, including on a
                ' folded Content-Type line. The value runs to the end of that line.
                regex = New Regex("boundary=(.+\n)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    _BoundaryLevel1 = m.Groups(1).Value.Trim(ControlChars.Lf).Trim
                    ' The line is cut at the first ";" only when a quote is directly followed by
                    ' ";". For `"abc"; x=y` this gives `"abc"`.
                    If _BoundaryLevel1.IndexOf(""";") > -1 Then
                        _BoundaryLevel1 = _BoundaryLevel1.Substring(0, _BoundaryLevel1.IndexOf(";"))
                    End If

                    If _BoundaryLevel1.StartsWith("""") Then
                        ' Takes the text between the first character and the last quote. For
                        ' `"abc"` the result is `abc`.
                        _BoundaryLevel1 = _BoundaryLevel1.Substring(1, _BoundaryLevel1.LastIndexOf("""") - 1)
                    End If
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("boundary in head", ex.Message)
            End Try
            Try
                ' report-type is extracted exactly as boundary is: the rest of the line, cut at
                ' `";`, with the quotes removed.
                regex = New Regex("report-type=(.+\n)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    ReportType = m.Groups(1).Value.Trim(ControlChars.Lf).Trim
                    If ReportType.IndexOf(""";") > -1 Then
                        ReportType = ReportType.Substring(0, ReportType.IndexOf(";"))
                    End If

                    If ReportType.StartsWith("""") Then
                        ReportType = ReportType.Substring(1, ReportType.LastIndexOf("""") - 1)
                    End If
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("ReportType", ex.Message)
            End Try
            Try
                ' Single-line value; the last match is kept.
                regex = New Regex("^Content-Transfer-Encoding:(.+\n)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    _TransferEncoding = m.Groups(1).Value.Trim(ControlChars.Lf).Trim
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("Content-Transfer-Encoding in head", ex.Message)
            End Try

            Try
                ' These patterns need whitespace after the colon. Group 1 is a repeated group, so
                ' for X-Originating-IP and X-Priority only the final line of a folded value is
                ' kept.
                regex = New Regex("^X-Originating-IP:(\s+.+\n)+", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    _XOriginatingIP = m.Groups(1).Value.Trim(ControlChars.Lf).Trim
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("X-Originating-IP", ex.Message)
            End Try
            Try
                regex = New Regex("^X-Priority:(\s+.+\n)+", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    _XPriority = m.Groups(1).Value.Trim(ControlChars.Lf).Trim
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("X-Priority", ex.Message)
            End Try
            Try
                regex = New Regex("^X-Mailer:(\s+.+\n)+", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    ' Group 0 is the whole match, so removing the header name keeps every folded
                    ' line of the value. The X-CM-* and Return-Path sections below do the same.
                    _XMailer = m.Groups(0).Value.Substring("X-Mailer:".Length).Trim(ControlChars.Lf).Trim
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("X-Mailer", ex.Message)
            End Try
            Try
                regex = New Regex("^X-CM-CTRLDATA:(\s+.+\n)+", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    _XCMCTRLDATA = m.Groups(0).Value.Substring("X-CM-CTRLDATA:".Length).Trim(ControlChars.Lf).Trim
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("X-CM-CTRLDATA", ex.Message)
            End Try
            Try
                ' Unlike its neighbours, this pattern needs no whitespace after the colon and
                ' reads only one line.
                regex = New Regex("^X-CM-TRANSID:(.+\n)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    _XCMTRANSID = m.Groups(0).Value.Substring("X-CM-TRANSID:".Length).Trim(ControlChars.Lf).Trim
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("X-CM-TRANSID", ex.Message)
            End Try
            Try
                regex = New Regex("^X-CM-SenderInfo:(\s+.+\n)+", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    _XCMSenderInfo = m.Groups(0).Value.Substring("X-CM-SenderInfo:".Length).Trim(ControlChars.Lf).Trim
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("X-CM-SenderInfo", ex.Message)
            End Try
            Try
                regex = New Regex("^X-Coremail-Antispam:(\s+.+\n)+", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    _XCoremailAntispam = m.Groups(0).Value.Substring("X-Coremail-Antispam:".Length).Trim(ControlChars.Lf).Trim
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("X-Coremail-Antispam", ex.Message)
            End Try
            Try
                regex = New Regex("^Return-Path:(\s+.+\n)+", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    _ReturnPath = m.Groups(0).Value.Substring("Return-Path:".Length).Trim(ControlChars.Lf).Trim
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("Return-Path", ex.Message)
            End Try
            Try
                ' With Multiline, $ matches before each "\n", so only the header line itself is
                ' taken.
                regex = New Regex("^X-OriginalArrivalTime:\s+.+$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

                mc = regex.Matches(tempStrHead)
                For Each m In mc
                    _XOriginalArrivalTime = m.Groups(0).Value.Substring("X-OriginalArrivalTime:".Length).Trim(ControlChars.Lf).Trim
                Next
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("X-OriginalArrivalTime", ex.Message)
            End Try

            Try
                ' Four name= patterns are tried in order, and the first one that matches wins.
                ' They cover: a value ended by ";" on one line; a value folded over indented lines
                ' and ended by ";"; a one-line value whose next line is not indented; and a folded
                ' value without a closing ";".
                Dim regex1 As New Regex("name=([^;\n]+?);", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                Dim regex2 As New Regex("name=([^;\n]*?)$(\r?\n?^[\x20\x09]+([^;]+?)$)*(\r?\n^[\x20\x09]+([^;\n]+?);)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                Dim regex3 As New Regex("name=([^;\n]+?)\n(?![\x20\x09])", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                Dim regex4 As New Regex("name=([^;\n]*?)$(\r?\n^[\x20\x09]+([^;]+?)$)+", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                m = regex1.Match(tempStrHead)
                If m.Value.Trim <> "" Then
                    tempString = m.Groups(1).Value
                    tempString = tempString.Trim(";"c).Trim(""""c)
                    _Name = Utility.Decode(tempString).Trim
                Else
                    m = regex2.Match(tempStrHead)
                    If m.Value.Trim <> "" Then
                        ' Joins the text on the name= line, group 2 and the closing line in group
                        ' 4. Group 2 keeps only its last repetition, and groups 2 and 4 carry
                        ' their line break and indentation. The trailing ";" and quotes are
                        ' trimmed before decoding.
                        tempString = m.Groups(1).Value & m.Groups(2).Value & m.Groups(4).Value
                        tempString = tempString.Trim(";"c).Trim(""""c)
                        _Name = Utility.Decode(tempString).Trim
                    Else
                        m = regex3.Match(tempStrHead)
                        If Not m.Value = "" Then
                            tempString = m.Groups(1).Value
                            tempString = tempString.Trim(";"c).Trim(""""c)
                            _Name = Utility.Decode(tempString).Trim
                        Else

                            m = regex4.Match(tempStrHead)
                            If Not m.Value = "" Then
                                tempString = m.Groups(1).Value
                                ' Here every captured continuation line is used: each is trimmed
                                ' and joined with a single space after the first-line text.
                                For n = 0 To m.Groups(2).Captures.Count - 1
                                    tempString = tempString & " " & m.Groups(2).Captures(n).Value.Trim
                                Next
                                tempString = tempString.Trim(";"c).Trim(""""c)
                                _Name = Utility.Decode(tempString).Trim
                            End If
                        End If
                    End If
                End If
                ' Anything left after a ";" in the decoded name is dropped, along with the
                ' surrounding quotes.
                Dim pos4 As Integer = _Name.IndexOf(";")
                If pos4 > -1 Then
                    _Name = _Name.Substring(0, pos4).Trim.Trim(";"c).Trim(""""c)
                End If

                ' Replaces each of \ / : * ? " < > | with "_", so the name can be used as a file
                ' name. For example, "a:b.txt" becomes "a_b.txt".
                Dim reg As New Regex("[\\\/\:\*\?""\<\>\|]", RegexOptions.IgnoreCase)
                _Name = reg.Replace(_Name, "_")
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("name in segment", ex.Message)
            End Try

            Try
                ' Only the first Content-Disposition line is read; the value is the text up to the
                ' first ";" after the header name.
                regex = New Regex("^Content-Disposition:(.+)\n", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                m = regex.Match(tempStrHead)
                pos2 = m.Value.IndexOf("Content-Disposition:", StringComparison.CurrentCultureIgnoreCase)
                If Not pos2 = -1 Then
                    pos3 = m.Value.IndexOf(";", pos2 + "Content-Disposition:".Length)
                    If pos3 = -1 Then
                        pos3 = m.Value.IndexOf("\r", pos2 + "Content-Disposition:".Length)
                    End If
                    If pos3 = -1 Then
                        ' With no ";", the value runs to the end of the matched text, and the
                        ' trailing line feed is then trimmed away.
                        pos3 = m.Value.Length
                    End If
                    tempString = m.Value.Substring(pos2 + "Content-Disposition:".Length, pos3 - (pos2 + "Content-Disposition:".Length))
                    ' For "Content-Disposition: attachment; filename=…" this gives "attachment".
                    _ContentDisposition = tempString.Trim()
                End If
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("Content-Disposition in segment", ex.Message)
            End Try

            Try
                ' filename= uses the same four-pattern order as name=, and its result is joined,
                ' decoded, cut at ";" and made safe for file names in the same way.
                Dim regex1 As New Regex("filename=([^;\n]+?);", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                Dim regex2 As New Regex("filename=([^;\n]*?)$(\r?\n?^[\x20\x09]+([^;]+?)$)*(\r?\n^[\x20\x09]+([^;\n]+?);)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                Dim regex3 As New Regex("filename=([^;\n]+?)\n(?![\x20\x09])", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                Dim regex4 As New Regex("filename=([^;\n]*?)$(\r?\n^[\x20\x09]+([^;]+?)$)+", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                m = regex1.Match(tempStrHead)
                If m.Value.Trim <> "" Then
                    tempString = m.Groups(1).Value
                    tempString = tempString.Trim(";"c).Trim(""""c)
                    _FileName = Utility.Decode(tempString).Trim
                Else
                    m = regex2.Match(tempStrHead)
                    If m.Value.Trim <> "" Then
                        tempString = m.Groups(1).Value & m.Groups(2).Value & m.Groups(4).Value
                        tempString = tempString.Trim(";"c).Trim(""""c)
                        _FileName = Utility.Decode(tempString).Trim
                    Else
                        m = regex3.Match(tempStrHead)
                        If Not m.Value = "" Then
                            tempString = m.Groups(1).Value
                            tempString = tempString.Trim(";"c).Trim(""""c)
                            _FileName = Utility.Decode(tempString).Trim
                        Else
                            m = regex4.Match(tempStrHead)
                            If Not m.Value = "" Then
                                tempString = m.Groups(1).Value
                                For n = 0 To m.Groups(2).Captures.Count - 1
                                    tempString = tempString & " " & m.Groups(2).Captures(n).Value.Trim
                                Next
                                tempString = tempString.Trim(";"c).Trim(""""c)
                                _FileName = Utility.Decode(tempString).Trim
                            End If
                        End If
                    End If
                End If
                Dim pos4 As Integer = _FileName.IndexOf(";")
                If pos4 > -1 Then
                    _FileName = _FileName.Substring(0, pos4).Trim.Trim(";"c).Trim(""""c)
                End If
                ' Replaces the same characters as for Name, so FileName can be used directly as a
                ' file name.
                Dim reg As New Regex("[\\\/\:\*\?""\<\>\|]", RegexOptions.IgnoreCase)
                _FileName = reg.Replace(_FileName, "_")
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("filename in segment", ex.Message)
            End Try

        Catch ex As Exception
            ' Only exceptions raised outside the per-header Try blocks reach this point, and they
            ' are passed on to the caller.
            Throw ex
        End Try

    End Sub

End Class
