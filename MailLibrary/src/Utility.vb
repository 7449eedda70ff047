' Shared helpers for mail protocol code: byte and line I/O over a connected stream, TCP connection
' setup, and decoding of transfer-encoded mail text into strings. ReadLineFromStream is built on
' ReadFromStreamUntil. Both, like ReadBytesFromStream, retry empty reads a few times before
' throwing ReadNothingIOException. Header decoding enters at Decode, which picks DecodeAppleMail
' for charset''percent-encoded values and DecodeQPB for encoded words. DecodeQPB passes each group
' to the three-argument DecodeMail, which turns text into bytes through the two-argument
' DecodeMail (DecodeQP or base64) and then into a string through TecEncoding. The lazily filled
' charset-name set behind GetAllEncoding is the shared state these decoding paths use.
Imports System.Net.Sockets
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Runtime.InteropServices

Friend Class Utility

    ''' <summary>
    ''' Lower-cased names of every encoding the runtime reports, plus iso-2022-cn. It stays Nothing
    ''' until GetAllEncoding first runs and is then reused for the life of the process.
    ''' </summary>
    Private Shared allEncodings As HashSet(Of String)

    ''' <summary>
    ''' The output buffer is declared as bytes, two per UTF-16 code unit, and TecEncoding reads it
    ''' back with Encoding.Unicode. When called with a Nothing buffer and a size of zero, the
    ''' function does not convert anything and returns the number of wide characters needed.
    ''' </summary>
    <DllImport("Kernel32.dll", EntryPoint:="MultiByteToWideChar")>
    Friend Shared Function MultiByteToWideChar(ByVal CodePage As Integer, ByVal dwFlags As Integer, ByVal lpMultiByteStr() As Byte, ByVal cchMultiByte As Integer, <[In](), Out()> ByVal lpWideCharStr() As Byte, ByVal cchWideChar As Integer) As Integer
    End Function

    Public Declare Function GetCPInfoEx Lib "kernel32" Alias "GetCPInfoExW" (ByVal CodePage As Integer, ByVal dwFlags As Integer, ByRef lpCPInfoEx As CPInfoExW) As Integer

    Public Declare Function IsValidCodePage Lib "kernel32" (ByVal CodePage As Integer) As Integer
    Public Declare Function GetCPInfo Lib "kernel32" (ByVal CodePage As Integer, ByRef lpCPInfoEx As CPInfo) As Integer

    ''' <summary>
    ''' The MarshalAs sizes turn the two arrays into inline blocks of two and twelve bytes after the
    ''' 32-bit size field, which gives the structure a fixed layout for GetCPInfo.
    ''' </summary>
    Public Structure CPInfo
        Public MaxCharSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public DefaultChar() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=12)> Public LeadByte() As Byte
    End Structure

    Public Structure CPInfoExW
        Public MaxCharSize As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public DefaultChar() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=12)> Public LeadByte() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public UnicodeDefaultChar() As Byte
        Public CodePage As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=100)> Public CodePageName() As Byte
    End Structure

    Friend Shared _CharsetTemp As String = ""

    Public Shared Function DistinguishCharset(ByVal strCharset As String) As String
        Dim strCharsetList As String() = Nothing
        Dim strCharTemp As String = String.Empty
        ' When a comma is present, only the text after the first comma is examined, and anything
        ' after a second comma is ignored. For "text/plain, charset=GB2312" the piece "
        ' charset=GB2312" becomes "charset=gb2312", which contains "gb2312", so the method returns
        ' "gb2312".
        strCharsetList = strCharset.Split(","c)
        If strCharsetList.Length > 1 Then
            strCharTemp = strCharsetList(1)
        Else
            strCharTemp = strCharsetList(0)
        End If
        strCharTemp = strCharTemp.Trim.ToLower
        ' The tests run top to bottom and match substrings, so the first key found anywhere in the
        ' text decides the result, and a name that contains an earlier key returns that earlier
        ' key. "utf8" is matched without a hyphen and mapped to "utf-8", while "utf-8" itself
        ' matches no key and comes back through the final Else.
        If strCharTemp.Contains("utf8") Then
            Return "utf-8"
        ElseIf strCharTemp.Contains("iso-2022-jp") Then
            Return "iso-2022-jp"
        ElseIf strCharTemp.Contains("windows-1252") Then
            Return "windows-1252"
        ElseIf strCharTemp.Contains("ansi_x3.4-1968") Then
            Return "ansi_x3.4-1968"
        ElseIf strCharTemp.Contains("ansi_x3.4-1986") Then
            Return "ansi_x3.4-1986"
        ElseIf strCharTemp.Contains("ascii") Then
            Return "ascii"
        ElseIf strCharTemp.Contains("big5") Then
            Return "big5"
        ElseIf strCharTemp.Contains("chinese") Then
            Return "chinese"
        ElseIf strCharTemp.Contains("cp367") Then
            Return "cp367"
        ElseIf strCharTemp.Contains("cp819") Then
            Return "cp819"
        ElseIf strCharTemp.Contains("csascii") Then
            Return "csascii"
        ElseIf strCharTemp.Contains("csbig5") Then
            Return "csbig5"
        ElseIf strCharTemp.Contains("cseuckr") Then
            Return "cseuckr"
        ElseIf strCharTemp.Contains("cseucpkdfmtjapanese") Then
            Return "cseucpkdfmtjapanese"
        ElseIf strCharTemp.Contains("csgb2312") Then
            Return "csgb2312"
        ElseIf strCharTemp.Contains("csiso2022jp") Then
            Return "csiso2022jp"
        ElseIf strCharTemp.Contains("csiso2022kr") Then
            Return "csiso2022kr"
        ElseIf strCharTemp.Contains("csiso58gb231280") Then
            Return "csiso58gb231280"
        ElseIf strCharTemp.Contains("csisolatin2") Then
            Return "csisolatin2"
        ElseIf strCharTemp.Contains("csisolatinhebrew") Then
            Return "csisolatinhebrew"
        ElseIf strCharTemp.Contains("cskoi8r") Then
            Return "cskoi8r"
        ElseIf strCharTemp.Contains("csksc56011987") Then
            Return "csksc56011987"
        ElseIf strCharTemp.Contains("csshiftjis") Then
            Return "csshiftjis"
        ElseIf strCharTemp.Contains("euc-kr") Then
            Return "euc-kr"
        ElseIf strCharTemp.Contains("extended_unix_code_packed_format_for_japanese") Then
            Return "extended_unix_code_packed_format_for_japanese"
        ElseIf strCharTemp.Contains("gb2312") Then
            Return "gb2312"
        ElseIf strCharTemp.Contains("gb_2312-80") Then
            Return "gb_2312-80"
        ElseIf strCharTemp.Contains("hebrew") Then
            Return "hebrew"
        ElseIf strCharTemp.Contains("hz-gb-2312") Then
            Return "hz-gb-2312"
        ElseIf strCharTemp.Contains("ibm367") Then
            Return "ibm367"
        ElseIf strCharTemp.Contains("ibm819") Then
            Return "ibm819"
        ElseIf strCharTemp.Contains("ibm852") Then
            Return "ibm852"
        ElseIf strCharTemp.Contains("ibm866") Then
            Return "ibm866"
        ElseIf strCharTemp.Contains("iso-2022-jp") Then
            Return "iso-2022-jp"
        ElseIf strCharTemp.Contains("iso-2022-kr") Then
            Return "iso-2022-kr"
        ElseIf strCharTemp.Contains("iso-8859-1") Then
            Return "iso-8859-1"
        ElseIf strCharTemp.Contains("iso-8859-2") Then
            Return "iso-8859-2"
        ElseIf strCharTemp.Contains("iso-8859-8") Then
            Return "iso-8859-8"
        ElseIf strCharTemp.Contains("iso-ir-100") Then
            Return "iso-ir-100"
        ElseIf strCharTemp.Contains("iso-ir-101") Then
            Return "iso-ir-101"
        ElseIf strCharTemp.Contains("iso-ir-138") Then
            Return "iso-ir-138"
        ElseIf strCharTemp.Contains("iso-ir-149") Then
            Return "iso-ir-149"
        ElseIf strCharTemp.Contains("iso-ir-58") Then
            Return "iso-ir-58"
        ElseIf strCharTemp.Contains("iso-ir-6") Then
            Return "iso-ir-6"
        ElseIf strCharTemp.Contains("iso646-us") Then
            Return "iso646-us"
        ElseIf strCharTemp.Contains("iso8859-1") Then
            Return "iso8859-1"
        ElseIf strCharTemp.Contains("iso8859-2") Then
            Return "iso8859-2"
        ElseIf strCharTemp.Contains("iso_646.irv:1991") Then
            Return "iso_646.irv:1991"
        ElseIf strCharTemp.Contains("iso_8859-1") Then
            Return "iso_8859-1"
        ElseIf strCharTemp.Contains("iso_8859-1:1987") Then
            Return "iso_8859-1:1987"
        ElseIf strCharTemp.Contains("iso_8859-2") Then
            Return "iso_8859-2"
        ElseIf strCharTemp.Contains("iso_8859-2:1987") Then
            Return "iso_8859-2:1987"
        ElseIf strCharTemp.Contains("iso_8859-8") Then
            Return "iso_8859-8"
        ElseIf strCharTemp.Contains("iso_8859-8:1988") Then
            Return "iso_8859-8:1988"
        ElseIf strCharTemp.Contains("koi8-r") Then
            Return "koi8-r"
        ElseIf strCharTemp.Contains("korean") Then
            Return "korean"
        ElseIf strCharTemp.Contains("ks-c-5601") Then
            Return "ks-c-5601"
        ElseIf strCharTemp.Contains("ks-c-5601-1987") Then
            Return "korean"
        ElseIf strCharTemp.Contains("ks_c_5601") Then
            Return "ks_c_5601"
        ElseIf strCharTemp.Contains("ks_c_5601-1987") Then
            Return "ks_c_5601-1987"
        ElseIf strCharTemp.Contains("ks_c_5601-1989") Then
            Return "ks_c_5601-1989"
        ElseIf strCharTemp.Contains("ksc-5601") Then
            Return "korean"
        ElseIf strCharTemp.Contains("ksc5601") Then
            Return "ksc5601"
        ElseIf strCharTemp.Contains("ksc_5601") Then
            Return "ksc_5601"
        ElseIf strCharTemp.Contains("l2") Then
            Return "l2"
        ElseIf strCharTemp.Contains("latin1") Then
            Return "latin1"
        ElseIf strCharTemp.Contains("latin2") Then
            Return "latin2"
        ElseIf strCharTemp.Contains("ms_kanji") Then
            Return "ms_kanji"
        ElseIf strCharTemp.Contains("shift-jis") Then
            Return "shift-jis"
        ElseIf strCharTemp.Contains("shift_jis") Then
            Return "shift_jis"
        ElseIf strCharTemp.Contains("us") Then
            Return "us"
        ElseIf strCharTemp.Contains("us-ascii") Then
            Return "us-ascii"
        ElseIf strCharTemp.Contains("windows-1250") Then
            Return "windows-1250"
        ElseIf strCharTemp.Contains("windows-1251") Then
            Return "windows-1251"
        ElseIf strCharTemp.Contains("windows-1252") Then
            Return "windows-1252"
        ElseIf strCharTemp.Contains("windows-1253") Then
            Return "windows-1253"
        ElseIf strCharTemp.Contains("windows-1254") Then
            Return "windows-1254"
        ElseIf strCharTemp.Contains("windows-1255") Then
            Return "windows-1255"
        ElseIf strCharTemp.Contains("windows-1256") Then
            Return "windows-1256"
        ElseIf strCharTemp.Contains("windows-1257") Then
            Return "windows-1257"
        ElseIf strCharTemp.Contains("windows-1258") Then
            Return "windows-1258"
        ElseIf strCharTemp.Contains("windows-874") Then
            Return "windows-874"
        ElseIf strCharTemp.Contains("x-cp1250") Then
            Return "x-cp1250"
        ElseIf strCharTemp.Contains("x-cp1251") Then
            Return "x-cp1251"
        ElseIf strCharTemp.Contains("x-euc") Then
            Return "x-euc"
        ElseIf strCharTemp.Contains("x-euc-jp") Then
            Return "x-euc-jp"
        ElseIf strCharTemp.Contains("x-sjis") Then
            Return "x-sjis"
        ElseIf strCharTemp.Contains("x-x-big5") Then
            Return "x-x-big5"
        Else
            Return strCharTemp
        End If
    End Function


    '''[方法名]：ReadBytesFromStream
    '''[功能]：从输入流里读出指定字节数的字节数组
    '''[入参]：1.输入流
    '''        2.要读取的字节数
    '''[返回]：读出的字节
    Friend Shared Function ReadBytesFromStream(ByRef nw As Stream, num As Integer) As Byte()
        ' Makes a single Read call for up to num bytes and returns only what that call delivered,
        ' so the result can be shorter than num; callers that need exactly num bytes must loop.
        ' num must be at least 1: with 0 the buffer is empty, every Read returns 0, and the method
        ' ends in ReadNothingIOException.
        Dim byteFromStream As Byte() = New Byte(num - 1) {}

        Try
            Dim result As Integer = 0
            Dim index As Integer = 0

            result = nw.Read(byteFromStream, 0, num)

            ' A zero-byte read is retried after a 500 ms pause. The exception is thrown once the
            ' fifth retry still yields nothing, so six reads and about 2.5 seconds of sleeping
            ' pass before giving up. On a NetworkStream created by this class, a Read blocked
            ' longer than the 30-second receive timeout throws an IOException instead of returning
            ' 0.
            Do While result = 0
                If index = 5 Then
                    Throw New ReadNothingIOException()
                End If

                index += 1
                Threading.Thread.Sleep(500)
                result = nw.Read(byteFromStream, 0, num)
            Loop

            ' Shrinks the buffer to the count actually read; for example, num 1024 and a read of
            ' 300 bytes gives a 300-byte array.
            ReDim Preserve byteFromStream(result - 1)
        Catch ex As Exception
            Throw ex
        End Try

        Return byteFromStream
    End Function

    '''[方法名]：ReadFromStreamUntil
    '''[功能]：从指定的流中返回直到遇到指定字符截至的字节信息
    '''[入参]：1.输入流
    '''       2.指定字符
    '''[返回]：读出的字节
    Friend Shared Function ReadFromStreamUntil(ByRef nw As Stream, ascii As Integer) As Byte()
        ' Reads one byte per call so that nothing past the terminator is taken from the stream.
        ' The terminator byte is collected along with the rest before trimming.
        Dim bytes() As Byte = New Byte(-1) {}

        Try
            Dim array(0) As Byte

            Dim listBytes As List(Of Byte) = New List(Of Byte)()
            Dim bytesRead As Integer = 0
            Dim emptyReads As Integer = 0

            Do
                bytesRead = nw.Read(array, 0, 1)

                ' Empty reads are tolerated five times in a row with 100 ms pauses, and the sixth
                ' consecutive empty read throws. Every byte received resets the count, so only a
                ' stall aborts the read, not a slow stream.
                If bytesRead = 0 Then
                    If emptyReads = 5 Then
                        Throw New ReadNothingIOException()
                    End If

                    emptyReads += 1
                    Threading.Thread.Sleep(100)
                Else
                    emptyReads = 0
                    listBytes.Add(array(0))
                End If
            Loop While array(0) <> ascii

            ' Drops at most two trailing CR or LF bytes, in either order, so "+OK" followed by CR
            ' LF and read with terminator 10 comes back as "+OK". Any other terminator stays in
            ' the result, and CR or LF bytes earlier in the line are left alone.
            For i As Integer = 1 To 2
                If listBytes.Count = 0 Then Exit For
                Dim c As Byte = listBytes(listBytes.Count - 1)

                If 10 = c OrElse 13 = c Then
                    listBytes.RemoveAt(listBytes.Count - 1)
                End If
            Next

            bytes = listBytes.ToArray()
        Catch ex As Exception
            Throw ex
        End Try

        Return bytes
    End Function

    '''[方法名]：ReadLineFromStream
    '''[功能]：从输入流中读取一行
    '''[入参]：1.要读取的流
    '''[返回]：返回一行的内容
    Friend Shared Function ReadLineFromStream(nw As Stream) As String
        Dim nwMsg As String = ""

        Try
            ' Splits on LF (10). Any CR just before it is removed by ReadFromStreamUntil, so the
            ' returned line has no line ending.
            Dim bytesArrayData() As Byte = ReadFromStreamUntil(nw, 10)
            ' The bytes are turned into text with Encoding.Default rather than ASCII, so what
            ' 8-bit server text becomes depends on the runtime and the machine's settings.
            nwMsg = System.Text.Encoding.[Default].GetString(bytesArrayData)
        Catch ex As Exception
            Throw ex
        End Try

        Return nwMsg
    End Function

    '''[方法名]：WriteLineToStream
    '''[功能]：将指定的字符写入到流中
    '''[入参]：1.写入的流
    '''       2.要写入的字符
    Friend Shared Sub WriteLineToStream(ByRef nw As Stream, msg As String)
        Try
            ' A CRLF ending is appended here for every message, so callers pass the command
            ' without one.
            Dim msgBuffer As String = msg & vbCrLf
            ' Encoding.ASCII replaces any character above 127 with "?", so only ASCII text is sent
            ' intact.
            Dim byteArray() As Byte = Encoding.ASCII.GetBytes(msgBuffer)
            nw.Write(byteArray, 0, byteArray.Length)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    '''[方法名]：CreateSyncNetworkStream
    '''[功能]：获取指定连接的网络流
    '''[入参]：1.主机名
    '''       2.端口号
    '''[返回]：网络流
    Friend Shared Function CreateSyncNetworkStream(hostNameOrAddress As String, port As Integer) As NetworkStream
        ' Opens a blocking connection to the first address that DNS returns; no other address is
        ' tried.
        Dim networkStream As NetworkStream = Nothing

        Try
            Dim socket As Socket
            Dim ipaddress() As IPAddress = Nothing

            ' A failed lookup and an empty address list both end in the same host-not-found
            ' exception, so the underlying DNS error is not passed on.
            Try
                ipaddress = Dns.GetHostAddresses(hostNameOrAddress)
            Catch ex As Exception
                Throw New Exception("主机: " & hostNameOrAddress & " 不存在!")
            End Try

            If ipaddress Is Nothing OrElse ipaddress.Length = 0 Then
                Throw New Exception("主机: " & hostNameOrAddress & " 不存在!")
            End If

            ' The socket is created for InterNetwork, so the first address from the lookup must be
            ' IPv4 for Connect to succeed.
            socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.IP)
            ' These 30-second limits apply to every later blocking Read and Write on the returned
            ' stream, including those made by the read helpers above.
            socket.ReceiveTimeout = 30000
            socket.SendTimeout = 30000
            socket.Connect(ipaddress(0), port)
            ' The NetworkStream owns the socket, so closing the stream closes the socket too.
            networkStream = New NetworkStream(socket, True)
        Catch ex As Exception
            Throw ex
        End Try

        Return networkStream
    End Function

    ''' <summary>
    ''' Uses the same lookup and socket setup as CreateSyncNetworkStream, but starts the connection
    ''' asynchronously and waits for it at most five seconds, so connecting never takes longer than
    ''' that.
    ''' </summary>
    Friend Shared Function CreateNetworkStream(hostNameOrAddress As String, port As Integer) As NetworkStream
        Dim networkStream As NetworkStream = Nothing

        Try
            Dim ipaddress() As IPAddress = Nothing

            Try
                ipaddress = Dns.GetHostAddresses(hostNameOrAddress)
            Catch ex As Exception
                Throw New Exception("主机: " & hostNameOrAddress & " 不存在!")
            End Try

            If ipaddress Is Nothing OrElse ipaddress.Length = 0 Then
                Throw New Exception("主机: " & hostNameOrAddress & " 不存在!")
            End If

            Dim socket As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.IP)
            socket.ReceiveTimeout = 30000
            socket.SendTimeout = 30000

            ' The event starts unsignalled. ConnectCallback sets it only after EndConnect
            ' completes without an exception.
            Dim connectedEvent As New Threading.AutoResetEvent(False)

            Dim connstate As ConnectState = New ConnectState()

            connstate.evt = connectedEvent
            connstate.socket = socket

            ' The ConnectState instance carries the socket and the event to ConnectCallback, which
            ' runs when the attempt finishes.
            socket.BeginConnect(ipaddress(0), port, New AsyncCallback(AddressOf ConnectCallback), connstate)
            Dim isset = connectedEvent.WaitOne(5000, False)

            ' A refused or failed connection never signals the event because the callback discards
            ' the error. The caller therefore sees this timeout message after the full five
            ' seconds rather than the socket error.
            If Not isset Then
                Throw New Exception("主机：" + hostNameOrAddress + " 端口：" + port.ToString + "，连接超时")
            End If

            networkStream = New NetworkStream(socket, True)
        Catch ex As Exception
            Throw ex
        End Try

        Return networkStream
    End Function

    ''' <summary>
    ''' Completes the asynchronous connect started in CreateNetworkStream. Any exception from the
    ''' cast, EndConnect or Set is discarded, and the event then stays unset.
    ''' </summary>
    Friend Shared Sub ConnectCallback(result As IAsyncResult)
        Dim evt As System.Threading.AutoResetEvent = Nothing

        Try
            Dim connstate As ConnectState = CType(result.AsyncState, ConnectState)
            Dim socket As Socket = connstate.socket
            evt = connstate.evt

            ' EndConnect throws if the connection failed, which skips the Set below.
            socket.EndConnect(result)

            evt.Set()

        Catch ex As Exception

        End Try
    End Sub

    '''[方法名]：CheckForError
    '''[功能]： 检查返回的命令及代码
    '''[入参]：1.返回的响应
    '''       2.成功代码
    '''[返回]：布尔值，响应中是否包含成功代码
    Friend Shared Function CheckForError(s As String, successCode As String) As Boolean
        ' Case-insensitive substring test, so True means the success code appears anywhere in the
        ' response; for example, "+OK 2 messages" with "+ok" gives True. An empty successCode
        ' always gives True, because IndexOf of an empty string returns 0.
        Return (s.ToLower().IndexOf(successCode.ToLower()) > -1)
    End Function

    '''[方法名]：DecodeMail
    '''[功能]：对邮件进行解码
    '''[入参]：1.字符集
    '''       2.编码方式
    '''       3.待解码的字符串
    '''[返回]：解码后的字符串，编码方式不支持时返回原字符串
    Friend Shared Function DecodeMail(strCharset As String, strEncodetype As String, strValue As String) As String
        ' Decodes in two stages: the two-argument overload turns the text into bytes, and
        ' TecEncoding turns those bytes into a string using the charset.
        Try
            Dim vByte() As Byte
            Dim strlower As String

            ' An empty charset defaults to "gbk" here, so TecEncoding's Encoding.Default branch is
            ' never reached from this method.
            If strCharset = "" Then
                strCharset = "gbk"
            End If

            strlower = strEncodetype.Trim.ToLower
            ' Only these four names, after trimming and lower-casing, are decoded. "7bit", "8bit"
            ' and every other value return the input unchanged.
            If strlower <> "quoted-printable" AndAlso strlower <> "base64" AndAlso strlower <> "q" AndAlso strlower <> "b" Then
                Return strValue
            End If

            vByte = DecodeMail(strlower, strValue)
            ' When decoding yields no bytes, as with empty input, the original text is returned
            ' instead of an empty string.
            If vByte.Length > 0 Then
                strValue = TecEncoding(strCharset, vByte)
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return strValue
    End Function

    '''[方法名]：DecodeMail
    '''[功能]：对邮件进行解码
    '''[入参]：1.编码方式
    '''       2.待解码的字符串
    '''[返回]：解码后的字节数组，字符串为空时返回空的字节数组
    Friend Shared Function DecodeMail(strEncodetype As String, strValue As String) As Byte()
        ' The result is an empty array, never Nothing, when the value is empty.
        Dim vByte() As Byte = New Byte(-1) {}
        Dim strlower As String
        Dim mchInvalid As Match
        Dim strBase64 As String
        Dim regInvalid, regSpace As Regex

        Try
            strlower = strEncodetype.ToLower
            If strlower = "quoted-printable" OrElse strlower = "q" Then
                If strValue.Length > 0 Then
                    ' In the "q" encoding of header words, "_" stands for a space.
                    vByte = DecodeQP(If(strlower = "q", strValue.Replace("_", " "), strValue))
                End If
            ElseIf strlower = "base64" OrElse strlower = "b" Then
                If strValue.Length > 0 Then
                    ' All whitespace, including line breaks, is removed first, because encoded
                    ' bodies arrive wrapped across lines.
                    regSpace = New Regex("[\r\n\s]+")
                    strBase64 = regSpace.Replace(strValue, "")
                    ' Everything from the first character outside the base64 alphabet onward is
                    ' cut off, so "abcd*xyz" keeps only "abcd". "=" belongs to the class, so
                    ' existing padding survives.
                    regInvalid = New Regex("[^0-9a-zA-Z\+\/\=]{1,1}")
                    mchInvalid = regInvalid.Match(strBase64)
                    If mchInvalid.Success Then
                        strBase64 = strBase64.Substring(0, mchInvalid.Index)
                    End If
                    ' Padding is then added up to a multiple of four characters, so text that lost
                    ' its trailing "=" still decodes; for example, 10 characters gain two.
                    strBase64 = strBase64 & GetEqualsToBeAdded(strBase64.Length)
                    If strBase64.Length > 0 Then
                        vByte = Convert.FromBase64CharArray(strBase64.ToCharArray, 0, strBase64.ToCharArray.Length)
                    End If
                End If
            Else
                ' Any other encoding name yields the ASCII bytes of the text. The three-argument
                ' overload filters such names out first, so only direct callers reach this branch.
                If strValue.Length > 0 Then
                    vByte = Encoding.ASCII.GetBytes(strValue)
                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return vByte
    End Function

    '''[方法名]：GetEqualsToBeAdded
    '''[功能]：Base64解码特殊处理
    '''[入参]：1.字符串长度
    Friend Shared Function GetEqualsToBeAdded(len As Integer) As String
        ' Returns the "=" characters that bring a base64 length up to a multiple of four. Length
        ' 10 gives 4 - 2 = 2 and "==", while length 12 gives 4, which is mapped to 0 and an empty
        ' string.
        Dim nAdd As Integer
        Dim strAdd As String = ""

        nAdd = 4 - len Mod 4

        nAdd = If(nAdd = 4, 0, nAdd)

        ' PadLeft on an empty string produces exactly nAdd copies of "=".
        strAdd = strAdd.PadLeft(nAdd, "="c)

        Return strAdd
    End Function

    '''[方法名]：DecodeQP
    '''[功能]：对Quoted-printable编码的字符串进行解码
    '''[入参]：1.字符串
    '''[返回]：解码后的byte数组
    Friend Shared Function DecodeQP(_ToDecode As String) As Byte()
        ' Walks the characters once, appending one byte for each plain character or each "=XX"
        ' escape, and grows the output array by one element per byte.
        Dim cListtoConvert() As Char = _ToDecode.ToCharArray()
        Dim bResult() As Byte = New Byte(-1) {}
        Dim nResultIndex As Integer = 0

        Try
            For i As Integer = 0 To cListtoConvert.Length - 1
                If cListtoConvert(i) = "="c Then
                    ' A "=" as the very last character ends decoding without adding a byte.
                    If i = cListtoConvert.Length - 1 Then
                        Exit For
                    End If

                    ' A "=" followed directly by LF is a soft line break: both characters are
                    ' skipped and the two lines join. The CR of a CRLF break must already be gone,
                    ' because only LF is checked here.
                    If cListtoConvert(i + 1).ToString = vbLf Then
                        i = i + 1
                    Else
                        ReDim Preserve bResult(nResultIndex)
                        ' The two characters after "=" are read as hexadecimal, so "=3D" gives
                        ' byte 61, and the index then skips past them.
                        bResult(nResultIndex) = Convert.ToByte(Integer.Parse(cListtoConvert(i + 1).ToString & cListtoConvert(i + 2).ToString, System.Globalization.NumberStyles.HexNumber))
                        nResultIndex = nResultIndex + 1
                        i = i + 2
                    End If
                Else
                    ReDim Preserve bResult(nResultIndex)
                    ' A plain character is stored as its code. Convert.ToByte throws
                    ' OverflowException for a character above 255, so the input is expected to be
                    ' 8-bit text.
                    bResult(nResultIndex) = Convert.ToByte(cListtoConvert(i))

                    nResultIndex = nResultIndex + 1
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try

        Return bResult
    End Function


    Friend Shared Function Decode(strOpString As String) As String
        Dim strDeCode As String = String.Empty
        Try
            ' Looks for the charset''value form, meaning two single quotes with non-empty text
            ' before them.
            Dim intLeftIndex As Integer = strOpString.IndexOf("''")
            Dim flag As Boolean = False
            Dim strCharSet As String = Nothing
            Dim strOpTemp As String = Nothing
            If intLeftIndex > 0 Then
                strCharSet = strOpString.Substring(0, intLeftIndex)
                strOpTemp = strOpString.Substring(intLeftIndex + 2)
                ' The percent-decoding path is taken only when the lower-cased prefix is a known
                ' encoding name and the rest contains "%". For example, "utf-8''%41%42" gives
                ' charset "utf-8" and text "%41%42", which decodes to "AB". Everything else,
                ' including a value with a language tag between the quotes, goes to DecodeQPB.
                If GetAllEncoding.Contains(strCharSet.ToLower) AndAlso strOpTemp.Contains("%") Then
                    flag = True
                End If
            End If

            If flag Then
                strDeCode = DecodeAppleMail(strCharSet, strOpTemp)
            Else
                strDeCode = DecodeQPB(strOpString)
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return strDeCode
    End Function

    Private Shared Function DecodeAppleMail(encoding As String, strTargetString As String) As String
        Dim strValue As String = String.Empty
        Try
            ' UrlDecodeToBytes turns %XX escapes into bytes and "+" into a space, and the same
            ' named encoding then turns the bytes into text.
            Dim vByte As Byte() = HttpUtility.UrlDecodeToBytes(strTargetString, Text.Encoding.GetEncoding(encoding))

            If vByte IsNot Nothing AndAlso vByte.Length > 0 Then
                strValue = Text.Encoding.GetEncoding(encoding).GetString(vByte)
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return strValue
    End Function

    Private Shared Function GetAllEncoding() As HashSet(Of String)
        Try
            ' The set is filled once, on the first call. Names are lower-cased so that Decode's
            ' lookup of a lower-cased prefix ignores case.
            If allEncodings Is Nothing Then
                allEncodings = New HashSet(Of String)
                Dim cps() As System.Text.EncodingInfo = System.Text.Encoding.GetEncodings

                For i As Integer = 0 To cps.Length - 1
                    allEncodings.Add(cps(i).Name.ToLower)
                Next
                ' TecEncoding converts this charset itself through MultiByteToWideChar, so the
                ' name is accepted here even when the runtime's list lacks it.
                allEncodings.Add("iso-2022-cn")
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return allEncodings
    End Function

    Private Shared Function DecodeQPB(strOpString As String) As String
        Dim strReturn As String = String.Empty
        Dim strPostEnding As String = String.Empty
        ' Text after the last "?=" is trailing plain text, and it is appended at the very end of
        ' the result.
        Dim intLeftIndex As Integer = strOpString.LastIndexOf("?=")

        If intLeftIndex > -1 Then
            strPostEnding = strOpString.Substring(intLeftIndex + 2)
        End If

        Dim strUnDec As String = String.Empty
        Dim strBase64Array() As String = New String() {}

        Dim toDecodeString As String = String.Empty
        Dim strBase64Charset As String = String.Empty
        Dim strQPCharset As String = String.Empty

        ' 999 means "not seen". intStart numbers the non-empty pieces in order, so the positions
        ' of the first Q word and the first base64 word can be compared at the end.
        Dim intQPStart As Integer = 999
        Dim intBase64Start As Integer = 999
        Dim intUnDecStart As Integer = 999
        Dim intStart As Integer = -1
        ' Splits between adjacent encoded words: at the "=" of one "?=" and the "=" of the next
        ' "=?", with whitespace or line breaks between them. "=?utf-8?B?AAAA?= =?utf-8?B?BBBB?="
        ' gives the pieces "=?utf-8?B?AAAA?" and "?utf-8?B?BBBB?=". Splitting each piece on "?"
        ' then puts the charset at index 1, the type at 2 and the text at 3.
        Dim reg1 As Regex = New Regex("=\s*[\r\n]*\s+=")
        Dim arrayOp As String() = reg1.Split(strOpString)
        For i As Integer = 0 To arrayOp.Length - 1
            If arrayOp(i) <> "" Then
                Dim _decStart() As String = arrayOp(i).Split("?"c)

                ' A piece with at least four parts is handled as an encoded word, and a piece with
                ' fewer parts as plain text.
                If _decStart.Length >= 4 Then
                    Dim _codetype As String = _decStart(2)
                    ' Plain text before the first encoded word, such as "Re: ", is kept.
                    Dim _prefix As String = _decStart(0).TrimEnd("="c).Trim()
                    If _prefix <> "" Then strUnDec = strUnDec & _prefix & " "

                    ' Any type starting with "b" is base64. Every other type is decoded as
                    ' "Q", quoted-printable with "_" for a space.
                    If _codetype.StartsWith("b", StringComparison.CurrentCultureIgnoreCase) Then
                        ' Base64 texts are collected separately so they can be joined before
                        ' decoding, and the charset of the last one is used for all of them.
                        If _decStart(3) <> "" Then
                            ReDim Preserve strBase64Array(strBase64Array.Length)
                            strBase64Array(strBase64Array.Length - 1) = _decStart(3).Replace(vbCr, "").Replace(vbLf, "")
                            strBase64Charset = _decStart(1)

                            intStart = intStart + 1

                            If intBase64Start = 999 Then
                                intBase64Start = intStart
                            End If
                        End If
                    Else
                        ' Q texts are concatenated raw and decoded once, using the charset of the
                        ' last Q word. Because "=XX" escapes are byte-level, a multibyte character
                        ' split across two words is rejoined.
                        toDecodeString = toDecodeString & _decStart(3).Replace(vbCr, "").Replace(vbLf, "")
                        strQPCharset = _decStart(1)

                        intStart = intStart + 1

                        If intQPStart = 999 Then
                            intQPStart = intStart
                        End If
                    End If
                Else
                    ' Plain pieces keep their order among themselves and are each followed by a
                    ' space, but all of them end up ahead of any decoded text.
                    strUnDec = strUnDec & arrayOp(i) & " "
                    intStart = intStart + 1
                    If intUnDecStart = 999 Then
                        intUnDecStart = intStart
                    End If
                End If

            End If
        Next

        Dim strRightDec As String = String.Empty
        If toDecodeString.Length > 0 Then
            strRightDec = DecodeMail(strQPCharset, "q", toDecodeString)
        End If

        Dim strLeft As String = String.Empty
        If strBase64Array.Length > 0 Then

            If strBase64Array.Length = 1 Then
                strLeft = DecodeMail(strBase64Charset, "base64", strBase64Array(0))
            Else
                Dim last As Integer = 0
                Dim temp As String = ""
                ' Checks every segment except the last for "=". Inner padding means each word is a
                ' complete base64 unit, so each is decoded alone and the strings are concatenated.
                ' Without inner padding the segments are joined first and decoded once, so "AAAA"
                ' and "BB==" become "AAAABB==" and the bytes of a character split across words
                ' meet again.
                For j As Integer = 0 To strBase64Array.Length - 2
                    If strBase64Array(j).Contains("=") Then
                        last = 1
                        Exit For
                    Else
                        last = 2
                    End If
                Next

                If last = 1 Then
                    For i As Integer = 0 To strBase64Array.Length - 1
                        strLeft = strLeft & DecodeMail(strBase64Charset, "base64", strBase64Array(i))
                    Next
                Else
                    For j As Integer = 0 To strBase64Array.Length - 1
                        temp = temp & strBase64Array(j)
                    Next
                    strLeft = DecodeMail(strBase64Charset, "base64", temp)
                End If
            End If
        End If

        ' Whichever of the Q and base64 groups started first comes first. Mixed words are
        ' regrouped rather than interleaved, and plain text always leads.
        If intQPStart < intBase64Start Then
            strReturn = String.Concat(strReturn, strUnDec, strRightDec, strLeft, strPostEnding)
        Else
            strReturn = String.Concat(strReturn, strUnDec, strLeft, strRightDec, strPostEnding)
        End If

        Return strReturn
    End Function

    '''[方法名]：GetSubString
    '''[功能]：获取指定的子字符串
    '''[入参]：1.要截取的字符串
    '''       2.子字符串前的字符串
    '''       3.子字符串后的字符串
    '''[返回]：返回要截取的子字符串
    Friend Shared Function GetSubString(strValue As String, strStartValue As String, strEndValue As String, ByRef strResult As String) As Boolean
        Dim blnFlag As Boolean = False
        Dim indexOfStart As Integer
        Dim indexOfEnd As Integer
        ' strResult is cleared first, so it is "" whenever False is returned.
        strResult = ""

        Try
            ' An empty start marker means "from the beginning" and an empty end marker means "to
            ' the end". With the value name="a.txt", the start marker name=" and a double quote as
            ' the end marker, the result is a.txt.
            If strStartValue.CompareTo("") = 0 Then
                indexOfStart = 0
            Else
                If strValue.IndexOf(strStartValue) < 0 Then
                    Return blnFlag
                Else
                    indexOfStart = strValue.IndexOf(strStartValue) + strStartValue.Length
                End If
            End If

            If strEndValue.CompareTo("") = 0 Then
                strResult = strValue.Substring(indexOfStart)
            Else
                ' The end marker is searched for only after the start marker, so an earlier
                ' occurrence does not count. The first occurrence of each marker is used.
                If strValue.Substring(indexOfStart).IndexOf(strEndValue) < 0 Then
                    Return blnFlag
                Else
                    indexOfEnd = strValue.Substring(indexOfStart).IndexOf(strEndValue)
                    strResult = strValue.Substring(indexOfStart, indexOfEnd)
                End If
            End If

            blnFlag = True
        Catch ex As Exception
            Throw ex
        End Try

        Return blnFlag
    End Function

    '''[方法名]：ReplaceB
    '''[功能]：删除指定的字符
    '''[入参]：1.要替换的数组
    '''       2.要删除的字符
    '''[返回]：要删除字符后新的数组
    Friend Shared Function ReplaceB(ByRef bytSource As Byte(), Optional bytASCII As Byte = 13) As Byte()
        Dim nAdd As Integer = 0

        ' Nothing is returned as it is. The source array is never written to even though it is
        ' passed ByRef; the kept bytes go into a new array.
        If bytSource Is Nothing Then
            Return bytSource
        End If

        Dim bytBuffer As Byte() = New Byte(bytSource.Length - 1) {}

        For i As Integer = 0 To bytSource.Length - 1
            If bytSource(i) <> bytASCII Then
                bytBuffer(nAdd) = bytSource(i)
                nAdd = nAdd + 1
            End If
        Next

        ' If no byte is kept, because the input is empty or holds only the removed value, the
        ' original array is returned instead of an empty one. For example, {65, 13, 10} with the
        ' default 13 gives {65, 10}.
        If nAdd > 0 Then
            ReDim Preserve bytBuffer(nAdd - 1)
            Return bytBuffer
        End If

        Return bytSource
    End Function

    '''[方法名]：TecEncoding
    '''[功能]：对解码后的byte数组按字符集进行编码
    '''[入参]：1.字符集
    '''       2.byte数组
    '''[返回]：编码后的内容
    Friend Shared Function TecEncoding(strCharset As String, byts As Byte()) As String
        Dim strValue As String = ""
        Dim _byts As Byte()
        Dim _nByts As Integer

        ' Any charset name containing "iso-2022-cn" is converted through MultiByteToWideChar with
        ' code page 50227 rather than through a .NET Encoding.
        If strCharset.ToLower.Contains("iso-2022-cn") Then
            ' The first call, made without an output buffer, returns how many UTF-16 characters
            ' the input will produce. The buffer is then sized at two bytes per character for the
            ' second call, which does the conversion.
            _nByts = MultiByteToWideChar(50227, 0, byts, byts.Length, Nothing, 0)
            _byts = New Byte(_nByts * 2 - 1) {}
            _nByts = MultiByteToWideChar(50227, 0, byts, byts.Length, _byts, _byts.Length)
            strValue = Encoding.Unicode.GetString(_byts)
        ElseIf strCharset.Trim = "" Then
            strValue = Encoding.Default.GetString(byts)
        Else
            ' Encoding.GetEncoding throws ArgumentException for a name the runtime does not know,
            ' and that exception reaches the caller.
            strValue = Encoding.GetEncoding(strCharset).GetString(byts)
        End If

        Return strValue
    End Function

    ''' <summary>
    ''' 从头序列顺序查找指定的一串字节
    ''' </summary>
    Friend Shared Function FindIndex(src() As Byte, tag() As Byte) As Integer
        ' This is the value returned when the While loop ends without finding a match.
        FindIndex = -1

        Try
            If src Is Nothing OrElse tag Is Nothing Then
                Return -1
            End If
            ' A tag of one byte is searched with Array.IndexOf directly. tag must hold at least
            ' one byte, since tag(0) is always read.
            If tag.Length > 1 Then
                Dim position As Integer = 0
                ' Each pass takes the next occurrence of tag's first byte as a candidate and
                ' checks that the remaining tag bytes follow it directly.
                While Array.IndexOf(src, tag(0), position) <> -1

                    Dim indexFound As Integer = 0
                    Dim searchFrom As Integer = position
                    Dim indexPrev As Integer = -1

                    For i As Integer = 0 To tag.Length - 1
                        ' If a tag byte does not occur anywhere after the current point, no later
                        ' candidate can match either, so -1 is returned at once.
                        indexFound = Array.IndexOf(src, tag(i), searchFrom)
                        If indexFound = -1 Then
                            Return -1
                        End If
                        If i = 0 Then
                            position = indexFound
                            searchFrom = indexFound + 1
                            indexPrev = indexFound
                        Else
                            ' The byte must sit exactly one place after the previous match, or
                            ' this candidate fails. With src {1,2,1,2,3} and tag {1,2,3}, the
                            ' candidate at 0 fails because 3 is found at 4, not 2; the next
                            ' candidate at 2 matches, and 2 is returned.
                            If indexFound - indexPrev = 1 Then
                                searchFrom = indexFound + 1
                                indexPrev = indexFound

                                If i = tag.Length - 1 Then
                                    Return position
                                End If
                            Else
                                Exit For
                            End If
                        End If

                    Next
                    ' Moves one past the failed candidate, so the next pass starts at the
                    ' following occurrence of the first byte.
                    position = Array.IndexOf(src, tag(0), position) + 1
                End While
            Else
                Return Array.IndexOf(src, tag(0))
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' 顺序查找指定的一串字节
    ''' </summary>
    Friend Shared Function FindIndex(src() As Byte, tag() As Byte, start As Integer) As Integer
        ' Same search as above, beginning at start. start must not exceed src.Length, or
        ' Array.IndexOf throws.
        FindIndex = -1

        Try
            If src Is Nothing OrElse tag Is Nothing Then
                Return -1
            End If
            If tag.Length > 1 Then
                ' The returned index counts from the beginning of src, not from start.
                Dim position As Integer = start
                While Array.IndexOf(src, tag(0), position) <> -1

                    Dim indexFound As Integer = 0
                    Dim searchFrom As Integer = position
                    Dim indexPrev As Integer = -1

                    For i As Integer = 0 To tag.Length - 1
                        indexFound = Array.IndexOf(src, tag(i), searchFrom)
                        If indexFound = -1 Then
                            Return -1
                        End If
                        If i = 0 Then
                            position = indexFound
                            searchFrom = indexFound + 1
                            indexPrev = indexFound
                        Else
                            If indexFound - indexPrev = 1 Then
                                searchFrom = indexFound + 1
                                indexPrev = indexFound

                                If i = tag.Length - 1 Then
                                    Return position
                                End If
                            Else
                                Exit For
                            End If
                        End If

                    Next
                    position = Array.IndexOf(src, tag(0), position) + 1
                End While
            Else
                ' One-byte tags also respect start here.
                Return Array.IndexOf(src, tag(0), start)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
