' Parses one complete raw mail held as bytes into a parsed header and a flat collection of
' segments. The constructor splits the header from the body at the first pair of line feeds,
' parses the header with TMailHead, and then hands the body to GetSegment, which walks nested
' multipart parts depth first with an explicit stack. GetSegment uses SplitByBoundary to cut each
' multipart part into pieces and AddSegToCollection to turn each leaf piece into a TMailSegment.
' The header must be parsed first, because the outer boundary and content type come from it. The
' success flag and error dictionary start from the header's results, and each segment's results
' are merged into them.
Option Strict On
Imports System.Web

''' <summary>
''' 解析邮件实体（文件和邮件头），将解析好的数据放入邮件头类（TMailHead）和邮件段类（TMailSegment）之中
''' </summary>
''' <remarks>保证在程序入口时，邮件是全部完整的，实体可以为空（不包含邮件头），但不包含Boundary标识，否则解析会有异常</remarks>
Friend Class TMailEntity
    ''' <summary>
    ''' 传入要解析的邮件参数
    ''' </summary>
    ''' <param name="bytes">完整邮件的字节数组</param>
    ''' <remarks>邮件必须是完整的，没有完整的会有异常；允许实体不包含数据；实体不包含BoundaryLevel1的情况，会有异常</remarks>
    Public Sub New(ByVal bytes() As Byte)
        Try
            ' This shared value is cleared at the start of every parse, so a value left by an
            ' earlier mail is not carried into this one.
            Utility._CharsetTemp = ""
            '邮件头和内容的分隔符
            Dim byts() As Byte = {10, 10}
            '记录邮件头的索引
            Dim intHead As Int32 = 0
            '备份邮件数组内容
            _bytsMail = bytes
            '查找分隔符的索引
            intHead = Utility.FindIndex(_bytsMail, byts)
            '当找不到邮件头时
            If intHead < 0 Then
                '增加 10,10的长度
                ReDim Preserve _bytsMail(_bytsMail.Length + 1)
                '增加 二进制10
                _bytsMail(_bytsMail.Length - 1) = 10
                '增加 二进制10
                _bytsMail(_bytsMail.Length - 2) = 10
                ''先按原来的处理方法，不能直接加邮件头的长度，重新赋值 intHead
                intHead = _bytsMail.Length - 2
            End If

            ' The header buffer gets one byte more than the header itself, and that slot receives
            ' the line feed added below. For example, with the separator at index 100, the buffer
            ' is 101 bytes long, holding bytes 0 to 99 and then a 10.
            Dim bytstmp() As Byte = Nothing
            ReDim Preserve bytstmp(intHead)
            '获取邮件头字节数组
            Array.Copy(_bytsMail, bytstmp, intHead)
            '将邮件头字节数组追加二进制10，避免出现索引下标越界
            bytstmp(intHead) = 10
            _bytsHead = bytstmp
            '解析邮件头
            _TMailHead = New TMailHead(_bytsHead)
            '是否解析成功
            _Successed = _TMailHead.Successed
            '错误内容
            _ErrorMsg = _TMailHead.ErrorMsg
            '获取邮件内容字节数组
            ReDim Preserve _bytsBody(_bytsMail.Length - intHead - 1 - 2)
            ' The body starts after the two separator line feeds and runs to the end. A 500-byte
            ' mail with intHead 100 gives a 398-byte body copied from index 102. When no separator
            ' was found, intHead is length minus 2, so the body is empty and the block below is
            ' skipped.
            Array.Copy(_bytsMail, intHead + 2, _bytsBody, 0, _bytsBody.Length)
            '处理没有分隔符的邮件内容，遗漏最后一部分，也认为它是一个段
            If _bytsBody.Length > 0 Then
                '构造分隔符
                Dim strBoundary As String
                '分隔符的字节数组 BoundaryLevel1
                Dim bytsBoundary() As Byte

                '按照分隔符的分隔规则，分隔符的长度开始是 2 比正常的少2
                Dim intStartPos As Int32 = 0
                ' This is the closing marker that ends the outermost multipart body. If the header
                ' has no boundary it becomes four hyphens, but nothing is appended in that case.
                strBoundary = "--" & _TMailHead.BoundaryLevel1.Trim & "--"
                bytsBoundary = System.Text.Encoding.ASCII.GetBytes(strBoundary)

                ' The closing marker is searched for only near the end of the body, starting at
                ' length minus marker length minus 4. For a 1000-byte body and boundary "abc", the
                ' marker is 7 bytes and the search starts at 989. A body too short for that window
                ' counts as having no closing marker.
                If _bytsBody.Length - bytsBoundary.Length - 2 - 2 < 0 Then
                    intStartPos = -1
                Else
                    intStartPos = Utility.FindIndex(_bytsBody, bytsBoundary, _bytsBody.Length - bytsBoundary.Length - 2 - 2)
                End If

                If _TMailHead.BoundaryLevel1.Trim <> "" AndAlso intStartPos < 0 Then
                    Dim intLastBodyLen As Int32 = _bytsBody.Length
                    ' This appends two line feeds and the closing marker, so the last part has an
                    ' end marker to split against. A 1000-byte body with a 7-byte marker grows to
                    ' 1009 bytes, with the line feeds at 1000 and 1001 and the marker from 1002 to
                    ' 1008.
                    ReDim Preserve _bytsBody(intLastBodyLen - 1 + bytsBoundary.Length + 2)
                    Dim byt() As Byte = {10, 10}
                    Array.Copy(byt, 0, _bytsBody, intLastBodyLen, 2)
                    Array.Copy(bytsBoundary, 0, _bytsBody, intLastBodyLen + 2, bytsBoundary.Length)
                End If

                ' The descent starts at depth 0 with the top-level content type. For a
                ' non-multipart mail, the whole body becomes a single segment.
                GetSegment(_TMailHead.BoundaryLevel1.Trim, _TMailHead.ContentType, 0, _bytsBody)
            End If
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' GetSegment works through a stack instead of recursion. A multipart entry is split into child
    ''' entries that carry their own boundary and content type, and any other entry is stored as a
    ''' segment. The depth counter is only carried along and incremented here.
    ''' </summary>
    Private Sub GetSegment(ByVal strBoundary As String _
                           , ByVal strContentType As String _
                           , ByVal cnt As Int32 _
                           , ByVal byts() As Byte)
        Try
            Dim pending As New Stack(Of Tuple(Of String, String, Int32, Byte()))
            pending.Push(Tuple.Create(strBoundary, strContentType, cnt, byts))
            While pending.Count > 0
                Dim item As Tuple(Of String, String, Int32, Byte()) = pending.Pop()
                strBoundary = item.Item1
                strContentType = item.Item2
                cnt = item.Item3
                byts = item.Item4
                '处理嵌套
                If strContentType.ToLower.Trim = "multipart/mixed" Or _
                            strContentType.ToLower.Trim = "multipart/related" Or _
                            strContentType.ToLower.Trim = "multipart/alternative" Or _
                            strContentType.ToLower.Trim = "multipart/report" Then
                    ' Only the four multipart subtypes checked above, compared case-insensitively
                    ' after trimming, are split further. Any other type, including an empty one,
                    ' is treated as a leaf.
                    Dim reg As System.Text.RegularExpressions.Regex = Nothing
                    Dim mth As System.Text.RegularExpressions.Match = Nothing
                    Dim strContentTypeVal As String = String.Empty
                    Dim sIndex As Int32 = Nothing
                    Dim fIndex As Int32 = Nothing
                    Dim strBoundaryNext As String = String.Empty

                    Dim cltBytes As List(Of Byte())
                    '合并多部分邮件内容
                    cltBytes = SplitByBoundary(strBoundary, byts)
                    ' An empty list, as when the boundary is blank or never found, pushes no
                    ' children, so that part produces no segment.
                    If cltBytes Is Nothing = False Then
                        Dim strTmp As String = String.Empty
                        Dim children As New List(Of Tuple(Of String, String, Int32, Byte()))
                        For i As Int32 = 0 To cltBytes.Count - 1
                            ' A part without its own Content-Type starts with no type or boundary, not
                            ' with the ones of the part before it.
                            strContentTypeVal = String.Empty
                            strBoundaryNext = String.Empty
                            ''先去掉空行，再取邮件头
                            strTmp = System.Text.Encoding.GetEncoding("gb2312").GetString(cltBytes(i))
                            ' The part is decoded only to read its header text, and the raw bytes
                            ' are what get passed on. A part is treated as having a header only if
                            ' some line begins with "Content-Type:".
                            reg = New System.Text.RegularExpressions.Regex("^Content-Type:(.+\n)", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline)
                            mth = reg.Match(strTmp)
                            Dim sHead As String = String.Empty
                            ' The part header is the text before the first empty line. A line feed
                            ' is appended so that the boundary pattern below, which needs a
                            ' trailing line feed, can match on the last header line.
                            If mth.Success Then
                                '取第一个空行之前的邮件段
                                sHead = strTmp.Substring(0, strTmp.IndexOf(vbLf & vbLf))
                                ''追加结束行
                                sHead &= vbLf
                                reg = New System.Text.RegularExpressions.Regex("^Content-Type:(.+)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline)
                                mth = reg.Match(sHead)

                                ' The type value is cut from after "Content-Type:" up to the first
                                ' ";", else the first line feed, else the end. For example,
                                ' "Content-Type: multipart/alternative; boundary=x" yields
                                ' "multipart/alternative".
                                sIndex = mth.Value.IndexOf("Content-Type:", System.StringComparison.CurrentCultureIgnoreCase)
                                If sIndex <> -1 Then
                                    fIndex = mth.Value.IndexOf(";", sIndex + "Content-Type:".Length)
                                    If fIndex = -1 Then
                                        fIndex = mth.Value.IndexOf(vbLf, sIndex + "Content-Type:".Length)
                                    End If
                                    If fIndex = -1 Then
                                        fIndex = mth.Value.Length
                                    End If
                                    strContentTypeVal = mth.Value.Substring(sIndex + "Content-Type:".Length, fIndex - (sIndex + "Content-Type:".Length)).Trim
                                End If
                                ''读 BoundaryLevel2 的内容，作为 boundary 传入下一层处理
                                reg = New System.Text.RegularExpressions.Regex("boundary=(.+)\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline)
                                ' The boundary is taken as the rest of the line after "boundary=".
                                ' For example, `"b2"; charset=x` is cut at ";" to `"b2"`, and the
                                ' quotes are then stripped to give b2.
                                mth = reg.Match(sHead)
                                strBoundaryNext = mth.Groups(1).Value.Trim(ControlChars.Lf).Trim()
                                If strBoundaryNext.IndexOf(""";") > -1 Then
                                    strBoundaryNext = strBoundaryNext.Substring(0, strBoundaryNext.IndexOf(";"))
                                End If
                                If strBoundaryNext.StartsWith("""") Then
                                    strBoundaryNext = strBoundaryNext.Substring(1, strBoundaryNext.LastIndexOf("""") - 1)
                                End If
                            End If
                            '传入上一层（最外层）的 Content-Type 类型进行下一层处理，因为 Content-Type 不是 多部分的本身的类型，而是它包含的子类型
                            children.Add(Tuple.Create(strBoundaryNext, strContentTypeVal, cnt + 1, cltBytes(i)))
                        Next i
                        ' Children are pushed in reverse so they pop in their original order,
                        ' which keeps segments in document order.
                        For j As Int32 = children.Count - 1 To 0 Step -1
                            pending.Push(children(j))
                        Next j
                    End If
                Else
                    '处理段，邮件内容
                    Dim blnIsHead As Boolean = False
                    ' The flag is true only when the top-level mail header is not one of the four
                    ' multipart types. It depends on that header, not on this part's own type.
                    blnIsHead = _TMailHead.ContentType.ToLower.Trim <> "multipart/mixed" _
                                And _TMailHead.ContentType.ToLower.Trim <> "multipart/related" _
                                And _TMailHead.ContentType.ToLower.Trim <> "multipart/alternative" _
                                And _TMailHead.ContentType.ToLower.Trim <> "multipart/report"
                    ' A piece consisting of exactly two hyphens is skipped and produces no
                    ' segment.
                    If byts.Length = 2 AndAlso byts(0) = 45 AndAlso byts(1) = 45 Then

                    Else
                        AddSegToCollection(_CltTMailSeg, byts, blnIsHead)
                    End If

                End If
            End While
        Catch ex As System.Exception
            Throw ex
        End Try

    End Sub
    Private Function two2one(ByVal src(,) As Byte, ByVal dimension As Int32) As Byte()
        Dim dst() As Byte = Nothing
        Try
            ReDim Preserve dst(src.Rank - 1)
            Dim i As Int32 = 0
            For i = 0 To src.GetUpperBound(dimension) - 1
                dst(i) = src(dimension, i)
            Next
        Catch ex As System.Exception
            Throw ex
        End Try
        Return dst
    End Function
    ''' <summary>
    ''' The segment is parsed with the top-level header's charset. Dictionary.Add throws on a
    ''' duplicate error key, and that exception propagates out of the constructor.
    ''' </summary>
    Private Sub AddSegToCollection(ByVal clt As Collection, ByVal seg() As Byte, ByVal blnHead As Boolean)
        Dim mailSegment As TMailSegment
        Try
            mailSegment = New TMailSegment(seg, blnHead, _TMailHead.Charset)
            _Successed = _Successed AndAlso mailSegment.Successed
            For Each kv As KeyValuePair(Of String, String) In mailSegment.ErrorMsg
                _ErrorMsg.Add(kv.Key, kv.Value)
            Next
            _CltTMailSeg.Add(mailSegment)
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' 根据邮件的分隔符提取邮件内容
    ''' </summary>
    ''' <param name="strBoundary">邮件id 或者分隔符 在邮件分隔符的标识符</param>
    ''' <param name="byts">非base64编码的，已经解密的邮件内容字节</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SplitByBoundary(ByVal strBoundary As String, ByVal byts() As Byte) As List(Of Byte())

        ' SplitByBoundary returns the bytes between successive "--boundary" markers, without the
        ' markers themselves, and drops anything before the first marker. For example,
        ' "--b\nA\n--b\nB\n--b--\n" yields "\nA\n" and "\nB\n". The remaining "--\n" after the
        ' closing marker, which also begins with "--b", starts with hyphens and is therefore
        ' dropped.
        Dim cltParts As New List(Of Byte())
        Dim bytBoundary() As Byte
        Dim intStart As Int32
        Dim intEnd As Int32
        Try
            '邮件id 或者分隔符 存在的情况下    

            If strBoundary.Trim <> String.Empty Then
                intStart = 0
                intEnd = 0
                bytBoundary = System.Text.Encoding.UTF8.GetBytes("--" & strBoundary)
                intStart = Utility.FindIndex(byts, bytBoundary)
                If intStart = -1 Then
                    Return cltParts
                End If
                ' The search resumes just past the current marker, so the same marker is never
                ' found twice.
                intEnd = Utility.FindIndex(byts, bytBoundary, intStart + bytBoundary.Length)

                While intEnd <> -1
                    Dim bytsTmp(intEnd - (intStart + bytBoundary.Length) - 1) As Byte
                    Array.Copy(byts, intStart + bytBoundary.Length, bytsTmp, 0, intEnd - (intStart + bytBoundary.Length))
                    cltParts.Add(bytsTmp)
                    '将结束位置给开始位置，查找下一个元素
                    intStart = intEnd
                    intEnd = Utility.FindIndex(byts, bytBoundary, intStart + bytBoundary.Length)

                End While
                ''添加最后一部分
                If intEnd = -1 AndAlso intStart > -1 Then
                    ' After the last marker, the rest is kept only if more than two bytes
                    ' follow it and they do not start with "--". A closing marker's "--", with
                    ' the line feeds after it in a nested part, is therefore dropped.
                    If intStart + bytBoundary.Length + 2 < byts.Length AndAlso Not (byts(intStart + bytBoundary.Length) = 45 AndAlso byts(intStart + bytBoundary.Length + 1) = 45) Then
                        Dim bytsTmp(byts.Length - (intStart + bytBoundary.Length) - 1) As Byte
                        Array.Copy(byts, intStart + bytBoundary.Length, bytsTmp, 0, byts.Length - (intStart + bytBoundary.Length))
                        cltParts.Add(bytsTmp)
                    End If
                End If
            End If

        Catch ex As System.Exception
            Throw ex
        End Try
        Return cltParts
    End Function
    ''' <summary>
    ''' 表示解析成功或者失败
    ''' </summary>
    ''' <remarks></remarks>
    Private _Successed As Boolean = True
    ''' <summary>
    ''' 表示解析成功或者失败
    ''' </summary>
    Public ReadOnly Property Successed() As Boolean
        Get
            Return _Successed
        End Get
    End Property
    ''' <summary>
    ''' 邮件解析过程中错误提示内容
    ''' </summary>
    ''' <remarks></remarks>
    Private _ErrorMsg As New Dictionary(Of String, String)
    ''' <summary>
    ''' 邮件解析过程中错误提示内容
    ''' </summary>
    Public ReadOnly Property ErrorMsg() As Dictionary(Of String, String)
        Get
            Return _ErrorMsg
        End Get
    End Property


    Private _MailHead As String = String.Empty
    Private _Mail As String = String.Empty
    Private _TMailHead As TMailHead = Nothing
    ''' <summary>
    ''' This is a Visual Basic Collection and is indexed from 1. It holds the segments in
    ''' depth-first document order.
    ''' </summary>
    Private _CltTMailSeg As New Collection
    Private _BoundaryLevel2 As String = String.Empty
    Private _BoundaryLevel3 As String = String.Empty

    ''' <summary>
    ''' This refers to the array passed in, unless no separator was found. In that case it refers to
    ''' an array lengthened by two line feeds.
    ''' </summary>
    Private _bytsMail() As Byte
    Private _bytsHead() As Byte
    ''' <summary>
    ''' The body may end with a closing marker that the constructor appended, so it can differ from
    ''' the tail of BytsMail.
    ''' </summary>
    Private _bytsBody() As Byte

    Public ReadOnly Property BytsMail() As Byte()
        Get
            Return _bytsMail
        End Get
    End Property
    Public ReadOnly Property BytsHead() As Byte()
        Get
            Return _bytsHead
        End Get
    End Property
    Public ReadOnly Property BytsBody() As Byte()
        Get
            Return _bytsBody
        End Get
    End Property
    ''' <summary>
    ''' 获得邮件头
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TMailHead() As TMailHead
        Get
            Return _TMailHead
        End Get
    End Property
    ''' <summary>
    ''' 获得邮件段的集合，一个邮件段相当于一个邮件
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CltTMailSeg() As Collection
        Get
            Return _CltTMailSeg
        End Get
    End Property

End Class
