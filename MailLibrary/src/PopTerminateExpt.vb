''' <summary>
''' Exception type adding nothing to Exception; only its type distinguishes it.
''' </summary>
Public Class PopTerminateExpt
    Inherits Exception
End Class
