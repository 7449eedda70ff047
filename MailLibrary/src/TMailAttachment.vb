''' <summary>
''' Holds one attachment's name, file name, inline flag, content ID and raw bytes, with Size derived
''' from the bytes.
''' </summary>
Public Class TMailAttachment
	Private _strName As String = ""
	Private _strFileName As String = ""
       Private _IsInline As Boolean = False
       Private _ContentID As String = ""
	Private _bytFileBody As Byte()

	''' <summary>
	''' Friend, so only code in this assembly can create attachments.
	''' </summary>
	Friend Sub New()
	End Sub
       ''' <summary>
       ''' ContentID and IsInline are stored independently; nothing here checks that they agree.
       ''' </summary>
       Public Property ContentID() As String

           Get

               Return _ContentID

           End Get
           Set(ByVal value As String)

               _ContentID = value

           End Set

       End Property
       Public Property IsInline() As Boolean

           Get

               Return _IsInline

           End Get
           Set(ByVal value As Boolean)

               _IsInline = value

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
	Public Property FileName() As String

		Get

			Return _strFileName

		End Get
		Set(ByVal value As String)

			_strFileName = value

		End Set

	End Property
	''' <summary>
	''' Attachment bytes.
	''' </summary>
	Public Property FileBody() As Byte()

		Get

			Return _bytFileBody

		End Get
		Set(ByVal value As Byte())

			_bytFileBody = value

		End Set

	End Property
	''' <summary>
	''' Returns 0 for both a Nothing and an empty body, so callers need no null check.
	''' </summary>
	Public ReadOnly Property Size() As Integer
		Get

			If _bytFileBody IsNot Nothing AndAlso _bytFileBody.Length > 0 Then

				Return _bytFileBody.Length

			Else

				Return 0

			End If

		End Get
	End Property

End Class
