''' <summary>
''' SMTP工作过程中产生的异常。
''' </summary>
Public Class SMTPException
    Inherits Exception

    ''' <summary>
    ''' The message goes straight to Exception, so a null or empty one is kept as given, unlike the
    ''' IO exceptions below.
    ''' </summary>
    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class

''' <summary>
''' POP3工作过程中产生的异常。
''' </summary>
Public Class POP3Exception
    Inherits Exception

    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub
End Class


''' <summary>
''' 在读取时却读到0长度的数据。
''' </summary>
Public Class ReadNothingIOException
    Inherits IO.IOException

    ''' <summary>
    ''' Fallback message used by both constructors of this class.
    ''' </summary>
    Private Shared defaultMsg As String = "读取了0长度的数据。"

    Public Sub New()
        MyBase.New(defaultMsg)
    End Sub

    Public Sub New(ByVal msg As String)
        ' Null or empty input falls back to the default, so Message is never empty.
        MyBase.New(If(String.IsNullOrEmpty(msg), defaultMsg, msg))
    End Sub

End Class

''' <summary>
''' IO读取被强制停止。
''' </summary>
Public Class MandatoryStopIOException
    Inherits IO.IOException

    Private Shared defaultMsg As String = "被强制停止。"

    Public Sub New()
        MyBase.New(defaultMsg)
    End Sub

    Public Sub New(ByVal msg As String)
        MyBase.New(If(String.IsNullOrEmpty(msg), defaultMsg, msg))
    End Sub

End Class

''' <summary>
''' 连接或读取时出现异常。
''' </summary>
Public Class NetworkException
    Inherits IO.IOException

    ''' <summary>
    ''' Placeholder {0} receives the host and {1} the port, filled in by the constructor below.
    ''' </summary>
    Private Shared defaultMsg As String = "和 主机：{0}，端口：{1} 的连接出现异常，网络处理已经中断。"
    Public Sub New(ByVal hostNameOrIPAddress As String, ByVal port As Integer)
        MyBase.New(String.Format(defaultMsg, hostNameOrIPAddress, port.ToString()))
    End Sub

End Class
