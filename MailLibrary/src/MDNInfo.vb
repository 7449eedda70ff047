' Parses the body of a read-receipt report into properties using one case-insensitive regular
' expression that finds each known field name followed by a colon and captures its value. The
' captured value includes continuation lines that begin with whitespace. Each match is routed by
' name to one property, and the Original-Recipient, Final-Recipient and Disposition values go to
' the string constructors of Address and Disposition. A field that appears twice keeps its last
' value, and a field that never appears keeps its default.
Imports System.Text.RegularExpressions

''' <summary>
''' 阅读回执信息类。
''' 这里并没有严格按照RFC标准来拆分所有字段，实现了一个最简的模式。
''' </summary>
Public Class MDNInfo
    ''' <summary>
    ''' 报告反馈的用户代理名称。
    ''' </summary>
    Public Property ReportingUA As String

    ''' <summary>
    ''' MDN网关信息。
    ''' </summary>
    Public Property MDNGateway As String

    ''' <summary>
    ''' 原始收件人路由地址。
    ''' </summary>
    Public Property OriginalRecipient As New Address

    ''' <summary>
    ''' 作为回执反馈的收件人地址。
    ''' </summary>
    Public Property FinalRecipient As New Address

    ''' <summary>
    ''' 原邮件的标识符。
    ''' </summary>
    Public Property OriginalMessageID As String

    Public Property Disposition As New Disposition

    Public Property Failures As String

    Public Property Errors As String

    Public Property Warnings As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Parses the content at once; the parameterless constructor keeps the default Address and
    ''' Disposition instances.
    ''' </summary>
    Public Sub New(ByVal content As String)
        Me.initFields(content)
    End Sub

    ''' <summary>
    ''' 根据MDN消息的实体内容获取各个字段。
    ''' </summary>
    ''' <param name="content">完整的正文消息。</param>
    ''' <remarks>不能保证正确。</remarks>
    Private Sub initFields(ByVal content As String)
        ' The value group takes a newline only when whitespace follows it, so "Disposition: a/\n
        ' b" captures " a/\n b" as one value, while a newline followed by a letter ends the value.
        ' Leading spaces after the colon are kept.
        Dim regx As New Regex("(Reporting-UA|MDN-Gateway|Original-Recipient|Final-Recipient|Original-Message-ID|Disposition|Failure|Error|Warning)\:((?:\n(?=\s)|[^\n])*)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Try
            For Each m As Match In regx.Matches(content)

                If String.Equals(m.Groups(1).Value, "Reporting-UA", StringComparison.OrdinalIgnoreCase) Then
                    ' Removing line feeds joins folded lines; MDN-Gateway at the next branch
                    ' stores its value as captured instead.
                    Me.ReportingUA = m.Groups(2).Value.Replace(vbLf, "")
                ElseIf String.Equals(m.Groups(1).Value, "MDN-Gateway", StringComparison.OrdinalIgnoreCase) Then
                    Me.MDNGateway = m.Groups(2).Value
                ElseIf String.Equals(m.Groups(1).Value, "Original-Recipient", StringComparison.OrdinalIgnoreCase) Then
                    Me.OriginalRecipient = New Address(m.Groups(2).Value.Replace(vbLf, ""))
                ElseIf String.Equals(m.Groups(1).Value, "Final-Recipient", StringComparison.OrdinalIgnoreCase) Then
                    Me.FinalRecipient = New Address(m.Groups(2).Value.Replace(vbLf, ""))
                ElseIf String.Equals(m.Groups(1).Value, "Original-Message-ID", StringComparison.OrdinalIgnoreCase) Then
                    Me.OriginalMessageID = m.Groups(2).Value.Replace(vbLf, "")
                ElseIf String.Equals(m.Groups(1).Value, "Disposition", StringComparison.OrdinalIgnoreCase) Then
                    Me.Disposition = New Disposition(m.Groups(2).Value.Replace(vbLf, ""))
                ElseIf String.Equals(m.Groups(1).Value, "Failure", StringComparison.OrdinalIgnoreCase) Then
                    Me.Failures = m.Groups(2).Value.Replace(vbLf, "")
                ElseIf String.Equals(m.Groups(1).Value, "Error", StringComparison.OrdinalIgnoreCase) Then
                    Me.Errors = m.Groups(2).Value.Replace(vbLf, "")
                ElseIf String.Equals(m.Groups(1).Value, "Warning", StringComparison.OrdinalIgnoreCase) Then
                    Me.Warnings = m.Groups(2).Value.Replace(vbLf, "")
                End If

            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

End Class
