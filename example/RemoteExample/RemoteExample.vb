' Logs in to the remote service, exports a customer and its order lines, calls a remote method,
' imports both back and prints what came back.
' Command line: <url of the service> <user> <password>

Public Class Customer
    Public Property id As Integer
    Public Property name As String
    Public Property since As Date
End Class

Public Class OrderLine
    Public Property item As String
    Public Property quantity As Integer
    Public Property shipped As Boolean
    ' The import of a list makes each further row as a clone of the row before it.
    Public Function Clone() As Object
        Return MemberwiseClone()
    End Function
End Class

Module Program
    Sub Main(ByVal args() As String)
        Dim remote As New RemoteSession(args(0))
        If Not remote.Login(args(1), args(2)) Then
            Console.WriteLine(remote.Messages(0).Message & ": " & remote.Messages(0).Explanation)
            Environment.Exit(1)
        End If

        remote.Export(New Customer With {.id = 7, .name = "Miller, Smith & Co", .since = New Date(2024, 3, 1)}, "customer")
        remote.Export(New List(Of OrderLine) From {
            New OrderLine With {.item = "bolt", .quantity = 100, .shipped = True},
            New OrderLine With {.item = "nut", .quantity = 100, .shipped = False},
            New OrderLine With {.item = "washer", .quantity = 250, .shipped = False}}, "lines")
        remote.RemoteCall("checkorder")
        Dim customer As New Customer
        Dim lines As New List(Of OrderLine)
        remote.Import(customer, "customer")
        remote.Import(lines, "lines")
        Console.WriteLine("Execute: " & remote.Execute())

        Console.WriteLine("customer: " & customer.id & ", " & customer.name & ", " & customer.since.ToString("yyyy-MM-dd"))
        For Each line As OrderLine In lines
            Console.WriteLine("line: " & line.item & ", " & line.quantity & ", shipped " & line.shipped)
        Next
        Console.WriteLine(remote.Messages.Length & " message(s)")
        For Each m As RemoteSessionMessage In remote.Messages
            Console.WriteLine(m.Type & " " & m.CallNumber & ": " & m.Message & " (" & m.Explanation & ")")
        Next
        remote.Logoff()
    End Sub
End Module
