Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Text

''' <summary>
''' Sends one message over ESMTP: the text and HTML bodies, inline resources and attachments go
''' out as one MIME message (multipart/mixed holding multipart/related holding
''' multipart/alternative), every part in UTF-8 and base64.
''' </summary>
Public Class ESMTP
    Private _blnUseSSL As Boolean = False
    Private _strESMTPServer As String
    ''' <summary>
    ''' 25 is the standard SMTP port; the SSL flag does not change it.
    ''' </summary>
    Private _intPort As Integer = 25
    Private _strMailServerUserName As String
    Private _strMailServerPassWord As String
    Private _strFromName As String = String.Empty
    Private _strFromAddress As String = String.Empty
    Private _strToName As String = String.Empty
    Private _strToAddress As String = String.Empty
    Private _strCC As String = String.Empty
    Private _strBCC As String = String.Empty
    Private _strSubject As String = String.Empty
    Private _strBodyFileName As String = String.Empty
    Private _strHtmlFileName As String = String.Empty
    Private _strMailMessageID As String = String.Empty
    Private _blnMDNRequestOn As Boolean = False
    Private _strBody As String = String.Empty
    Private _strHTMLBody As String = String.Empty
    ' Each item is {filePath, fileName}, or {filePath, fileName, contentID} for an inline
    ' resource.
    Private _lstAttachments As New List(Of String())
    Private _lstInlineReses As New List(Of String())

    Public Property ESMTPServer() As String
        Get
            Return _strESMTPServer
        End Get
        Set(ByVal Value As String)
            _strESMTPServer = Value
        End Set
    End Property
    Public Property Port() As Integer
        Get
            Return _intPort
        End Get
        Set(ByVal Value As Integer)
            _intPort = Value
        End Set
    End Property
    Public Property MailServerUserName() As String
        Get
            Return _strMailServerUserName
        End Get
        Set(ByVal Value As String)
            _strMailServerUserName = Value
        End Set
    End Property
    Public Property MailServerPassWord() As String
        Get
            Return _strMailServerPassWord
        End Get
        Set(ByVal Value As String)
            _strMailServerPassWord = Value
        End Set
    End Property
    Public Property FromName() As String
        Get
            Return _strFromName
        End Get
        Set(ByVal Value As String)
            _strFromName = Value
        End Set
    End Property
    Public Property FromAddress() As String
        Get
            Return _strFromAddress
        End Get
        Set(ByVal Value As String)
            _strFromAddress = Value
        End Set
    End Property
    ''' <summary>
    ''' Names separated by ';' or ',', paired by position with the addresses in ToAddress.
    ''' </summary>
    Public Property ToName() As String
        Get
            Return _strToName
        End Get
        Set(ByVal Value As String)
            _strToName = Value
        End Set
    End Property
    ''' <summary>
    ''' Addresses separated by ';' or ','; empty entries are skipped. CC and BCC take the same form.
    ''' </summary>
    Public Property ToAddress() As String
        Get
            Return _strToAddress
        End Get
        Set(ByVal Value As String)
            _strToAddress = Value
        End Set
    End Property
    Public Property CC() As String
        Get
            Return _strCC
        End Get
        Set(ByVal Value As String)
            _strCC = Value
        End Set
    End Property
    ''' <summary>
    ''' Only given to the server as recipients; no Bcc header is written.
    ''' </summary>
    Public Property BCC() As String
        Get
            Return _strBCC
        End Get
        Set(ByVal Value As String)
            _strBCC = Value
        End Set
    End Property
    Public Property Subject() As String
        Get
            Return _strSubject
        End Get
        Set(ByVal Value As String)
            _strSubject = Value
        End Set
    End Property
    Public Property BodyFileName() As String
        Get
            Return _strBodyFileName
        End Get
        Set(ByVal Value As String)
            _strBodyFileName = Value
        End Set
    End Property
    Public Property HtmlFileName() As String
        Get
            Return _strHtmlFileName
        End Get
        Set(ByVal Value As String)
            _strHtmlFileName = Value
        End Set
    End Property
    Public Property MailMessageID() As String
        Get
            Return _strMailMessageID
        End Get
        Set(ByVal Value As String)
            _strMailMessageID = Value
        End Set
    End Property
    ''' <summary>
    ''' Asks for a read receipt to FromAddress through Disposition-Notification-To.
    ''' </summary>
    Public Property MDNRequestOn() As Boolean
        Get
            Return _blnMDNRequestOn
        End Get
        Set(ByVal Value As Boolean)
            _blnMDNRequestOn = Value
        End Set
    End Property
    Public Property Body() As String
        Get
            Return _strBody
        End Get
        Set(ByVal Value As String)
            _strBody = Value
        End Set
    End Property
    Public Property HTMLBody() As String
        Get
            Return _strHTMLBody
        End Get
        Set(ByVal Value As String)
            _strHTMLBody = Value
        End Set
    End Property

    ''' <summary>
    ''' Server, port, credentials and the message still have to be set before Send.
    ''' </summary>
    Public Sub New(ByVal blnUseSSL As Boolean)
        _blnUseSSL = blnUseSSL
    End Sub

    ''' <summary>
    ''' The file is read at Send; fileName is the name shown in the mail.
    ''' </summary>
    Public Sub AddAttachmentList(ByVal filePath As String, ByVal fileName As String)
        _lstAttachments.Add(New String() {filePath, fileName})
    End Sub

    ''' <summary>
    ''' The HTML body refers to the resource as "cid:" &amp; contentID.
    ''' </summary>
    Public Sub AddInlineResList(ByVal filePath As String, ByVal fileName As String, ByVal contentID As String)
        _lstInlineReses.Add(New String() {filePath, fileName, contentID})
    End Sub

    Public Sub Send()
        Dim ns As Stream = Nothing
        Try
            ' Build the message first, so a missing file fails before anything is sent.
            Dim strMessage As String = BuildMessage()
            ns = Utility.CreateNetworkStream(_strESMTPServer, _intPort)
            If _blnUseSSL Then
                ' TLS starts at once on connect. The default check, like POP3's, refuses a
                ' certificate with any policy error, and the host name must match it.
                ns = New SslStream(ns, False)
                CType(ns, SslStream).AuthenticateAsClient(_strESMTPServer)
            End If
            CheckReply(ns, "connect", "220")
            SendCommand(ns, "EHLO " & Dns.GetHostName(), "250")
            If Not String.IsNullOrEmpty(_strMailServerUserName) Then
                SendCommand(ns, "AUTH LOGIN", "334")
                ' The credentials are named as AUTH LOGIN in any error, never by their text.
                SendCommand(ns, Convert.ToBase64String(Encoding.UTF8.GetBytes(_strMailServerUserName)), "334", "AUTH LOGIN")
                SendCommand(ns, Convert.ToBase64String(Encoding.UTF8.GetBytes(_strMailServerPassWord)), "235", "AUTH LOGIN")
            End If
            SendCommand(ns, "MAIL FROM:<" & _strFromAddress & ">", "250")
            For Each strAddress As String In SplitList(_strToAddress & ";" & _strCC & ";" & _strBCC)
                If strAddress.Trim <> "" Then
                    ' 250 or 251 (forwarded) accept the recipient.
                    SendCommand(ns, "RCPT TO:<" & strAddress.Trim & ">", "25")
                End If
            Next
            SendCommand(ns, "DATA", "354")
            ' Every line of the message is ASCII: base64 or encoded words, none starting with ".".
            Dim byteMessage() As Byte = Encoding.ASCII.GetBytes(strMessage)
            ns.Write(byteMessage, 0, byteMessage.Length)
            SendCommand(ns, ".", "250")
            SendCommand(ns, "QUIT", "221")
        Finally
            If ns IsNot Nothing Then
                ns.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends one command line and checks that the reply starts with successCode; strName stands
    ''' for the command in the error.
    ''' </summary>
    Private Sub SendCommand(ByVal nwstream As Stream, ByVal strCmd As String, ByVal successCode As String, Optional ByVal strName As String = Nothing)
        Utility.WriteLineToStream(nwstream, strCmd)
        CheckReply(nwstream, If(strName, strCmd), successCode)
    End Sub

    ''' <summary>
    ''' Reads a whole reply: "250-a" CRLF "250 b" spans lines, and the line whose fourth character
    ''' is not "-" ends it.
    ''' </summary>
    Private Sub CheckReply(ByVal nwstream As Stream, ByVal strName As String, ByVal successCode As String)
        Dim strLine As String = Utility.ReadLineFromStream(nwstream)
        Dim strReply As String = strLine
        While strLine.Length > 3 AndAlso strLine(3) = "-"c
            strLine = Utility.ReadLineFromStream(nwstream)
            strReply &= " " & strLine
        End While
        If Not strReply.StartsWith(successCode) Then
            Throw New SMTPException(strName & " 命令异常," & strReply)
        End If
    End Sub

    Private Shared Function SplitList(ByVal strList As String) As String()
        Return strList.Split(New Char() {";"c, ","c})
    End Function

    ''' <summary>
    ''' An RFC 2047 encoded word in UTF-8: "中" gives "=?UTF-8?B?5Lit?=". Empty text stays empty.
    ''' </summary>
    Private Shared Function EncodeWord(ByVal strText As String) As String
        If String.IsNullOrEmpty(strText) Then
            Return String.Empty
        End If
        Return "=?UTF-8?B?" & Convert.ToBase64String(Encoding.UTF8.GetBytes(strText)) & "?="
    End Function

    ''' <summary>
    ''' "name" &lt;address&gt;, the name as an encoded word; just &lt;address&gt; without a name.
    ''' </summary>
    Private Shared Function NamedAddress(ByVal strName As String, ByVal strAddress As String) As String
        Return If(strName = "", "", """" & EncodeWord(strName) & """ ") & "<" & strAddress & ">"
    End Function

    ''' <summary>
    ''' The header value for a list of addresses, each with the name at its position in strNames;
    ''' empty entries are skipped.
    ''' </summary>
    Private Shared Function AddressList(ByVal strNames As String, ByVal strAddresses As String) As String
        Dim arrNames As String() = SplitList(strNames)
        Dim arrAddresses As String() = SplitList(strAddresses)
        Dim lstAddresses As New List(Of String)
        For i As Integer = 0 To arrAddresses.Length - 1
            If arrAddresses(i).Trim <> "" Then
                lstAddresses.Add(NamedAddress(If(i < arrNames.Length, arrNames(i).Trim, ""), arrAddresses(i).Trim))
            End If
        Next
        Return String.Join(", ", lstAddresses)
    End Function

    Private Shared Function NewBoundary() As String
        Return "----=_Part_" & Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>
    ''' One MIME part: its headers, a blank line and the content in base64 lines of 76 characters.
    ''' </summary>
    Private Shared Sub AppendPart(ByVal sb As StringBuilder, ByVal strBoundary As String, ByVal strHeaders As String, ByVal bytes() As Byte)
        sb.Append("--" & strBoundary & vbCrLf & strHeaders & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf)
        sb.Append(Convert.ToBase64String(bytes, Base64FormattingOptions.InsertLineBreaks) & vbCrLf)
    End Sub

    ''' <summary>
    ''' A file's part headers: its type from the file name, and the name as an encoded word when it
    ''' is not ASCII.
    ''' </summary>
    Private Shared Function FileHeaders(ByVal strFileName As String, ByVal strDisposition As String) As String
        Dim strName As String = strFileName
        If Encoding.UTF8.GetByteCount(strFileName) <> strFileName.Length Then
            strName = EncodeWord(strFileName)
        End If
        Return "Content-Type: " & System.Web.MimeMapping.GetMimeMapping(strFileName) & "; name=""" & strName & """" & vbCrLf &
               "Content-Disposition: " & strDisposition & "; filename=""" & strName & """" & vbCrLf
    End Function

    Private Function BuildMessage() As String
        Dim sb As New StringBuilder()
        Dim strMixed As String = NewBoundary()
        Dim strRelated As String = NewBoundary()
        Dim strAlternative As String = NewBoundary()

        sb.Append("Date: " & DateTime.UtcNow.ToString("r") & vbCrLf)
        sb.Append("From: " & NamedAddress(_strFromName, _strFromAddress) & vbCrLf)
        sb.Append("To: " & AddressList(_strToName, _strToAddress) & vbCrLf)
        Dim strCC As String = AddressList("", _strCC)
        If strCC <> "" Then
            sb.Append("Cc: " & strCC & vbCrLf)
        End If
        sb.Append("Subject: " & EncodeWord(_strSubject) & vbCrLf)
        If Not String.IsNullOrEmpty(_strMailMessageID) Then
            sb.Append("Message-ID: <" & _strMailMessageID & ">" & vbCrLf)
        End If
        sb.Append("MIME-Version: 1.0" & vbCrLf)
        If _blnMDNRequestOn Then
            sb.Append("Disposition-Notification-To: <" & _strFromAddress & ">" & vbCrLf)
        End If
        sb.Append("Content-Type: multipart/mixed; boundary=""" & strMixed & """" & vbCrLf & vbCrLf)

        sb.Append("--" & strMixed & vbCrLf & "Content-Type: multipart/related; boundary=""" & strRelated & """" & vbCrLf & vbCrLf)
        sb.Append("--" & strRelated & vbCrLf & "Content-Type: multipart/alternative; boundary=""" & strAlternative & """" & vbCrLf & vbCrLf)
        AppendPart(sb, strAlternative, "Content-Type: text/plain; charset=""utf-8""" & vbCrLf, Encoding.UTF8.GetBytes(_strBody))
        AppendPart(sb, strAlternative, "Content-Type: text/html; charset=""utf-8""" & vbCrLf, Encoding.UTF8.GetBytes(_strHTMLBody))
        sb.Append("--" & strAlternative & "--" & vbCrLf)
        For Each item As String() In _lstInlineReses
            AppendPart(sb, strRelated, FileHeaders(item(1), "inline") & "Content-ID: <" & item(2) & ">" & vbCrLf, File.ReadAllBytes(item(0)))
        Next
        sb.Append("--" & strRelated & "--" & vbCrLf)
        For Each item As String() In _lstAttachments
            AppendPart(sb, strMixed, FileHeaders(item(1), "attachment"), File.ReadAllBytes(item(0)))
        Next
        sb.Append("--" & strMixed & "--" & vbCrLf)
        Return sb.ToString()
    End Function

End Class
