''' <summary>
''' Integer-coded modes and disposition types start at 1, leaving zero unnamed; State is visible
''' only within its assembly.
''' </summary>
Public Enum ActionMode As Integer
    ManualAction = 1
    AutomaticAction = 2
End Enum
Public Enum SendingMode As Integer
    MDNSentManually = 1
    MDNSentAutomatically = 2
End Enum

Public Enum DispositionType As Integer
    Displayed = 1
    Deleted = 2
End Enum
Friend Enum State
    Accepting
    Rejected
    Accepted
End Enum
