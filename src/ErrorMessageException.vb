''' <summary>
''' Thrown by SmaragdBridge.ErrorMessage. CallByName catches it and shows msgtext and
''' msgexplanation through the host; the exception's own message is the message id.
''' </summary>
Public Class ErrorMessageException
    Inherits Exception
    Friend msgtext As String
    Friend msgexplanation As String

    Public Sub New(ByVal msgid As String, ByVal msgtext As String, ByVal msgexplanation As String)
        MyBase.New(msgid)
        Me.msgtext = msgtext
        Me.msgexplanation = msgexplanation
    End Sub
End Class
