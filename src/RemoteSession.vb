Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Web

Public Class RemoteSession
    Private uri As System.Uri
    Private root As String
    Private sessionid As String = ""
    Private user As String = ""
    Private password As String = ""
    Private options As String = ""
    Private webclient As System.Net.WebClient
    Private msg As System.Text.StringBuilder
    Public Messages() As RemoteSessionMessage
    Public Importlist As New List(Of Object)
    Public S10active As Boolean = True

    Private Declare Function S10outremote Lib "smaragdwork.exe" Alias "S10outremote" (ByVal url As IntPtr, ByVal pmsg As IntPtr) As IntPtr
    Private Declare Function S10inremote Lib "smaragdwork.exe" Alias "S10inremote" (ByVal url As IntPtr, ByVal input As IntPtr) As Integer
    Private Declare Function S10messagesremote Lib "smaragdwork.exe" Alias "S10messagesremote" (ByVal index As Integer, ByVal part As Integer) As IntPtr


    ''' <summary>
    ''' Checks whether there is an error message in the list of messages.
    ''' </summary>
    ''' <returns>Boolean: yes if there is at least one message of type "E"</returns>
    Public Function AnyErrorMessage() As Boolean
        Dim m As RemoteSessionMessage
        For Each m In Messages
            If m.Type = "E" Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Checks whether there is any message in the list of messages.
    ''' </summary>
    ''' <returns>Boolean: yes if there is at least one message </returns>
    Public Function AnyMessage() As Boolean
        Return Messages.Length > 0
    End Function

    ''' <summary>
    ''' (Local use)
    ''' </summary>
    ''' <param name="type">message type</param>
    ''' <param name="message">message text</param>
    ''' <param name="explanation">message explanation</param>
    ''' <param name="callnumber">number of nested call statment which caused this message to appear</param>
    ''' <remarks>Add an arbitrary message to the message list</remarks>
    Private Sub AddMessage(ByVal type As String, ByVal message As String, ByVal explanation As String, ByVal callnumber As Integer)
        ' Messages must not be Nothing. The constructor, Login, Execute and Reset all set it
        ' to an empty array.
        Dim oldmessagesize As Integer = Messages.Length

        ' ReDim Preserve with the old length as upper bound grows the array by one. A length
        ' of 2 becomes bounds 0..2, and the new message goes to index 2.
        ReDim Preserve Messages(oldmessagesize)
        Dim m As New RemoteSessionMessage
        Messages(oldmessagesize) = m

        m.Type = type
        m.Message = message
        m.Explanation = explanation
        m.CallNumber = callnumber
    End Sub

    ''' <summary>
    ''' (Local use)
    ''' </summary>
    ''' <remarks>Read the list of messages from the SMARAGD client dll and merge it with the list of messages. 
    ''' Called after each successfull command execution.</remarks>
    Private Sub ReadRemoteMessages()
        Dim pStrValue As IntPtr
        ' The list is rebuilt from the helper's messages, replacing any earlier ones.
        ReDim Messages(-1)

        ' Helper indices start at 1. Part 1 is the type, 2 the text, 3 the explanation and 4
        ' the call number. A null type ends the list.
        For i = 1 To Integer.MaxValue
            Dim t, ms, ex, cn As String

            pStrValue = S10messagesremote(i, 1)
            If pStrValue = 0 Then
                ' Index 0 tells the helper to release its message storage. It is reached only
                ' after the last message.
                S10messagesremote(0, 1)  'cleanup memory
                Return
            End If
            t = Marshal.PtrToStringBSTR(pStrValue)

            pStrValue = S10messagesremote(i, 2)
            If pStrValue = 0 Then
                ms = ""
            Else
                ms = Marshal.PtrToStringBSTR(pStrValue)
            End If

            pStrValue = S10messagesremote(i, 3)
            If pStrValue = 0 Then
                ex = ""
            Else
                ex = Marshal.PtrToStringBSTR(pStrValue)
            End If

            pStrValue = S10messagesremote(i, 4)
            If pStrValue = 0 Then
                ' A missing call number counts as 0; a missing text or explanation counts as
                ' empty.
                cn = "0"
            Else
                cn = Marshal.PtrToStringBSTR(pStrValue)
            End If
            AddMessage(t, ms, ex, CInt(cn))
        Next
    End Sub

    ''' <summary>
    ''' Extract response string from web response. It seems that there is a CrLf at the start of the request.
    ''' </summary>        
    Private Function get_response_string(ByVal r() As Byte) As String
        Dim s As New UTF8Encoding
        Dim l As String = s.GetString(r)
        ' Only one leading CR LF pair (bytes 13, 10) is removed; everything else is returned
        ' as decoded UTF-8.
        If r.Length >= 2 AndAlso r(0) = 13 AndAlso r(1) = 10 Then
            Return l.Substring(2)
        Else
            Return l
        End If
    End Function

    ''' <summary>
    ''' constructor
    ''' </summary>
    ''' <param name="uri">the URL of the SMARAGD service</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal uri As String, Optional local_redirection As String = "")
        Me.root = uri.Replace("\", "/")
        ' local_redirection replaces only root, which is passed to the helper. HTTP requests
        ' still go to uri, built from the first argument.
        If local_redirection <> "" Then Me.root = local_redirection.Replace("\", "/")
        If Not Me.root.EndsWith("/") Then Me.root = Me.root + "/"
        Me.uri = New System.Uri(uri + "/programs/smaragd.dll")
        webclient = New System.Net.WebClient
        ' This is only an initial capacity; the buffer grows past 64000 characters when
        ' needed.
        msg = New System.Text.StringBuilder(64000)
        ReDim Messages(-1)

        Importlist.Clear()

        ' This is True only inside smaragdwork.exe, where the Declare entry points live.
        ' Declare functions bind at first call, so in other processes they are never loaded.
        S10active = (System.Diagnostics.Process.GetCurrentProcess().ProcessName = "smaragdwork")
    End Sub

    ''' <summary>
    ''' Login
    ''' </summary>
    ''' <param name="user">the user name</param>
    ''' <param name="password">the password</param>
    ''' <returns>Boolean: success/failure</returns>        
    Public Function Login(ByVal user As String, ByVal password As String, Optional ByVal language As String = "", _
    Optional ByVal decimalseparator As String = "", Optional ByVal dateformat As String = "") As Boolean
        Me.user = user
        Me.password = password

        Dim ic As New System.Collections.Specialized.NameValueCollection()
        ic.Add("MfcISAPICommand", "rlogon")
        options = ""
        ' options is a comma-prefixed string. For example, language "de", separator "," and no
        ' date format give ",language=de,". A language that is not exactly two characters
        ' sends "XX", and a separator other than "," or "." sends "X".
        If language.Length = 2 Then
            options = options & ",language=" & language
        Else
            options &= ",language=XX"
        End If
        If decimalseparator = "," Or decimalseparator = "." Then
            options &= decimalseparator
        Else
            options &= "X"
        End If
        ' The date format is appended right after the separator character, with no delimiter.
        If dateformat <> "" Then options &= dateformat
        ic.Add("user", Me.user)
        ic.Add("password", Me.password)
        ic.Add("options", options)

        ' Messages and Importlist are reset first, so any failure reports only this login.
        ReDim Me.Messages(-1)
        Importlist.Clear()
        Dim r As Byte()

        Try
            r = webclient.UploadValues(uri, "POST", ic)
        Catch ex As Exception
            AddMessage("E", "Remote login failed", ex.Message, 0)
            Return False
        End Try

        Dim l As String = get_response_string(r)
        ' The whole reply body is the session id. An empty reply, or one starting with
        ' "Error:", is a failure and is kept as the explanation.
        If l <> "" AndAlso Not l.StartsWith("Error:") Then

            Me.sessionid = l
            Return True
        Else
            AddMessage("E", "Remote login failed", l, 0)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Execute a smaragd script
    ''' </summary>
    ''' <returns>Boolean: success/failure</returns>        
    Public Function Execute() As Boolean
        ' Outside the smaragdwork process, the entry points in smaragdwork.exe are not called
        ' and the batch goes through VBExecute instead.
        If Not S10active Then
            Return VBExecute()
        End If
        ReDim Me.Messages(-1)
        If Me.sessionid = "" Then
            AddMessage("E", "Login missing", "", 0)
            Return False
        End If
        ' An empty buffer succeeds without contacting the server, and the message list has
        ' already been cleared.
        If Me.msg.Length = 0 Then
            Return True
        End If
        Dim input As String = ""
        Dim proot As IntPtr = Marshal.StringToBSTR(root)
        Dim pmsg As IntPtr = Marshal.StringToBSTR(Me.msg.ToString)

        Dim uptr As IntPtr
        uptr = S10outremote(proot, pmsg)

        ' Both BSTRs are freed right after the call; the helper only uses them during it.
        Marshal.FreeBSTR(pmsg)
        Marshal.FreeBSTR(proot)

        input = Marshal.PtrToStringBSTR(uptr)

        ' The buffer is cleared before any request, so a failure cannot resend the commands.
        Me.msg.Length = 0

        Dim more As Integer = 1
        ' Each "ok:" payload is passed to S10inremote, which returns 1 when another round trip
        ' is needed. Only a final value of 0 makes Execute return True.
        Do While more = 1

            Dim ic As New System.Collections.Specialized.NameValueCollection()
            ic.Add("MfcISAPICommand", "execute")
            ic.Add("sessionid", Me.sessionid)
            ic.Add("params", input)

            Dim r As Byte()
            Try
                r = webclient.UploadValues(uri, "POST", ic)
            Catch ex As Exception
                AddMessage("E", "Remote execute failed", ex.Message, 0)
                Return False
            End Try
            ' Later rounds send empty params; only the first request carries the converted
            ' batch.
            input = ""
            Dim l As String = get_response_string(r)

            If l.StartsWith("ok:") Then
                Dim uinput As IntPtr = Marshal.StringToBSTR(l.Substring(3))
                proot = Marshal.StringToBSTR(root)
                more = S10inremote(proot, uinput)
                Marshal.FreeBSTR(uinput)
                Marshal.FreeBSTR(proot)
            Else
                AddMessage("E", "Remote execute failed", l, 0)
                Return False
            End If
        Loop

        ' Helper messages are read only when the loop ends; failed requests return earlier
        ' with just the local error.
        ReadRemoteMessages()
        Return more = 0
    End Function


    ''' <summary>
    ''' Execute a smaragd script (VB version)
    ''' </summary>
    ''' <returns>Boolean: success/failure</returns>        
    Private Function VBExecute() As Boolean
        ReDim Me.Messages(-1)
        If Me.sessionid = "" Then
            AddMessage("E", "Login missing", "", 0)
            Return False
        End If
        If Me.msg.Length = 0 Then
            Return True
        End If
        ' VB mode sends the raw buffer with this prefix in one request, with no helper
        ' conversion and no follow-up rounds.
        Dim cmd As String = "url:vbremote;"
        cmd += Me.msg.ToString

        ' The buffer is emptied before sending, so a failed request does not resend the same
        ' commands on the next Execute.
        Me.msg.Length = 0

        Dim ic As New System.Collections.Specialized.NameValueCollection()
        ic.Add("MfcISAPICommand", "execute")
        ic.Add("sessionid", Me.sessionid)
        ic.Add("params", cmd)

        Dim r As Byte()
        Try
            r = webclient.UploadValues(uri, "POST", ic)
        Catch ex As Exception
            AddMessage("E", "Remote execute failed", ex.Message, 0)
            Importlist.Clear()
            Return False
        End Try
        Dim l As String = get_response_string(r).Trim

        If l.StartsWith("ok:") Then
            'message format is: ok:imp:serial1=1,parent=-1,text=abcdefgm,id=3;imp:department.id=2,key=IT,description=Informationstechnologie;msg:i,not all fields defined,did you forget to rebuild?,0;msg:e,trx[voucher.#]:item[3]:field[33]:key[slot2]: unknown key,Verify your VB code,1
            Dim lines() As String = l.Substring(3).Split(New [Char]() {";"c})
            ' Statements are separated by ";". Only "imp:" and "msg:" are acted on; all others
            ' are passed over.
            For Each line As String In lines
                line = line.Trim
                If line.StartsWith("imp:") Then
                    'message format is: imp:serial1=1,parent=-1,...
                    Dim i As Integer = line.IndexOf("=")
                    ' The text before the first "=" is "<id>.<name>". For example,
                    ' "imp:0.voucher=foldersize=2,..." gives id 0 and value
                    ' "foldersize=2,...". The id must be a position in the Importlist of this
                    ' batch.
                    Dim index As String = line.Substring(4, i - 4)
                    Dim parts() As String = index.Split(New [Char]() {"."c})
                    Dim id As Integer = parts(0)
                    Dim key As String = parts(1)
                    Dim value As String = line.Substring(i + 1) 'value = "serial1=1,parent=-1,...
                    SetObjectProperties(Importlist(id), value)
                End If

                If line.StartsWith("msg:") Then
                    'message format is: msg:i,not all fields defined,did you forget to rebuild?,0;msg:e,trx[voucher.#]:item[3]:field[33]:key[slot2]: unknown key,Verify your VB code,1
                    Dim lst() As String = line.Substring(4).Split(New [Char]() {","c})
                    ' A message needs exactly four fields: type, text, explanation and call
                    ' number. Any other count is recorded as an internal format error.
                    If lst.Length = 4 Then
                        Dim s As String = lst(0)
                        ' The reply is split on "," and ";", so the server sends those
                        ' characters as "&[comma]" and "&[semicolon]". They are restored here
                        ' before URL decoding.
                        Dim m As String = lst(1).Replace("&[comma]", ",").Replace("&[semicolon]", ";")
                        Dim e As String = lst(2).Replace("&[comma]", ",").Replace("&[semicolon]", ";")
                        Dim c As Integer = lst(3)
                        AddMessage(s, HttpUtility.UrlDecode(m), HttpUtility.UrlDecode(e), c)
                    Else
                        AddMessage("E", "Internal format error: msgpart=" + line, "", 1)
                    End If
                End If
            Next
        Else
            ' A reply without "ok:" returns False without adding a message.
            Importlist.Clear()
            Return False
        End If
        ' Import ids are positions in Importlist, so the list is cleared after every sent
        ' batch and the next batch numbers from 0 again.
        Importlist.Clear()
        Return True

    End Function

    ''' <summary>
    ''' Add a remote call statement to the command buffer
    ''' </summary>
    ''' <param name="method">the name of the remote method to be called. The method name must appear in the "smsmethods" table</param>        
    Public Sub RemoteCall(ByVal method As String)
        ' This only queues "rcl:<method>;"; nothing is sent until Execute.
        Me.msg.Append("rcl:")
        Me.msg.Append(method)
        Me.msg.Append(";")
    End Sub

    ''' <summary>
    ''' Clear the command buffer, the list of messages and the import list.
    ''' </summary>
    Public Sub Reset()
        Me.msg.Length = 0
        ReDim Messages(-1)
        Importlist.Clear()
    End Sub


#Region "Generic Export and Import of objects/lists"
    ''' <summary>
    ''' add an "exp" statement to msg, Export() writes the current contents of slot1 in the slot layout
    ''' of ic s1 in field "text"
    ''' </summary>
    ''' <param name="s">the slot to be exported</param>
    ''' <param name="name">the name of the slot which can be used for import. If no name is specified, the physical slot name is used</param>
    Public Sub Export(ByVal s As Slot, Optional ByVal name As String = Nothing)
        Dim sname As String
        If name IsNot Nothing Then sname = name Else sname = s.Name
        ' Queues "exp:<name>=<handle>.<index>;" built from the slot. The name defaults to
        ' s.Name.
        Me.msg.Append("exp:")
        Me.msg.Append(sname)
        Me.msg.Append("=")
        Me.msg.Append(s.slot_ic.Handle.ToString())
        Me.msg.Append(".")
        Me.msg.Append(s.slot_index.ToString())
        Me.msg.Append(";")
    End Sub

    ''' <summary>
    ''' add an "imp" statement to msg, Import() writes the current contents of slot1 in the slot layout
    ''' of ic s1 in field "text"
    ''' </summary>
    ''' <param name="s">the slot to be imported</param>
    ''' <param name="name">the name of the slot which has been used for export.</param>
    Public Sub Import(ByVal s As Slot, Optional ByVal name As String = Nothing)
        Dim sname As String
        If name IsNot Nothing Then sname = name Else sname = s.Name
        ' Same format with "imp:". The name must match the one used for the export.
        Me.msg.Append("imp:")
        Me.msg.Append(sname)
        Me.msg.Append("=")
        Me.msg.Append(s.slot_ic.Handle.ToString())
        Me.msg.Append(".")
        Me.msg.Append(s.slot_index.ToString())
        Me.msg.Append(";")
    End Sub


    ''' <summary>
    ''' place an "imp" statement into the command buffer buffer, Import() analyzes the incoming import message and
    ''' dynamically assigns the columns of the variabe to his own Properties.
    ''' </summary>
    ''' <param name="obj">a variable of a class or list which should receive the values of the original objects properties.</param>
    ''' <param name="remotepropertyname">the name of the original object.</param>
    ''' <param name="fieldlist">the fieldlist allows to pass only some columns of the original object back. If no fieldlist is assigned
    ''' all available columns are assumed</param>
    Public Sub Import(ByVal obj As Object, Optional ByVal remotepropertyname As String = "", Optional ByVal fieldlist As String = "")
        'the total query should look like:
        'imp:voucher=12.serial1,serial2,buhsatz1,buhmwst1,buhsatz2,buhmwst2 
        'imp:nr=3.foldersize=2,serial1=3,serial2=2,buhsatz1=.60,buhmwst1=23,buhsatz2=0,buhmwst2=0;serial1=4,serial2=3,buhsatz1=.60,buhmwst1=43,buhsatz2=0,buhmwst2=0
        Dim listid As Integer = Me.Importlist.Count
        ' listid is the count taken before the Add, so it is the zero-based position of obj;
        ' the third Import of a batch gets 2. The server returns this number in its "imp:"
        ' reply, and VBExecute uses it to index Importlist.
        Me.Importlist.Add(obj)

        Dim t As System.Type = obj.GetType
        Dim restxt As String = t.Name
        Dim p As System.Reflection.PropertyInfo

        If remotepropertyname = "" Then remotepropertyname = restxt
        ' The field list tells the server which columns to send back. It is either the given
        ' fieldlist or every property name in lower case with a trailing comma; for a generic
        ' list the element type's properties are used.
        If fieldlist <> "" Then
            restxt += ":" + fieldlist
        ElseIf t.IsGenericType Then
            restxt += ":"
            For Each p In t.GetGenericArguments()(0).GetProperties
                restxt += p.Name.ToLower + ","
            Next
        Else
            restxt += ":"
            For Each p In t.GetProperties
                restxt += p.Name.ToLower + ","
            Next
        End If
        Me.msg.Append("imp:")
        Me.msg.Append(remotepropertyname.ToLower) 'Name
        Me.msg.Append("=")
        Me.msg.Append(listid)
        Me.msg.Append(".")
        Me.msg.Append(restxt)
        Me.msg.Append(";")
    End Sub

    ''' <summary>
    ''' place an "exp" statement into the command buffer buffer, Export() fetches the values from the dynamically
    ''' defined Properties of the object and copies it to the backend.
    ''' </summary>
    ''' <param name="obj">The object to be exported. It can be a simple class or a list</param>
    ''' <param name="remotepropertyname">the name of the object in the backend</param>
    Public Sub Export(ByVal obj As Object, Optional ByVal remotepropertyname As String = "")
        'the total query should look like:
        'exp:voucher=foldersize=2,serial1=3, serial2=2, buhsatz1=.60, buhmwst1=23,buhsatz2=0,buhmwst2=0~~;
        Dim t As System.Type = obj.GetType()
        ' For a List(Of T), t.Name is "List`1", so without remotepropertyname the remote name
        ' becomes "list`1".
        Dim restxt As String = t.Name
        If remotepropertyname = "" Then remotepropertyname = restxt
        Me.msg.Append("exp:")
        Me.msg.Append(remotepropertyname.ToLower)
        Me.msg.Append("=")
        If t.IsGenericType Then
            ' A list goes out as "foldersize=N," followed, property by property, by one value
            ' per element, each with a trailing comma. This is the column-wise layout
            ' SetObjectProperties reads back.
            Me.msg.Append("foldersize=" + obj.count.ToString + ",")
            Dim oldvalue As String = ""
            For Each p As System.Reflection.PropertyInfo In t.GetGenericArguments()(0).GetProperties()
                ' first is reset for each property, so every column opens with "name=value"
                ' and the "~" comparison never crosses columns.
                Dim first As Boolean = True
                For Each o As Object In obj
                    If first Then
                        oldvalue = GetObjectValue(o, p)
                        Me.msg.Append(p.Name.ToLower + "=")
                        Me.msg.Append(myencode(oldvalue))
                        first = False
                    Else
                        Dim newvalue As Object = GetObjectValue(o, p)
                        ' A value equal to the previous element's value for the same property
                        ' is sent as "~". The comparison uses the string forms from
                        ' GetObjectValue.
                        If newvalue = oldvalue Then
                            Me.msg.Append("~")
                        Else

                            Me.msg.Append(myencode(newvalue))
                            oldvalue = newvalue
                        End If
                    End If
                    Me.msg.Append(",")
                Next
            Next
        Else
            ' Plain objects go out as lower-case name=value pairs, each followed by a comma.
            For Each p As System.Reflection.PropertyInfo In t.GetProperties()
                Me.msg.Append(p.Name.ToLower + "=")
                Me.msg.Append(myencode(GetObjectValue(obj, p)))
                Me.msg.Append(",")
            Next
        End If
        Me.msg.Append(";")

    End Sub

#End Region

    ''' <summary>
    ''' Logoff the RemoteSession object and release all resources.
    ''' </summary>
    ''' <returns>Boolean: success/failure</returns>        
    Public Function Logoff() As Boolean
        ' Without a session there is nothing to end, so this counts as success.
        If Me.sessionid = "" Then
            Return True
        End If
        Dim ic As New System.Collections.Specialized.NameValueCollection()
        ic.Add("MfcISAPICommand", "logoff")
        ic.Add("sessionid", Me.sessionid)
        Try
            ' UploadValuesAsync returns before the server answers. The catch only sees errors
            ' raised while starting the request, and the session id is cleared without waiting
            ' for the reply.
            webclient.UploadValuesAsync(uri, "POST", ic)

        Catch ex As Exception
            AddMessage("E", "Logoff failed", ex.Message, 0)
            Return False
        End Try
        Me.sessionid = ""
        Return True
    End Function

#Region "Helper Methods"

    ''' <summary>
    ''' SetObjectProperties() gets the new values of one object and assigns it to every property depending on the
    ''' type of the new value. it uses the SetObjectValue function
    ''' </summary>
    ''' <param name="o">the object to be updated</param>
    ''' <param name="newValues">the new values as a comma delimited name/value string</param>
    ''' <remarks></remarks>
    Private Sub SetObjectProperties(ByVal o As Object, ByVal newValues As String)
        ' Lists use the column-wise layout that Export writes; any other object gets plain
        ' name=value pairs.
        Dim t As Type = o.GetType()
        If t.IsGenericType Then
            'update the values of the entries of a generic list. the list is cleared and refilled:
            'the first entry is created new, every further entry is a clone of its predecessor
            'and only receives the values which differ ("~" means: same value as before).
            Dim u As Type = t.GetGenericArguments()(0)
            ' The list is emptied before the format check, so a malformed or zero-size payload
            ' leaves it empty rather than unchanged.
            o.Clear()
            If Not newValues.StartsWith("foldersize=") Then
                AddMessage("E", "Invalid internal format, foldersize= missing", "", 1)
                Exit Sub
            End If
            Dim pos1 As Integer = newValues.IndexOf(",")
            Dim skipl As Integer = "foldersize=".Length
            ' The text between "foldersize=" and the first comma is the row count, e.g.
            ' "foldersize=12,..." gives 12.
            Dim elements As Integer = newValues.Substring(skipl, pos1 - skipl)
            If elements = 0 Then
                Exit Sub
            End If

            ' Row 0 is a new instance of the element type, so that type needs a public
            ' parameterless constructor for Activator.CreateInstance.
            Dim listobj As Object = Activator.CreateInstance(u)
            o.Add(listobj)
            Dim vals() As String = newValues.Substring(pos1 + 1).Split(New [Char]() {","c})
            ' Values arrive column by column: every row of the first field, then every row of
            ' the next. With foldersize=2 and "a=1,~,b=x,y," the split gives 5 items, and 5 \
            ' 2 = 2 columns. The empty item after the final comma is dropped by the integer
            ' division.
            Dim columns As Integer = vals.Length \ elements
            Dim value As String = ""
            Dim colno As Integer = 0
            Dim rowno As Integer = 0
            Dim pinfo As New List(Of Reflection.PropertyInfo)
            Dim keyname As String = ""
            For rowno = 0 To elements - 1
                If rowno = 0 Then
                    For colno = 0 To columns - 1
                        ' Only row 0 carries "name=value". vals(colno * elements) is the first
                        ' row of each column, so the example gives vals(0)="a=1" and
                        ' vals(2)="b=x".
                        Dim newvalue As String = vals(colno * elements)
                        Dim eqpos As Integer = newvalue.IndexOf("=")
                        If eqpos > 0 Then
                            keyname = newvalue.Substring(0, eqpos)
                            pinfo.Add(u.GetProperty(keyname))
                            value = HttpUtility.UrlDecode(newvalue.Substring(eqpos + 1))
                            Me.SetObjectValue(o(0), pinfo(colno), value)
                        Else
                            ' A Nothing entry keeps pinfo aligned with colno, so later rows
                            ' still find their column. SetObjectValue skips Nothing.
                            pinfo.Add(Nothing)
                        End If
                    Next
                Else
                    ' Each further row starts as a clone of the row before it, which is what
                    ' lets "~" mean "same as the row above". The element type must provide
                    ' Clone, which is resolved by late binding.
                    o.Add(o(rowno - 1).Clone)
                    For colno = 0 To columns - 1
                        ' Row n of column c sits at c * elements + n. In the example, row 1
                        ' reads vals(1)="~", which keeps the cloned value, and vals(3)="y".
                        Dim newvalue As String = vals(colno * elements + rowno)
                        If newvalue <> "~" Then Me.SetObjectValue(o(rowno), pinfo(colno), HttpUtility.UrlDecode(newvalue))
                    Next
                End If
            Next
        Else
            'update the values of a simple object. pass the column names as column heads
            Dim vals() As String = newValues.Split(New [Char]() {","c})
            For Each val As String In vals
                Dim eqpos As Integer = val.IndexOf("=")
                ' Items without "=", or with "=" in first position, are ignored. Names that
                ' match no property reach SetObjectValue as Nothing and are skipped.
                If eqpos > 0 Then
                    Dim keyname As String = val.Substring(0, eqpos) 'Name
                    Dim propinfo As Reflection.PropertyInfo = t.GetProperty(keyname)
                    Dim newvalue As String = HttpUtility.UrlDecode(val.Substring(eqpos + 1))
                    SetObjectValue(o, propinfo, newvalue)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' next to SetObjectProperties() all important function to import generic "imp" and "exp" statements
    ''' </summary>
    ''' <param name="o">the object to be updated</param>
    ''' <param name="propinfo">the property to be set</param>
    ''' <param name="newValue">the new values as a "value" string. The application takes care that the "value" 
    ''' is really the one defined with the keyname in propinfo</param>
    ''' <remarks>SetObjectValue() sets the value of the property "propinfo" in object "o" to value "newValue"</remarks>
    Private Sub SetObjectValue(ByVal o As Object, ByVal propinfo As System.Reflection.PropertyInfo, ByVal newValue As String)
        Dim pt As System.Type

        'if the fieldname does not exist as a property name (because, f.i. the server has already a newer version of the object definintion) 
        'then abort and let the caller try the next field        
        If propinfo Is Nothing Then Exit Sub

        pt = propinfo.PropertyType
        ' Only String, DateTime, Int32, Decimal, Boolean and Double are handled; properties of
        ' any other type keep their value.
        Select Case pt

            Case GetType(System.String)
                propinfo.SetValue(o, CObj(newValue), Reflection.BindingFlags.SetProperty, Nothing, Nothing, Nothing)

            Case GetType(DateTime)
                propinfo.SetValue(o, parseDate(newValue), Reflection.BindingFlags.SetProperty, Nothing, Nothing, Nothing)

            Case GetType(Int32)
                Dim ivalue As Integer
                ' Empty text is read as 0, while other non-numeric text makes CInt throw.
                If newValue = "" Then
                    ivalue = 0
                Else
                    ivalue = CInt(newValue)
                End If
                propinfo.SetValue(o, ivalue, Reflection.BindingFlags.SetProperty, Nothing, Nothing, Nothing)

            Case GetType(Decimal)
                propinfo.SetValue(o, parseDecimal(newValue), Reflection.BindingFlags.SetProperty, Nothing, Nothing, Nothing)

            Case GetType(Boolean)
                ' Only "1" gives True, matching the "1"/"0" that GetObjectValue writes.
                propinfo.SetValue(o, newValue = "1", Reflection.BindingFlags.SetProperty, Nothing, Nothing, Nothing)
            Case GetType(Double)
                propinfo.SetValue(o, CDbl(newValue), Reflection.BindingFlags.SetProperty, Nothing, Nothing, Nothing)

        End Select
    End Sub

    Private Function GetObjectValue(ByVal o As Object, ByVal propinfo As System.Reflection.PropertyInfo) As String
        Dim pt As System.Type = propinfo.PropertyType
        Select Case pt

            Case GetType(System.String)
                Return CStr(propinfo.GetValue(o, Nothing))
            Case GetType(DateTime)
                Dim datevalue As DateTime = CDate(propinfo.GetValue(o, Nothing))
                ' An unset date (DateTime.MinValue) is written as "0000-00-00". parseDate
                ' turns that text back into Nothing because it matches none of its formats.
                If datevalue = Nothing Then
                    Return "0000-00-00"
                Else
                    Return datevalue.ToString("yyyy-MM-dd")
                End If

            Case GetType(Int32)
                Dim intval As Integer = CInt(propinfo.GetValue(o, Nothing))
                Return intval.ToString

            Case GetType(Decimal)
                Dim decimalval As Decimal = CType(propinfo.GetValue(o, Nothing), Decimal)
                Return decimalval.ToString("G")

            Case GetType(Boolean)
                Dim boolvalue As Boolean = CType(propinfo.GetValue(o, Nothing), Boolean)
                If boolvalue Then Return "1" Else Return "0"

            Case GetType(Double)
                Dim dval As Double = CType(propinfo.GetValue(o, Nothing), Double)
                Return dval.ToString("G")

            ' Unsupported types export as an empty value.
            Case Else
                Return ""
        End Select
    End Function


    Private Function parseDate(ByVal d As String) As DateTime

        d = d.Trim
        If d = "00000000" Or d = "" Then
            Return Nothing
        End If
        Dim formats() As String = New String() {"yyyyMMdd", "yyyy-MM-dd", "yyyy-MM-d", "yyyy-M-dd", "yyyy-M-d", "dd.MM.yyyy", "d.MM.yyyy", "dd.M.yyyy", "d.M.yyyy", "MM/dd/yyyy", "M/d/yyyy", "MM/d/yyyy", "M/dd/yyyy"}
        Dim dt As DateTime
        Try
            ' Parsing uses the invariant culture. Text that matches none of the formats
            ' returns Nothing (DateTime.MinValue) instead of throwing.
            dt = System.DateTime.ParseExact(d, formats, System.Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.AllowWhiteSpaces)
        Catch ex As Exception
            Return Nothing
        End Try
        Return dt
    End Function

    Private Function parseDecimal(ByVal s As String) As Decimal
        s = s.Trim
        If s = "" Then Return Nothing
        ' With en-US, "." is the decimal point and NumberStyles.Any accepts "," as a thousands
        ' separator, so ".60" is 0.60 and "1,250.5" is 1250.5. Empty text gives 0, and other
        ' invalid text throws.
        Dim ni As New System.Globalization.CultureInfo("en-US")
        Return Decimal.Parse(s, Globalization.NumberStyles.Any, ni)
    End Function

    Private Function myencode(ByVal s As String) As String
        ' Nothing is sent as an empty value.
        If s Is Nothing Then s = ""
        ' UrlPathEncode leaves ",", ";" and "=" unchanged, but these separate fields,
        ' statements, and names from values in the command buffer, so they are escaped here.
        ' The receiving side decodes them with HttpUtility.UrlDecode.
        myencode = HttpUtility.UrlPathEncode(s).Replace(",", "%2C").Replace(";", "%3B").Replace("=", "%3D")
    End Function

#End Region

End Class
