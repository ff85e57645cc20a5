''' <summary>
''' State of the password resets whose results are held in the local ResetResults table because
''' the API could not be reached.
''' </summary>
Public Module ResetsTracking
    Public ResetsInProgress As Boolean = False
    ' The elapsed time of the run whose results are held locally
    Public ElapsedTime As String = ""
End Module
