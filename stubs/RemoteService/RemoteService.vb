' Stand-in for the remote service that RemoteSession talks to, for trying and testing the client
' here. It keeps exports per session and answers imports and remote calls in the reply format
' that RemoteSession reads; its remote methods have no logic and are only accepted.
' Command line: <port> <user>:<password> [<method> ...]

Public Class Service
    Private listener As New HttpListener
    Private user As String
    Private password As String
    Private methods() As String
    ''' <summary>
    ''' The exports of each open session, by session id and then by name.
    ''' </summary>
    Public ReadOnly Sessions As New Dictionary(Of String, Dictionary(Of String, String))

    Public Sub New(ByVal user As String, ByVal password As String, ByVal methods() As String)
        Me.user = user
        Me.password = password
        Me.methods = methods
    End Sub

    ''' <summary>
    ''' Starts answering on http://127.0.0.1:port/programs/smaragd.dll, one request at a time.
    ''' </summary>
    Public Sub Start(ByVal port As Integer)
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/programs/smaragd.dll/")
        listener.Start()
        Dim t As New System.Threading.Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Serve()
        Do While listener.IsListening
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Dim form As Specialized.NameValueCollection
                Using r As New IO.StreamReader(ctx.Request.InputStream)
                    form = HttpUtility.ParseQueryString(r.ReadToEnd())
                End Using
                Dim reply() As Byte = Encoding.UTF8.GetBytes(Answer(form))
                ctx.Response.OutputStream.Write(reply, 0, reply.Length)
                ctx.Response.Close()
            Catch ex As IO.IOException
                ' A client that went away, such as one whose process ended right after an
                ' asynchronous logoff, gets no answer.
            End Try
        Loop
    End Sub

    Private Function Answer(ByVal form As Specialized.NameValueCollection) As String
        Select Case form("MfcISAPICommand")
            Case "rlogon"
                If form("user") <> user OrElse form("password") <> password Then Return "Error: wrong user or password"
                Dim id As String = Guid.NewGuid().ToString("N")
                Sessions(id) = New Dictionary(Of String, String)
                Return id
            Case "execute"
                If Not Sessions.ContainsKey(form("sessionid")) Then Return "Error: unknown session id"
                Dim params As String = form("params")
                If Not params.StartsWith("url:vbremote;") Then Return "Error: not a vbremote batch"
                Return "ok:" & Execute(Sessions(form("sessionid")), params.Substring(13))
            Case "logoff"
                Sessions.Remove(form("sessionid"))
                Return ""
        End Select
        Return "Error: unknown command"
    End Function

    ''' <summary>
    ''' Runs a batch of exp:, imp: and rcl: statements and gives the reply's statements.
    ''' </summary>
    Private Function Execute(ByVal exports As Dictionary(Of String, String), ByVal batch As String) As String
        Dim reply As New List(Of String)
        Dim callnumber As Integer = 0
        For Each statement As String In batch.Split(";"c)
            Dim eq As Integer = statement.IndexOf("=")
            If statement.StartsWith("exp:") Then
                exports(statement.Substring(4, eq - 4)) = statement.Substring(eq + 1)
            ElseIf statement.StartsWith("imp:") Then
                ' imp:<name>=<id>.<type>:<fields>
                Dim name As String = statement.Substring(4, eq - 4)
                Dim target As String = statement.Substring(eq + 1)
                Dim id As String = target.Substring(0, target.IndexOf("."))
                Dim fieldlist As String = target.Substring(target.IndexOf(":") + 1)
                If exports.ContainsKey(name) Then
                    reply.Add("imp:" & id & "." & name & "=" & Fields(exports(name), fieldlist))
                Else
                    reply.Add(Message("Import failed: nothing exported as " & name, "", 0))
                End If
            ElseIf statement.StartsWith("rcl:") Then
                callnumber += 1
                Dim method As String = statement.Substring(4)
                If Array.IndexOf(methods, method) < 0 Then
                    reply.Add(Message("Unknown remote method " & method, "Known methods: " & String.Join(", ", methods), callnumber))
                End If
            End If
        Next
        Return String.Join(";", reply)
    End Function

    ''' <summary>
    ''' The exported values of the listed fields only. An object's values are pairs name=value; a
    ''' list's are foldersize=N followed by N values for each column, the first as name=value.
    ''' </summary>
    Private Function Fields(ByVal values As String, ByVal fieldlist As String) As String
        Dim result As New StringBuilder
        Dim rows As Integer = 1
        If values.StartsWith("foldersize=") Then
            Dim size As String = values.Substring(0, values.IndexOf(",") + 1)
            rows = CInt(size.Substring(11, size.Length - 12))
            result.Append(size)
            values = values.Substring(size.Length)
        End If
        Dim wanted() As String = fieldlist.ToLower.Split(","c)
        Dim items() As String = values.Split(","c)
        For column As Integer = 0 To If(rows = 0, 0, items.Length \ rows) - 1
            If Array.IndexOf(wanted, items(column * rows).Split("="c)(0)) >= 0 Then
                For row As Integer = 0 To rows - 1
                    result.Append(items(column * rows + row)).Append(",")
                Next
            End If
        Next
        Return result.ToString
    End Function

    Private Function Message(ByVal text As String, ByVal explanation As String, ByVal callnumber As Integer) As String
        Return "msg:E," & Escape(text) & "," & Escape(explanation) & "," & callnumber
    End Function

    Private Function Escape(ByVal text As String) As String
        Return text.Replace(",", "&[comma]").Replace(";", "&[semicolon]")
    End Function
End Class

Module Program
    Sub Main(ByVal args() As String)
        If args.Length < 2 OrElse Not args(1).Contains(":") Then
            Console.WriteLine("usage: RemoteService <port> <user>:<password> [<method> ...]")
            Environment.Exit(2)
        End If
        Dim login() As String = args(1).Split(New Char() {":"c}, 2)
        Dim methods(args.Length - 3) As String
        Array.Copy(args, 2, methods, 0, methods.Length)
        Dim service As New Service(login(0), login(1), methods)
        service.Start(CInt(args(0)))
        Console.WriteLine("Remote service stand-in listening on http://127.0.0.1:" & args(0) & "/programs/smaragd.dll")
        System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
    End Sub
End Module
