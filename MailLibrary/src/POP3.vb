' Implements a synchronous POP3 client over one stream held in ns. Connect opens the TCP stream,
' optionally wraps it in SslStream, and logs in with USER and PASS; the mailbox methods then each
' send one command and parse the reply lines. Messages are addressed by unique ID: GetMessageIndex
' builds a UIDL map from ID to message number, and GetNewMessage uses it with LIST and RETR to
' fetch raw bytes while raising RecivingEmail for progress. Calls belong between Connect and
' Disconnect and all share ns, so interleaved calls from two threads would mix their replies.
' Every read and write checks a per-instance and a class-wide stop flag, so Halt or HaltAll aborts
' a session at its next protocol step.
Imports System.IO
Imports System.Net.Mail
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Threading

Public Class POP3
    Private _IsConnected As Boolean = False
    Private _blnUseSSL As Boolean = False
    Private _strPOP3Server As String
    ''' <summary>
    ''' Defaults to the standard POP3 port; the SSL-only constructor keeps 110, so set POP3Port when
    ''' the server expects TLS on another port.
    ''' </summary>
    Private _intPOP3Port As Integer = 110
    Private _strMailServerUserName As String
    Private _strMailServerPassWord As String
    Private _strCrtPath As String = String.Empty
    ''' <summary>
    ''' Expected size in bytes of the message being fetched; GetNewMessage takes it from LIST, and
    ''' it is passed as the total in RecivingEmail.
    ''' </summary>
    Private _MsgSize As Integer = 0
    Private _ReadMsgSize As Integer = 0
    Private _intReceiveCount As Integer = 0
    ''' <summary>
    ''' Fixed at construction; Connect reads it to decide whether to wrap the stream in SslStream.
    ''' </summary>
    Public ReadOnly Property UseSSL() As Boolean
        Get
            Return _blnUseSSL
        End Get
    End Property

    Public Property POP3Server() As String
        Get
            Return _strPOP3Server
        End Get
        Set(ByVal Value As String)
            _strPOP3Server = Value
        End Set
    End Property
    Public Property POP3Port() As Integer
        Get
            Return _intPOP3Port
        End Get
        Set(ByVal Value As Integer)
            _intPOP3Port = Value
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
    Public Property CrtPath() As String
        Get
            Return _strCrtPath
        End Get
        Set(ByVal Value As String)
            _strCrtPath = Value
        End Set
    End Property
    Public Property MsgSize() As Integer
        Get
            Return _MsgSize
        End Get
        Set(ByVal Value As Integer)
            _MsgSize = Value
        End Set
    End Property
    Public Property ReadMsgSize() As Integer
        Get
            Return _ReadMsgSize
        End Get
        Set(ByVal Value As Integer)
            _ReadMsgSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Leaves server, port and credentials to be set through the properties before Connect is
    ''' called.
    ''' </summary>
    Public Sub New(ByVal blnUseSSL As Boolean)

        _blnUseSSL = blnUseSSL
    End Sub
    Public Sub New(ByVal Server As String, ByVal _Port As Integer, ByVal _User As String, ByVal _Pwd As String, ByVal blnUseSSL As Boolean)
        _strPOP3Server = Server
        _intPOP3Port = _Port
        _strMailServerUserName = _User
        _strMailServerPassWord = _Pwd
        _blnUseSSL = blnUseSSL
    End Sub
    ''' <summary>
    ''' Sets the shared stop flag, so every instance throws MandatoryStopIOException at its next
    ''' stream read or write until StartAll clears it.
    ''' </summary>
    Public Shared Sub HaltAll()
        HaltAllPop()
    End Sub
    Public Shared Sub StartAll()
        StartAllPop()
    End Sub

    ''' <summary>
    ''' Affects only this instance; IsPopStoped still reports true while the class-wide flag is set.
    ''' </summary>
    Public Sub Halt()
        HaltPOP()
    End Sub

    Private Sub Start()
        StartPOP()
    End Sub
    ''' <summary>
    ''' Invoked by Connect once the transport, and the TLS handshake if used, is ready, but before
    ''' the server greeting is read.
    ''' </summary>
    Public onConnected As Connected
    ''' <summary>
    ''' Accepts the certificate only when SslStream reports no policy errors; returning False makes
    ''' AuthenticateAsClient throw, so Connect fails.
    ''' </summary>
    Private Function ValidateServerCertificate( _
   ByVal sender As Object, _
   ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, _
   ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, _
   ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean

        If sslPolicyErrors = System.Net.Security.SslPolicyErrors.None Then
            Return True
        Else
            ' Do not allow this client to communicate with unauthenticated servers. 
            Return False
        End If
    End Function
    ''' <summary>
    ''' A round trip that checks host, port, TLS and credentials by logging in and then out; any
    ''' failure propagates from Connect.
    ''' </summary>
    Public Sub Test()
        Try
            Connect()
            Disconnect()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Public Sub Connect()

        Dim strResult As String
        Dim strCmd As String

        Try
            ns = Utility.CreateNetworkStream(_strPOP3Server, _intPOP3Port)
            If _blnUseSSL Then
                ' The server name passed to AuthenticateAsClient is matched against the
                ' certificate, so a host name that differs from the certificate's produces a
                ' policy error.
                ns = New SslStream(ns, False, New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate))

                CType(ns, SslStream).AuthenticateAsClient(_strPOP3Server)
            End If
            If onConnected IsNot Nothing Then onConnected()
            ' read welcome string.
            strResult = ReadLineFromStream(ns)
            ' Send User information to server
            strCmd = "user " & _strMailServerUserName
            WriteLineToStream(ns, strCmd)
            strResult = ReadLineFromStream(ns)
            'Throw exception if error
            If Not Utility.CheckForError(strResult, "+OK") Then
                Throw New POP3Exception(strCmd & " 命令异常," & strResult)
            End If
            ' Send password information to server
            strCmd = "pass " & _strMailServerPassWord
            WriteLineToStream(ns, strCmd)
            strResult = ReadLineFromStream(ns)
            'Throw exception if error
            If Utility.CheckForError(strResult, "-ERR") Then
                Throw New POP3Exception("pass  命令异常," & strResult)
            End If
            ' Set only after the PASS reply is not matched as -ERR; IsConnected checks this flag
            ' before it sends NOOP.
            _IsConnected = True
        Catch ex As ReadNothingIOException
            Throw New Exception("POP3配置错误 主机：" & _strPOP3Server & "，端口：" & _intPOP3Port.ToString())
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Can be called when not connected: sending QUIT is skipped when ns is Nothing, send errors
    ''' are ignored, and the stream is always disposed and cleared.
    ''' </summary>
    Public Sub Disconnect()
        Try
            Dim strCmd As String
            ' Cleared first so IsConnected reports False even if sending QUIT fails.
            _IsConnected = False
            If Not ns Is Nothing Then
                strCmd = "quit"
                WriteLineToStream(ns, strCmd)
            End If
        Catch ex As Exception
        Finally
            If Not ns Is Nothing Then
                ns.Dispose()
            End If
            ns = Nothing

        End Try

    End Sub
    ''' <summary>
    ''' Disconnect first disposes any previous stream, so Connect starts again from a fresh server
    ''' greeting.
    ''' </summary>
    Public Sub ReConnect()
        Try
            Disconnect()
            Connect()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' LIST with a number gets a single-line reply whose last field is the size, e.g. "+OK 2 3480"
    ''' gives 3480; a reply with one field returns 0, and a non-numeric last field makes
    ''' Convert.ToInt32 throw.
    ''' </summary>
    Public Function GetMsgSize(ByVal index As Integer) As Integer
        Dim intSize As Integer = 0
        Dim strCmd As String
        Dim strResult As String
        Dim arrResult As String()
        Try

            strCmd = "list " & index.ToString

            WriteLineToStream(ns, strCmd)

            strResult = ReadLineFromStream(ns)
            arrResult = strResult.Split(" ")
            If Not arrResult Is Nothing AndAlso arrResult.Length > 1 Then
                intSize = Convert.ToInt32(arrResult(arrResult.Length - 1))
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return intSize
    End Function
    ''' <summary>
    ''' Each read of this property does a NOOP round trip; any exception, including a stop request,
    ''' yields False instead of propagating.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Dim blnRet As Boolean = False
            Try
                If _IsConnected AndAlso Not ns Is Nothing Then
                    Dim strCmd As String
                    strCmd = "noop"
                    Dim strResult As String = ""
                    WriteLineToStream(ns, strCmd)
                    strResult = ReadLineFromStream(ns)
                    If Utility.CheckForError(strResult, "+OK") Then
                        blnRet = True
                    End If
                End If
            Catch ex As Exception

            End Try

            Return blnRet
        End Get

    End Property
    ''' <summary>
    ''' STAT answers "+OK count octets", so field 1 is the count, e.g. "+OK 5 12000" gives 5.
    ''' </summary>
    Public Function GetNumberOfMessages() As Integer

        Dim ret As Integer
        Dim strCmd As String
        Dim strResult As String
        Dim arrResult As String()
        Try

            strCmd = "stat"
            WriteLineToStream(ns, strCmd)
            strResult = ReadLineFromStream(ns)
            arrResult = strResult.Split(" ")
            ret = Convert.ToInt32(arrResult(1))
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function
    ' Check is a messageID exist in Server Mail Box
    Public Function IsMessageIDExist(ByVal strMessageID As String) As Boolean
        ' Fetches the full UIDL listing on every call, so the cost grows with the size of the
        ' mailbox.
        Dim blnExist As Boolean = False

        Try
            Dim DicMsgIDs As Dictionary(Of String, String)
            DicMsgIDs = GetMessageIndex()
            blnExist = DicMsgIDs.ContainsKey(strMessageID)
        Catch ex As Exception
            Throw ex
        End Try

        Return blnExist
    End Function
    ''' <summary>
    ''' Looks the ID up in a freshly built UIDL map; an unknown ID throws KeyNotFoundException from
    ''' the dictionary, which is rethrown.
    ''' </summary>
    Public Function GetNewMessage(ByVal strMessageID As String) As Byte()    '获取新消息
        Dim ret As Byte() = New Byte() {}
        Try

            Dim intPOP3Index As Integer
            Dim DicMsgIDs As Dictionary(Of String, String)

            DicMsgIDs = GetMessageIndex()
            intPOP3Index = CInt(DicMsgIDs(strMessageID))
            ' Refreshes the progress total and resets the read counter before RETR, so
            ' RecivingEmail reports against this message.
            _MsgSize = GetMsgSize(intPOP3Index)
            _ReadMsgSize = 0
            ret = GetRawMessage(intPOP3Index, strMessageID)
        Catch ex As ReadNothingIOException
            Throw New NetworkException(POP3Server, POP3Port)
        Catch ex As Exception

            Throw ex
        End Try
        Return ret

    End Function
    '获取服务器上的id序列
    Public Function GetMessageIndex() As Dictionary(Of String, String)
        Dim strCmd As String
        Dim strResult As String
        Dim arrResult As String()
        ' Maps unique ID to message number, e.g. the line "3 abc" stores key "abc" with value "3";
        ' a repeated ID makes Add throw.
        Dim dicMsgIDs As New Dictionary(Of String, String)

        Try
            strCmd = "uidl"
            WriteLineToStream(ns, strCmd)
            Do
                strResult = ReadLineFromStream(ns)
                ' Skips the status line; the loop ends only on the lone "." that terminates a POP3
                ' multi-line reply.
                If strResult.StartsWith("+OK") Then
                    Continue Do
                End If
                If strResult = "." Then
                    Exit Do
                End If

                arrResult = strResult.Split(" ")
                ' Lines with a single field are ignored.
                If arrResult.Length > 1 Then
                    dicMsgIDs.Add(arrResult(1), arrResult(0))
                End If
            Loop

        Catch ex As ReadNothingIOException
            Throw New NetworkException(POP3Server, POP3Port)
        Catch ex As Exception
            Throw ex
        End Try
        Return dicMsgIDs
    End Function
    ''' <summary>
    ''' Walks UIDL like GetMessageIndex but keeps only the IDs, in server order, so repeated IDs are
    ''' kept; a Nothing line is skipped and reading continues.
    ''' </summary>
    Public Function GetMessagesIDs() As List(Of String)
        Dim lstMsgIDs As New List(Of String)
        Dim strCmd As String
        Dim strResult As String
        Dim arrResult As String()

        Try
            strCmd = "uidl"
            WriteLineToStream(ns, strCmd)

            Do
                strResult = ReadLineFromStream(ns)
                If strResult Is Nothing OrElse strResult.StartsWith("+OK") Then
                    Continue Do
                End If
                If strResult = "." Then
                    Exit Do
                End If

                arrResult = strResult.Split(" ")
                If arrResult.Length > 1 Then
                    lstMsgIDs.Add(arrResult(1))
                End If
            Loop
        Catch ex As Exception
            Throw ex
        End Try
        Return lstMsgIDs
    End Function

    ''' <summary>
    ''' FileMode.Create overwrites any existing file; the Finally closes it even if Write throws.
    ''' </summary>
    Public Sub SaveStreamToFile(ByVal mBytes As Byte(), ByVal strFileName As String)

        Dim fs As New FileStream(strFileName, System.IO.FileMode.Create, System.IO.FileAccess.Write)

        Try
            fs.Write(mBytes, 0, mBytes.Length)
        Finally
            fs.Close()
        End Try
    End Sub

    ''' <summary>
    ''' nIndex is zero-based: it becomes the 1-based POP3 number and is checked against STAT first,
    ''' e.g. nIndex 0 sends "uidl 1" and "+OK 1 abc" gives "abc"; past the last message it returns
    ''' an empty string.
    ''' </summary>
    Private Function GetNewMessageID(ByVal nIndex As Integer) As String
        Dim strNewMsgID As String = ""
        Try
            Dim strCmd As String
            Dim strResult As String
            Dim arrResult As String()
            Dim msgCount As Integer
            Dim msgNo As Integer
            msgCount = GetNumberOfMessages()
            msgNo = nIndex + 1
            If msgNo > msgCount Then
                Return strNewMsgID
            End If
            strCmd = "uidl " & msgNo.ToString
            WriteLineToStream(ns, strCmd)
            strResult = ReadLineFromStream(ns)
            arrResult = strResult.Split(" ")
            strNewMsgID = arrResult(2)
        Catch ex As Exception
            Throw ex
        End Try
        Return strNewMsgID
    End Function
    ''' <summary>
    ''' Unlike GetNewMessageID, intIndex is sent as the 1-based number with no count check; field 2
    ''' of "+OK n id" is returned.
    ''' </summary>
    Private Function GetMessagesID(ByVal intIndex As Integer) As String
        Dim strNewMsgID As String = ""
        Try
            Dim strCmd As String
            Dim strResult As String
            Dim arrResult As String()
            strCmd = "uidl " & intIndex.ToString
            WriteLineToStream(ns, strCmd)
            strResult = ReadLineFromStream(ns)
            arrResult = strResult.Split(" ")
            strNewMsgID = arrResult(2).ToString()
        Catch ex As Exception
            Throw ex
        End Try
        Return strNewMsgID
    End Function
    ''' <summary>
    ''' Raised after each chunk with the bytes received so far, the LIST size of the message and an
    ''' empty subject string.
    ''' </summary>
    Public Event RecivingEmail(ByVal intRecived As Integer, ByVal intTotal As Integer, ByVal strSubject As String)

    ''' <summary>
    ''' Get Raw message in byte array
    ''' </summary>
    ''' <param name="MessageNumber">Index of the message (1 = First message) </param>
    ''' <returns>Raw message</returns>
    Private Function GetRawMessage(ByVal MessageNumber As Integer, ByVal strMessageID As String) As Byte()
        Dim retVal As Byte() = New Byte() {}
        Try

            '' http://tahoe.lafs.org/ticket/874, also add the timeout code
            Dim t1 As String = ""
            '' RETR ?
            Dim cmd As String = "retr " & MessageNumber.ToString
            ' RETR replies with a status line, the dot-stuffed message and a terminating
            ' CRLF.CRLF, which the loop below waits for.
            Me.WriteLineToStream(Me.ns, cmd)

            Dim idx As Integer = -1
            Dim pos As Integer = 0
            Dim endPos As Integer = -1
            Dim searchStart As Integer = 0
            Dim tempBytes As [Byte]() = New [Byte]() {}
            Dim bytesLen As Integer = 0

            ' Reads chunks of up to 4096 bytes until the terminator is found.
            While idx = -1
                Dim readAction As New Action(Of Integer, Stream, Integer)(AddressOf ReadBytesStream)
                ' The read runs on a delegate thread so a stalled server can be abandoned; WaitOne
                ' allows 1800000 ms (30 minutes), after which retVal becomes Nothing and is
                ' returned.
                Dim ar As IAsyncResult = readAction.BeginInvoke(30, Me.ns, 4096, Nothing, Nothing)
                If ar.AsyncWaitHandle.WaitOne(1800000) Then
                    ' EndInvoke rethrows here any exception raised in ReadBytesStream, such as
                    ' MandatoryStopIOException.
                    readAction.EndInvoke(ar)
                Else
                    retVal = Nothing
                    Exit While
                End If

                ' ReadBytesStream hands its data back through the bytData field, not through a
                ' return value.
                tempBytes = bytData
                bytesLen = tempBytes.Length
                endPos = retVal.Length '' from this, search .\r\n
                pos = retVal.Length
                ' Grows the buffer by the chunk length, e.g. 4096 existing bytes plus a 4096-byte
                ' chunk gives upper bound 8191.
                ReDim Preserve retVal((retVal.Length - 1) + bytesLen)
                System.Array.Copy(tempBytes, 0, retVal, pos, bytesLen)
                RaiseEvent RecivingEmail(retVal.Length, _MsgSize, t1)
                ' Restarts the search four bytes before the old end, so a terminator split across
                ' two chunks is still found; e.g. after 4096 earlier bytes the search starts at
                ' 4092.
                searchStart = endPos - 4
                If searchStart < 0 Then
                    searchStart = 0
                End If
                idx = Utility.FindIndex(retVal, New Byte() {&HD, &HA, 46, &HD, &HA}, searchStart)
            End While
            '' The output should delete the last '.\r\n'
            If retVal IsNot Nothing Then
                ' An upper bound of Length-6 keeps Length-5 bytes, e.g. 1000 becomes 995, dropping
                ' the five terminator bytes that end the buffer.
                ReDim Preserve retVal(retVal.Length - 6)
                ' Undoes the dot-stuffing of every line, then drops the "+OK" status line.
                ' ISO-8859-1 turns each byte into one character and back, so 8-bit data is kept.
                Dim strRaw As String = Text.Encoding.GetEncoding(28591).GetString(retVal).Replace(vbCrLf & "..", vbCrLf & ".")
                retVal = Text.Encoding.GetEncoding(28591).GetBytes(strRaw.Substring(strRaw.IndexOf(vbLf) + 1))
            End If
        Catch ex As ReadNothingIOException
            Throw New Exception("与服务器的连接出现异常")
        Catch ex As Exception
            Throw ex
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' DELE only marks the message; a POP3 server removes marked messages when the session ends
    ''' with QUIT.
    ''' </summary>
    Private Sub DeleteMessage(ByVal messagenumber As Integer)
        Try
            Dim strCmd As String = "dele " & messagenumber.ToString
            WriteLineToStream(Me.ns, strCmd)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Shared by all instances; it is written and read with Thread.VolatileWrite and VolatileRead
    ''' so that a halt set on another thread is seen.
    ''' </summary>
    Private Shared POP3AllStopFlag As Short = 0
    Private POP3StopFlag As Short = 0
    Private Shared Sub HaltAllPop()
        Thread.VolatileWrite(POP3AllStopFlag, 1S)
    End Sub
    Private Shared Sub StartAllPop()
        Thread.VolatileWrite(POP3AllStopFlag, 0S)
    End Sub
    Private Sub HaltPOP()
        Thread.VolatileWrite(POP3StopFlag, 1S)
    End Sub
    Private Sub StartPOP()
        Thread.VolatileWrite(POP3StopFlag, 0S)
    End Sub
    ''' <summary>
    ''' True when either this instance or the whole class has been halted.
    ''' </summary>
    Friend Function IsPopStoped() As Boolean
        Return 1 = Thread.VolatileRead(POP3StopFlag) OrElse 1 = Thread.VolatileRead(POP3AllStopFlag)
    End Function

    ''' <summary>
    ''' The single connection stream, either the network stream or the SslStream wrapping it;
    ''' Disconnect disposes it and sets it to Nothing.
    ''' </summary>
    Private ns As System.IO.Stream

    ''' <summary>
    ''' Every protocol read passes this stop check before touching the stream.
    ''' </summary>
    Private Function ReadLineFromStream(ByVal nwstream As Stream) As String
        If IsPopStoped() Then
            Throw New MandatoryStopIOException()
        End If
        ReadLineFromStream = Utility.ReadLineFromStream(nwstream)
    End Function

    Private Sub WriteLineToStream(ByVal nwstream As Stream, ByVal msg As String)
        If IsPopStoped() Then
            Throw New MandatoryStopIOException()
        End If

        Utility.WriteLineToStream(nwstream, msg)
    End Sub

    ''' <summary>
    ''' Public wrapper that applies the same stop check before Utility.ReadBytesFromStream.
    ''' </summary>
    Public Function ReadBytesFromStream(ByVal nwstream As Stream, ByVal num As Integer) As Byte()
        If IsPopStoped() Then

            Throw New MandatoryStopIOException()
        End If
        ReadBytesFromStream = Utility.ReadBytesFromStream(nwstream, num)
    End Function
    Private bytData As Byte() = Nothing
    ''' <summary>
    ''' Runs on a thread-pool thread through BeginInvoke in GetRawMessage and stores each chunk in
    ''' bytData, clearing it first so a failed read leaves Nothing rather than the previous chunk.
    ''' </summary>
    Private Sub ReadBytesStream(ByVal param1 As Integer, ByVal nwstream As Stream, ByVal num As Integer)
        If IsPopStoped Then
            bytData = Nothing
            Throw New MandatoryStopIOException()
        End If
        bytData = Nothing
        bytData = Utility.ReadBytesFromStream(nwstream, num)

    End Sub

End Class
