' Turns a semicolon-separated disposition string into three enum settings: action mode, sending
' mode and disposition type. The first segment is split on a slash and gives the action and
' sending modes. The first slash part of the second segment gives the type. Each setting is picked
' by one case-insensitive, trimmed exact match, and any other text falls to the alternative value.
Imports System

Public Class Disposition
    ''' <summary>
    ''' Disposition Action Modes
    ''' </summary>
    Public Property ActionMode As MailLibrary.ActionMode


    ''' <summary>
    ''' Disposition Sending Modes
    ''' </summary>
    Public Property SendingMode As MailLibrary.SendingMode
    ''' <summary>
    ''' Disposition Type
    ''' </summary>
    Public Property DispositionType As MailLibrary.DispositionType

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Constructs disposition by passing a string
    ''' </summary>
    Public Sub New(disposition As String)
        Dim lines = disposition.Split(";"c)

        ' Without a semicolon, all three properties keep their default enum values.
        If lines.Length > 1 Then
            Dim line0 = lines(0).Split("/"c)
            Dim line1 = lines(1).Split("/"c)

            If line0(0).ToLower.Trim = "manual-action" Then
                Me.ActionMode = MailLibrary.ActionMode.ManualAction
            Else
                Me.ActionMode = MailLibrary.ActionMode.AutomaticAction
            End If

            If line0(1).ToLower.Trim = "mdn-sent-manually" Then
                Me.SendingMode = MailLibrary.SendingMode.MDNSentManually
            Else
                Me.SendingMode = MailLibrary.SendingMode.MDNSentAutomatically
            End If

            ' Example: "manual-action/MDN-sent-manually; displayed" gives ManualAction,
            ' MDNSentManually and Displayed.
            If line1(0).ToLower.Trim = "displayed" Then
                Me.DispositionType = MailLibrary.DispositionType.Displayed
            Else
                Me.DispositionType = MailLibrary.DispositionType.Deleted
            End If
        End If
    End Sub
End Class
