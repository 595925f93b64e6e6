''' <summary>
''' One message of a remote batch, as RemoteSession.AddMessage records it.
''' </summary>
Public Class RemoteSessionMessage
    Public Type As String
    Public Message As String
    Public Explanation As String
    ''' <summary>
    ''' Number of the remote call that caused the message; 0 when no call did.
    ''' </summary>
    Public CallNumber As Integer
End Class
