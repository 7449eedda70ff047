Imports System
Imports System.Linq

Public Class Address
    ''' <summary>
    ''' Address type,including from、to、cc
    ''' </summary>
    Public Property AddressType As String

    ''' <summary>
    ''' Specific address
    ''' </summary>
    Public Property AddressSpecification As String

    ''' <summary>
    ''' Constructs an address
    ''' </summary>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Constructs an address, you need to provide the address string.
    ''' </summary>
    Public Sub New(address As String)
        ' Splits at the first semicolon, so "to; a@b" gives type "to" and address "a@b". Without a
        ' semicolon Substring throws.
        Dim semicolonIndex = address.IndexOf(";")
        Me.AddressType = address.Substring(0, semicolonIndex).Replace(vbLf, "").Trim
        Me.AddressSpecification = address.Substring(semicolonIndex + 1).Replace(vbLf, "").Trim
    End Sub
End Class
