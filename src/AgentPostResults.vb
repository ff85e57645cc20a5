''' <summary>
''' The JSON body that a job posts back: its results as hex text of AES-encrypted JSON, and how long
''' the run took.
''' </summary>
Public Class AgentPostResults
    Public Property EncryptedData As String
    Public Property ElapsedTime As String
End Class
