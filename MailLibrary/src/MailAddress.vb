Imports System.Collections.Generic

''' <summary>
''' 邮箱地址，+备注名
''' </summary>
Public Class MailAddress
    ''' <summary>
    ''' 显示出来的个人名义，必须是有效的字符串，不能有回车换行，不能有中文双引号。
    ''' </summary>
    Public Property DisplayName As String

    ''' <summary>
    ''' 显示的地址，必须是有效的邮箱地址。
    ''' </summary>
    ''' <remarks>请不要+&lt;与&gt;和"。</remarks>
    Public Property Address As String

    ''' <summary>
    ''' 邮箱账户名字。不包含@及其后面的部分。
    ''' </summary>
    Public Property User As String

    ''' <summary>
    ''' 邮箱所在主机。不包含@及其前面的部分。
    ''' </summary>
    Public Property Host As String

    ''' <summary>
    ''' 根据给定的字符串，来创建并初始化邮箱地址，+备注名
    ''' </summary>
    ''' <param name="address">邮箱地址。</param>
    ''' <param name="displayName">邮箱地址的备注名。</param>
    Public Sub New(ByVal address As String, ByVal displayName As String)
        ' displayName must not be Nothing, or Replace throws; underscores become spaces, so
        ' "A_B" shows as "A B".
        Me.DisplayName = displayName.Replace("_", " ")
        If Not String.IsNullOrEmpty(address) Then
            ' For example <"a@b"> loses the angle brackets, then the quotes, and becomes a@b.
            ' Address stays Nothing for empty input.
            Me.Address = address.TrimStart("<"c).TrimEnd(">"c).Trim(""""c).Trim("'"c)
        End If

        ' Splits at the first @, so "a@b@c" gives User "a" and Host "b@c". Without an @, both
        ' stay Nothing.
        If Not String.IsNullOrEmpty(Me.Address) AndAlso Me.Address.IndexOf("@") > -1 Then
            User = Me.Address.Substring(0, Me.Address.IndexOf("@"))
            Host = Me.Address.Substring(Me.Address.IndexOf("@") + 1)
        End If
    End Sub

    ''' <summary>
    ''' Lets the header parser build a checked System.Net.Mail.MailAddress, which throws on an
    ''' empty or malformed address, and store it as this library's own MailAddress.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal address As System.Net.Mail.MailAddress) As MailAddress
        Return New MailAddress(address.Address, address.DisplayName)
    End Operator

End Class

''' <summary>
''' 邮箱地址集合。
''' </summary>
Public Class MailAddressCollection
    Inherits List(Of MailAddress)
End Class
