' Stand-in for WeChat Work's server API (qyapi): a small server on 127.0.0.1 for the endpoints that the
' program calls, its state in memory. Usage: QyApi.exe PORT CORPID CORPSECRET
Public Module QyApi
    Private Corp, Secret As String
    Private ReadOnly Tokens As New HashSet(Of String)
    Private ReadOnly Users As New Dictionary(Of String, JObject)
    Private ReadOnly Menus As New Dictionary(Of String, JToken)
    Private ReadOnly Media As New Dictionary(Of String, Byte())
    Private ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
    Private ReadOnly Ticket As String = NewId() ' one jsapi_ticket for its whole life

    Public Sub Main(args As String())
        Corp = args(1)
        Secret = args(2)
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{args(0)}/")
        listener.Start()
        Do
            Dim context = listener.GetContext()
            Dim body As New IO.MemoryStream
            context.Request.InputStream.CopyTo(body)
            Dim reply As JObject
            Try
                reply = Handle(context.Request, body.ToArray)
            Catch ex As Exception ' what the API cannot read
                reply = Answer(47001, "data format error")
            End Try
            Dim bytes = Text.Encoding.UTF8.GetBytes(reply.ToString)
            context.Response.ContentType = "application/json; charset=utf-8"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Answer(errcode As Integer, errmsg As String, ParamArray more() As Object) As JObject
        Dim result As New JObject From {{"errcode", errcode}, {"errmsg", errmsg}}
        For i = 0 To more.Length - 1 Step 2
            result(more(i)) = JToken.FromObject(more(i + 1))
        Next
        Return result
    End Function

    Private Function NewId() As String
        Return Guid.NewGuid.ToString("N")
    End Function

    Private Function Handle(request As Net.HttpListenerRequest, body As Byte()) As JObject
        Dim query = request.QueryString
        Dim path = request.Url.AbsolutePath.Replace("/cgi-bin/", "")
        If path = "gettoken" Then
            If query("corpid") <> Corp Then Return Answer(40013, "invalid corpid")
            If query("corpsecret") <> Secret Then Return Answer(40001, "invalid secret")
            Dim token = NewId()
            ' Every token issued here stays valid for the whole life of the process, though the
            ' answer says expires_in 7200; the real API lets an access_token lapse after that
            ' time.
            Tokens.Add(token)
            Return Answer(0, "ok", "access_token", token, "expires_in", 7200)
        End If
        If Not Tokens.Contains(query("access_token")) Then Return Answer(40014, "invalid access_token")
        Dim posted = Text.Encoding.UTF8.GetString(body)
        Dim json = If(posted = "" OrElse posted.StartsWith("--"), Nothing, JObject.Parse(posted))
        Dim userid = If(json?("userid")?.ToString, query("userid"))
        Dim agentid = query("agentid")
        Select Case path
            Case "get_jsapi_ticket"
                Return Answer(0, "ok", "ticket", Ticket, "expires_in", 7200)
            Case "user/get"
                If Not Users.ContainsKey(userid) Then Return Answer(60111, "userid not found")
                Dim user = CType(Users(userid).DeepClone, JObject)
                user.Merge(Answer(0, "ok"))
                Return user
            Case "user/create"
                If Users.ContainsKey(userid) Then Return Answer(60102, "userid existed")
                Store(json)
            Case "user/update"
                If Not Users.ContainsKey(userid) Then Return Answer(60111, "userid not found")
                Store(json)
            Case "user/delete"
                If Not Users.Remove(userid) Then Return Answer(60111, "userid not found")
            Case "user/list"
                Dim department = query("department_id")
                ' fetch_child is only honoured for department 1, where it lists every member; the
                ' real API also takes in the child departments of any other department.
                Return Answer(0, "ok", "userlist", Users.Values.Where(Function(u) (department = "1" AndAlso query("fetch_child") = "1") OrElse
                    u("department")?.Any(Function(d) d.ToString = department) = True))
            Case "menu/get"
                If Not Menus.ContainsKey(agentid) Then Return Answer(46003, "menu no exist")
                Return Answer(0, "ok", "menu", Menus(agentid))
            Case "menu/create"
                Menus(agentid) = json
            Case "menu/delete"
                Menus.Remove(agentid)
            Case "material/add_material"
                Dim boundary = "--" & request.ContentType.Split({"boundary="}, StringSplitOptions.None)(1)
                Dim text = Latin1.GetString(body)
                Dim start = text.IndexOf(vbCrLf & vbCrLf, text.IndexOf("name=""media""")) + 4
                Dim id = NewId()
                Media(id) = Latin1.GetBytes(text.Substring(start, text.IndexOf(vbCrLf & boundary, start) - start))
                Return Answer(0, "ok", "type", query("type"), "media_id", id, "created_at", DateTimeOffset.Now.ToUnixTimeSeconds.ToString)
            Case "batch/syncuser"
                Dim mediaId = json("media_id").ToString
                If Not Media.ContainsKey(mediaId) Then Return Answer(40007, "invalid media_id")
                ' 姓名,帐号,微信号,手机号,邮箱,所在部门,职位: each line creates or updates a member.
                Dim csv As New FileIO.TextFieldParser(New IO.MemoryStream(Media(mediaId)), Text.Encoding.UTF8) With {.Delimiters = {","}}
                csv.ReadLine()
                Do Until csv.EndOfData
                    Dim f = csv.ReadFields
                    Store(New JObject From {{"userid", f(1)}, {"name", f(0)}, {"weixinid", f(2)}, {"mobile", f(3)}, {"email", f(4)},
                        {"department", New JArray(f(5).Split(";"c))}, {"position", f(6)}})
                Loop
                ' The members are stored before this answer, so the job is already done when its
                ' jobid comes back; the real API runs batch/syncuser as an asynchronous job.
                Return Answer(0, "ok", "jobid", NewId())
            Case Else
                Return Answer(-1, "no such api")
        End Select
        Return Answer(0, "ok")
    End Function

    ' Writes the member's fields, making a new active member for a new userid; departments are kept as
    ' numbers, as the API gives them.
    Private Sub Store(fields As JObject)
        Dim userid = fields("userid").ToString
        If Not Users.ContainsKey(userid) Then Users(userid) = New JObject From {{"status", 1}}
        Dim user = Users(userid)
        For Each field In fields.Properties
            user(field.Name) = field.Value
        Next
        If fields("department") IsNot Nothing Then
            user("department") = New JArray(fields("department").Where(Function(d) d.ToString <> "").Select(Function(d) CInt(d)))
        End If
    End Sub
End Module
