''' <summary>
''' Holds one inline resource of a message: its name, content ID, raw bytes and a flag, each kept in
''' a private field behind a property. The constructor is Friend, so only code in the same assembly
''' creates instances; TMailMessage makes one for each inline segment and sets Name, ContentID and
''' FileBody.
''' </summary>
Public Class TMailInlineRes
    Inherits Object
    Friend Sub New()
        MyBase.New()
    End Sub
    Private _strName As String = ""
    Private _strContentID As String = ""
    Private _IsAttachment As Boolean = False
    Private _bytFileBody As Byte()

    Public Property IsAttachment() As String
        Get
            Return _IsAttachment
        End Get
        Set(ByVal value As String)
            _IsAttachment = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _strName
        End Get
        Set(ByVal value As String)
            _strName = value
        End Set
    End Property
    Public Property ContentID() As String
        Get
            Return _strContentID
        End Get
        Set(ByVal value As String)
            _strContentID = value
        End Set
    End Property

    Public Property FileBody() As Byte()
        Get
            Return _bytFileBody
        End Get
        Set(ByVal value As Byte())
            _bytFileBody = value
        End Set
    End Property
    ''' <summary>
    ''' Size is the body length, or 0 when no body has been set or the array is empty.
    ''' </summary>
    Public ReadOnly Property Size() As Integer
        Get
            If _bytFileBody IsNot Nothing AndAlso _bytFileBody.Length > 0 Then
                Return _bytFileBody.Length
            End If
            Return 0
        End Get
    End Property
End Class
