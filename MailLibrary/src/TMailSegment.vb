' Parses one MIME segment of a mail message from raw bytes into its header fields and body text,
' or, in head mode, treats the whole byte block as the message body in a given charset. The
' constructor first decodes the bytes with the system default encoding only to find the charset,
' then re-decodes them with that charset before reading Content-Type, name,
' Content-Transfer-Encoding, Content-Disposition, filename and Content-ID. Charset state is shared
' across segments through Utility._CharsetTemp, so the first segment that sets it supplies the
' charset to later segments that declare none. The attachment and inline properties decode the
' stored body text on demand with the stored transfer encoding.
Imports System.Text.RegularExpressions
Friend Class TMailSegment
    Private _ContentType As String = String.Empty
    Private _Charset As String = String.Empty
    Private _Name As String = String.Empty
    Private _TransferEncoding As String = String.Empty
    Private _SegmentBody As String = String.Empty
    Private _ContentDisposition As String = String.Empty
    Private _FileName As String = String.Empty
    Private _ContentID As String = String.Empty
    Private _UseHead As Boolean = False
    ''' <summary>
    ''' Starts True and is cleared by any field-parsing step that throws; that step's message is
    ''' then stored in _ErrorMsg under a key naming the field, so construction continues past
    ''' individual header failures.
    ''' </summary>
    Private _Successed As Boolean = True
    Private _ErrorMsg As New Dictionary(Of String, String)

    ReadOnly Property UseHead() As Boolean
        Get
            Return _UseHead
        End Get
    End Property

    ReadOnly Property Successed() As Boolean
        Get
            Return _Successed
        End Get
    End Property

    ReadOnly Property ErrorMsg() As Dictionary(Of String, String)
        Get
            Return _ErrorMsg
        End Get
    End Property

    ReadOnly Property ContentID() As String
        Get
            Return _ContentID
        End Get
    End Property
    '信件片段的Body中的的ContentType
    '從 content-type:這行指示開始，到封包片段的內容如果有";"這符號截止，而且";"這符號作法只是主要作法，如果封包片段內容沒有";"所以要找換行符號為截止，如果這兩個都沒有就是全部
    Public Property ContentType() As String
        Get
            Return _ContentType
        End Get
        Set(ByVal value As String)
            _ContentType = value
        End Set
    End Property


    ReadOnly Property Charset() As String
        Get
            Return _Charset
        End Get
    End Property

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Property TransferEncoding() As String
        Get
            Return _TransferEncoding
        End Get
        Set(ByVal value As String)
            _TransferEncoding = value
        End Set
    End Property
    '信件片段的Body
    Public ReadOnly Property SegmentBody() As String
        Get
            Return _SegmentBody
        End Get
    End Property

    '信件片段的附件實體內容
    Public ReadOnly Property SegmentBodyAtt() As Byte()
        Get
            Dim dta() As Byte = Nothing
            '如果Content-Disposition行指定附件形式為attachment才將該片段視為附件
            If _ContentDisposition.ToLower().Trim() = "attachment" Then
                dta = Utility.DecodeMail(_TransferEncoding, _SegmentBody)
            End If
            Return dta
        End Get
    End Property

    '信件片段的Inline實體內容
    Public ReadOnly Property SegmentBodyInline() As Byte()
        Get
            Dim dta() As Byte = Nothing
            ' Nothing is returned only when there is no Content-ID and the disposition is not
            ' "inline", so a segment carrying a Content-ID is decoded here even if its disposition
            ' is attachment.
            If (_ContentID = String.Empty AndAlso _ContentDisposition.ToLower().Trim() <> "inline") Then
                Return dta
            End If
            dta = Utility.DecodeMail(_TransferEncoding, _SegmentBody)
            Return dta
        End Get
    End Property

    Public Property ContentDisposition() As String
        Get
            Return _ContentDisposition
        End Get
        Set(ByVal value As String)
            _ContentDisposition = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property

    ''' <summary>
    ''' blnHead True means bytsSeg is the message body itself: no header is parsed and strCharset
    ''' alone decodes the text. With blnHead False the segment's own header supplies the charset and
    ''' strCharset is ignored.
    ''' </summary>
    Public Sub New(ByVal bytsSeg() As Byte, ByVal blnHead As Boolean, ByVal strCharset As String)
        Dim I As Integer = 0
        Dim J As Integer = 0
        Dim K As Integer = 0
        Dim strHead As String = String.Empty
        Dim strKey As String = String.Empty
        Dim regKey As Regex = Nothing
        Dim mchKey As Match = Nothing
        Dim strSegment As String = ""

        If blnHead = False Then
            '將segment 轉成文字方便我們來parse
            '首先燈某個編碼再試著轉換
            strSegment = System.Text.Encoding.Default.GetString(bytsSeg)

            '取出segment的header部份
            K = strSegment.IndexOf(vbLf + vbLf)
            If K < 0 Then K = 0
            strHead = strSegment.Substring(0, K)
            ' The trailing LF lets the newline-terminated patterns below match a parameter on the
            ' header's last line.
            strHead = strHead + vbLf

            'charset有兩種作法，前面兩種為優先找全部的內容，如果有";"或是"\n"來結束
            Try
                ' Three patterns are tried in order: a value ended by ";", then a quoted value,
                ' then a value ended by a newline; only the first match of the first pattern that
                ' matches anything is used.
                regKey = New Regex("charset\s*?=(.+?);{1,1}", RegexOptions.IgnoreCase + RegexOptions.Multiline)
                Dim mcs As MatchCollection = regKey.Matches(strHead)
                If mcs.Count = 0 Then
                    regKey = New Regex("charset\s*?=\s*?""(.+?)""", RegexOptions.IgnoreCase + RegexOptions.Multiline)
                    mcs = regKey.Matches(strHead)
                End If
                If mcs.Count = 0 Then
                    regKey = New Regex("charset\s*?=(.+?)[$\n]", RegexOptions.IgnoreCase + RegexOptions.Multiline)
                    mcs = regKey.Matches(strHead)
                End If

                If mcs.Count > 0 Then
                    ' Strips LF, whitespace and quotes from the captured value, e.g. a header
                    ' ending in charset="big5"; yields big5.
                    _Charset = mcs(0).Groups(1).Value.Trim(ControlChars.Lf).Trim.Trim(ControlChars.Quote)
                End If

                _Charset = Utility.DistinguishCharset(_Charset)

                ' The first segment to reach this point stores its charset, even an empty one, as
                ' the shared value; a later segment that found no charset inherits that stored
                ' value.
                If Utility._CharsetTemp = "" Then
                    Utility._CharsetTemp = _Charset
                ElseIf _Charset = "" Then
                    _Charset = Utility._CharsetTemp
                End If

            Catch ex As Exception
                _Charset = ""
            End Try

            '根據charset將segment的header進行decode的動作，之後會取到正確Content-Type,Name,FileName,Content-Transfer-Encoding...
            Try
                ' The whole segment is decoded again with the found charset and the header re-cut,
                ' so every field read below comes from text decoded in the declared charset
                ' instead of the default encoding; an exception here is rethrown and aborts
                ' construction.
                If _Charset <> String.Empty Then
                    strSegment = Utility.TecEncoding(_Charset, bytsSeg)

                    K = strSegment.IndexOf(vbLf + vbLf)
                    If K < 0 Then K = 0
                    strHead = strSegment.Substring(0, K)
                    strHead = strHead + vbLf
                End If
            Catch ex As Exception
                Throw ex
            End Try

            'NEW 取出Content-Type字串，並設定給_ContentType
            Try
                ' In Multiline mode ^ and $ bound a single line, so the match is only the
                ' Content-Type line; when nothing matches, Value is empty and IndexOf returns -1,
                ' leaving _ContentType empty.
                regKey = New Regex("^Content-Type:(.+)$", RegexOptions.IgnoreCase + RegexOptions.Multiline)
                mchKey = regKey.Match(strHead)
                I = mchKey.Value.IndexOf("Content-Type:", StringComparison.CurrentCultureIgnoreCase)
                If I <> -1 Then '有找到Content-Type關鍵字
                    ' The value runs from after the colon to the first ";", else to the end of the
                    ' line, e.g. "Content-Type: text/plain; charset=utf-8" gives "text/plain".
                    J = mchKey.Value.IndexOf(";", I + ("Content-Type:").Length)
                    If J = -1 Then J = mchKey.Value.IndexOf(vbLf, I + ("Content-Type:").Length)
                    If J = -1 Then J = mchKey.Value.Length
                    K = J - (I + ("Content-Type:").Length)
                    If K < 0 Then K = 0
                    strKey = mchKey.Value.Substring(I + ("Content-Type:").Length, K)
                    _ContentType = strKey.Trim 'Content-Type字串 G
                End If
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("Content-Type in segment", ex.Message)
            End Try

            '--------------------------------new name 第一個Regex(單行) 第二個Regex(多行的第一種寫法<名稱=多行>) 第三個Regex(多行的第二種寫法<多行.....;>)
            'new說明:(^[\x20\x09]+([^;]+?)$)*(\r?\n?^[\x20\x09]+(.+?);) G和F的group比對結果一樣，只是處理方法不同
            Try
                ' Pattern 1 takes a value on one line ended by ";". Pattern 2 takes a value folded
                ' onto continuation lines that begin with a space or tab and ends with ";".
                ' Pattern 3 takes a one-line value whose next line is not a continuation. Pattern
                ' 4 takes folded lines with no closing ";".
                Dim regKey1 As New Regex("name[^=]*=([^;\n]+?);", RegexOptions.IgnoreCase + RegexOptions.Multiline)
                Dim regKey2 As New Regex("name[^=]*=([^;\n]*?)$(\r?\n?^[\x20\x09]+([^;]+?)$)*(\r?\n^[\x20\x09]+([^;\n]+?);)", RegexOptions.IgnoreCase + RegexOptions.Multiline)
                Dim regKey3 As New Regex("name[^=]*=([^;\n]+?)\n(?![\x20\x09])", RegexOptions.IgnoreCase + RegexOptions.Multiline)
                Dim regKey4 As New Regex("name[^=]*=([^;\n]*?)$(\r?\n^[\x20\x09]+([^;]+?)$)+", RegexOptions.IgnoreCase + RegexOptions.Multiline)

                mchKey = regKey1.Match(strHead)
                If mchKey.Value.Trim <> "" Then
                    strKey = mchKey.Groups(1).Value
                    strKey = strKey.Trim(";"c).Trim.Trim(ControlChars.Quote).Trim
                    _Name = Utility.Decode(strKey).Trim
                Else
                    mchKey = regKey2.Match(strHead)
                    If mchKey.Value.Trim <> "" Then
                        ' For the folded form, the first-line text, every middle continuation line
                        ' and the final line before ";" are concatenated with no separator before
                        ' quotes are trimmed and the result is decoded.
                        strKey = mchKey.Groups(1).Value & String.Concat(mchKey.Groups(2).Captures.Cast(Of Capture)().Select(Function(c) c.Value)) & mchKey.Groups(4).Value
                        strKey = strKey.Trim(";"c).Trim.Trim(ControlChars.Quote).Trim
                        _Name = Utility.Decode(strKey).Trim
                    Else
                        mchKey = regKey3.Match(strHead)
                        If mchKey.Value <> "" Then
                            strKey = mchKey.Groups(1).Value
                            strKey = strKey.Trim(";"c).Trim.Trim(ControlChars.Quote).Trim
                            _Name = Utility.Decode(strKey).Trim
                        Else
                            '第四種 name="=?...."
                            '            =?US-ASCII?Q?yes.doc?=""
                            mchKey = regKey4.Match(strHead)
                            If mchKey.Value <> "" Then
                                strKey = mchKey.Groups(1).Value
                                ' Unlike pattern 2, the continuation lines here are trimmed and
                                ' joined with single spaces onto the first-line text.
                                For X As Integer = 0 To mchKey.Groups(2).Captures.Count - 1
                                    strKey = strKey & " " & mchKey.Groups(2).Captures(X).Value.Trim()
                                Next
                                strKey = strKey.Trim(";"c).Trim.Trim(ControlChars.Quote).Trim
                                _Name = Utility.Decode(strKey).Trim
                            End If
                        End If
                    End If
                End If


                ' A ";" that survives decoding marks the end of the name; the rest is dropped and
                ' leftover quotes trimmed.
                Dim int1 As Integer = _Name.IndexOf(";")
                If int1 > -1 Then
                    _Name = _Name.Substring(0, int1).Trim.Trim(";"c).Trim(ControlChars.Quote)
                End If

                ' Each of \ / : * ? " < > | becomes "_", e.g. a:b.txt becomes a_b.txt, so the name
                ' can be used as a file name.
                Dim regKey0 As New Regex("[\\\/\:\*\?""\<\>\|]", RegexOptions.IgnoreCase)
                _Name = regKey0.Replace(_Name, "_")

            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("name in segment", ex.Message)
            End Try

            'NEW 設定習慣用的變數(傳輸編碼)
            Try
                I = strHead.IndexOf("Content-Transfer-Encoding:", StringComparison.CurrentCultureIgnoreCase)
                If I <> -1 Then '有找到Content-Transfer-Encoding關鍵字
                    ' The value runs from after the colon to the next LF, e.g.
                    ' "Content-Transfer-Encoding: base64" gives "base64"; this string is later
                    ' passed to Utility.DecodeMail for the body.
                    J = strHead.IndexOf(vbLf, I)
                    If J = -1 Then J = strHead.Length
                    K = J - (I + ("Content-Transfer-Encoding:").Length)
                    If K < 0 Then K = 0
                    strKey = strHead.Substring(I + ("Content-Transfer-Encoding:").Length, K)
                    _TransferEncoding = strKey.Trim 'Content-Transfer-Encoding字串
                End If
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("Content-Transfer-Encoding in segment", ex.Message)
            End Try

            'NEW 設定習慣用的變數(Disposition)
            Try
                regKey = New Regex("^Content-Disposition:(.+)\n", RegexOptions.IgnoreCase + RegexOptions.Multiline)
                mchKey = regKey.Match(strHead)
                I = mchKey.Value.IndexOf("Content-Disposition:", StringComparison.CurrentCultureIgnoreCase)
                If I <> -1 Then '有找到Content-Disposition關鍵字
                    ' Only the disposition type before the first ";" is kept, e.g.
                    ' "Content-Disposition: attachment; filename=a.txt" gives "attachment", the
                    ' exact value SegmentBodyAtt compares against.
                    J = mchKey.Value.IndexOf(";", I + ("Content-Disposition:").Length)
                    If J = -1 Then J = mchKey.Value.IndexOf("\r", I + ("Content-Disposition:").Length)
                    If J = -1 Then J = mchKey.Value.Length
                    K = J - (I + ("Content-Disposition:").Length)
                    If K < 0 Then K = 0
                    strKey = mchKey.Value.Substring(I + ("Content-Disposition:").Length, K)
                    _ContentDisposition = strKey.Trim 'Content-Disposition字串
                End If
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("Content-Disposition in segment", ex.Message)
            End Try

            '-------------------------------------------------------=============================================附件名稱Name、FileName
            Try
                'new說明:(^[\x20\x09]+([^;]+?)$)*(\r?\n?^[\x20\x09]+(.+?);) G和F的group比對結果一樣，只是處理方法不同
                Dim regKey1 As New Regex("filename[^=]*=([^;\n]+?);", RegexOptions.IgnoreCase + RegexOptions.Multiline)
                ' Same four-pattern fallback as for name, applied to the filename parameter and
                ' stored in _FileName.
                Dim regKey2 As New Regex("filename[^=]*=([^;\n]*?)$(\n?^[\x20\x09]+([^;]+?)$)*(\n^[\x20\x09]+([^;\n]+?);)", RegexOptions.IgnoreCase + RegexOptions.Multiline)
                Dim regKey3 As New Regex("filename[^=]*=([^;\n]+?)\n(?![\x20\x09])", RegexOptions.IgnoreCase + RegexOptions.Multiline)
                Dim regKey4 As New Regex("filename[^=]*=([^;\n]*?)$(\n^[\x20\x09]+([^;]+?)$)+", RegexOptions.IgnoreCase + RegexOptions.Multiline)

                mchKey = regKey1.Match(strHead)
                If mchKey.Value.Trim <> "" Then
                    strKey = mchKey.Groups(1).Value
                    strKey = strKey.Trim(";"c).Trim.Trim(ControlChars.Quote).Trim
                    _FileName = Utility.Decode(strKey).Trim
                Else

                    mchKey = regKey2.Match(strHead)
                    If mchKey.Value.Trim <> "" Then
                        strKey = mchKey.Groups(1).Value & String.Concat(mchKey.Groups(2).Captures.Cast(Of Capture)().Select(Function(c) c.Value)) & mchKey.Groups(4).Value
                        strKey = strKey.Trim(";"c).Trim.Trim(ControlChars.Quote).Trim
                        _FileName = Utility.Decode(strKey).Trim
                    Else

                        mchKey = regKey3.Match(strHead)
                        If mchKey.Value <> "" Then
                            strKey = mchKey.Groups(1).Value
                            strKey = strKey.Trim(";"c).Trim.Trim(ControlChars.Quote).Trim
                            _FileName = Utility.Decode(strKey).Trim
                        Else

                            '第四種 name="=?...."
                            '            =?US-ASCII?Q?yes.doc?=""
                            mchKey = regKey4.Match(strHead)
                            If mchKey.Value <> "" Then
                                strKey = mchKey.Groups(1).Value
                                For X As Integer = 0 To mchKey.Groups(2).Captures.Count - 1
                                    strKey = strKey & " " & mchKey.Groups(2).Captures(X).Value.Trim()
                                Next
                                strKey = strKey.Trim(";"c).Trim.Trim(ControlChars.Quote).Trim
                                _FileName = Utility.Decode(strKey).Trim
                            End If
                        End If
                    End If
                End If

                ' As with name, text from the first ";" on is dropped and characters not allowed
                ' in file names become "_".
                Dim int1 As Integer = _FileName.IndexOf(";")
                If int1 > -1 Then
                    _FileName = _FileName.Substring(0, int1).Trim.Trim(";"c).Trim(ControlChars.Quote)
                End If

                Dim regKey0 As New Regex("[\\\/\:\*\?""\<\>\|]", RegexOptions.IgnoreCase)
                _FileName = regKey0.Replace(_FileName, "_")

            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("filename in segment", ex.Message)
            End Try


            'NEW Content-ID
            Try
                I = strHead.IndexOf("Content-ID:", StringComparison.CurrentCultureIgnoreCase)
                If I <> -1 Then '有找到Content-ID關鍵字
                    ' strHead always ends with an LF, so a following LF is found; otherwise J is
                    ' the last index and the +1 below still reaches the end of the string.
                    J = strHead.IndexOf(vbLf, I)

                    If J = -1 Then J = strHead.Length - 1

                    ' The length includes the character at J; that LF is removed by Trim, e.g.
                    ' "Content-ID: <img1>" followed by LF gives "img1" once the angle brackets are
                    ' trimmed.
                    K = J - (I + ("Content-ID:").Length) + 1 '要再加1才會包含換行前的一個字
                    If K < 0 Then K = 0
                    strKey = strHead.Substring(I + ("Content-ID:").Length, K)
                    _ContentID = strKey.Trim().Trim("<"c).Trim(">"c) '完整的Content-ID字串
                End If
            Catch ex As Exception
                _Successed = False
                _ErrorMsg.Add("Content-ID in segment", ex.Message)
            End Try

        Else
            '設定UseHead = True 表示為信件主體
            _UseHead = True
            '將segment 轉成文字方便我們來parse
            '將bytsSeg先print成指定的charset編碼再轉成字串string
            strSegment = Utility.TecEncoding(strCharset, bytsSeg)

        End If

        '將Body轉成Segment中的文字
        Try

            ' In head mode the whole decoded text, trimmed, is the body.
            If blnHead Then
                _SegmentBody = TrimCrlf(strSegment.Trim)
            Else
                'segment的header與body分別是'\n\n' 來區分,找到之後將後面內容取出
                I = strSegment.IndexOf(vbLf + vbLf)
                ' The body is everything after the first blank line; when there is none, the whole
                ' segment text becomes the body.
                If I <> -1 Then
                    K = strSegment.Length - (I + (vbLf + vbLf).Length)
                    If K < 0 Then K = 0
                    strKey = strSegment.Substring(I + (vbLf + vbLf).Length, K)
                    _SegmentBody = TrimCrlf(strKey) 'Body完整內容 G
                Else
                    I = 0
                    strKey = strSegment.Substring(I, strSegment.Length)
                    _SegmentBody = TrimCrlf(strKey) 'Body完整內容 G

                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Strips trailing NUL characters first, then trailing LF characters. An empty string, or one
    ''' that becomes empty while trimming, makes Asc throw; the rethrown exception is swallowed by
    ''' the constructor's body step, leaving _SegmentBody empty.
    ''' </summary>
    Private Function TrimCrlf(ByVal str As String) As String
        Dim s As String = str
        Try
            '先把\0單傳去掉
            While (Asc(Right(s, 1))) = 0
                s = s.Substring(0, s.Length - 1)
            End While
            'BASE64編碼的話
            While Right(s, vbLf.Length) = vbLf
                s = s.Substring(0, s.Length - vbLf.Length)
            End While
        Catch ex As Exception
            Throw ex
        End Try

        Return s
    End Function

    Private Function funGetDecodeText(ByVal strValue As String) As String
        Dim strDecodeRes As String
        ' An encoded word such as =?charset?B?text?= splits on "?" into exactly five parts, and
        ' parts 1 to 3 (charset, encoding letter, encoded text) go to Utility.DecodeMail; any
        ' other part count returns the input unchanged.
        Dim strTmps() As String = strValue.Split("?"c)
        If strTmps.Length = 5 Then
            strDecodeRes = Utility.DecodeMail(strTmps(1), strTmps(2), strTmps(3))
        Else
            strDecodeRes = strValue
        End If

        Return strDecodeRes

    End Function

End Class
