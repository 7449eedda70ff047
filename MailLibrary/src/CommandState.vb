' Holds a command's name, state and description as plain settable properties.
Imports System

Friend Class CommandState
    Public Property CommandName As String

    Public Property State As String

    Public Property Description As String

    Public Sub New(commandName As String, information As String)
    End Sub
End Class
