''' <summary>
''' The user's session. Each Factory holds one, and the first object created through it hands it
''' to Any.UserSession.
''' </summary>
Public Class session
End Class
