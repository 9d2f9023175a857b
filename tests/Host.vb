' Test helper: the QyApi stand-in and the program itself, started once as the README starts them,
' on a database made from the shipped schema.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Host
    Public Const ApiPort = 18090, WebPort = 18080
    Public ReadOnly Window As Form

    Sub New()
        Dim database = IO.Path.Combine(IO.Path.GetTempPath(), "foxtable-tests.db")
        IO.File.Delete(database)
        Environment.SetEnvironmentVariable("FOXTABLE_DB", database)
        Environment.SetEnvironmentVariable("FOXTABLE_HOSTS", $"https://qyapi.weixin.qq.com/=http://127.0.0.1:{ApiPort}/ http://10.80.137.224/=http://127.0.0.1:{WebPort}/ http://wxserver.example/=http://127.0.0.1:{WebPort}/")
        Background(Sub() QyApi.Main({ApiPort.ToString, "YOUR_CORP_ID", "YOUR_CORP_SECRET"}))
        Background(Sub() Activator.CreateInstance(GetType(UserCode).Assembly.GetType("My.MyApplication"), True).Run(New String() {}))
        Do Until Application.OpenForms.Count > 0 AndAlso Application.OpenForms(0).Visible
            Threading.Thread.Sleep(100)
        Loop
        Window = Application.OpenForms(0)
        Click("StartHttpServer")
        For i = 1 To 17
            Dim stock = DataTables("库存表").AddNew(1)
            stock("类别") = "五金" : stock("产品名称") = If(i <= 12, "螺丝", "螺母") : stock("期初库存数量") = 10 : stock("入库数量") = i : stock("出库数量") = 3
        Next
        DataTables("库存表").Save()
        Dim user = DataTables("用户").AddNew(1)
        user("姓名") = "张三" : user("密码") = "pw"
        user.Save()
    End Sub

    Public Function Sha1(plain As String) As String
        Return BitConverter.ToString(Security.Cryptography.SHA1.Create.ComputeHash(Text.Encoding.UTF8.GetBytes(plain))).Replace("-", "").ToLower
    End Function

    Public Function Scalar(sql As String) As Object
        Return New SQLCommand With {.CommandText = sql}.ExecuteScalar()
    End Function

    ' A new row of Users, made the current row of the main form's grid.
    Public Function NewUser(userid As String, Optional department As String = "1") As Foxtable.DataRow
        Dim user = DataTables("Users").AddNew(1)
        user("userid") = userid : user("name") = "丙" : user("department") = department
        OnForm(Sub() Tables("Users").Position = Tables("Users").Find("userid", userid))
        Return user
    End Function

    Private Sub Background(work As Threading.ThreadStart)
        Call New Threading.Thread(work) With {.IsBackground = True}.Start()
    End Sub

    ' Runs on the main form's thread, as the form's own events do.
    Public Sub OnForm(work As Action)
        Window.Invoke(work)
    End Sub

    ' Clicks a button of the main form; returns the text of the message box it showed, closed from a timer.
    Public Function Click(name As String) As String
        Dim shown As String = Nothing, form = Window ' a local: the start runs this before Host is ready
        form.Invoke(Sub()
                   Dim timer As New Timer With {.Interval = 100}
                   AddHandler timer.Tick, Sub()
                                              For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot form).ToArray
                                                  shown = box.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                                                  box.Close()
                                              Next
                                          End Sub
                   timer.Start()
                   CType(form.Controls(name), Button).PerformClick()
                   timer.Dispose()
               End Sub)
        Return shown
    End Function

    ' A request to the program's HTTP server; form is posted when given, setCookie gets the Set-Cookie header.
    Public Function Page(path As String, Optional form As String = Nothing, Optional cookie As String = "", Optional ByRef setCookie As String = Nothing) As String
        Using client As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            client.Headers.Add("Cookie", cookie)
            If form Is Nothing Then Return client.DownloadString($"http://127.0.0.1:{WebPort}/{path}")
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            Page = client.UploadString($"http://127.0.0.1:{WebPort}/{path}", form)
            setCookie = client.ResponseHeaders("Set-Cookie")
        End Using
    End Function

    ' A request answered by the given handler beside the program's own, for the functions that take a request.
    Public Function Serve(handler As Action(Of RequestEventArgs), path As String, Optional form As String = Nothing, Optional cookie As String = "") As String
        Dim joined As New HttpServer.RequestEventHandler(AddressOf handler.Invoke)
        AddHandler HttpServer.Request, joined
        Try
            Return Page(path, form, cookie)
        Finally
            RemoveHandler HttpServer.Request, joined
        End Try
    End Function

    ' A call of the API stand-in, as the program makes it.
    Public Function Api(path As String, Optional content As String = Nothing) As JObject
        Dim client As New HttpClient($"https://qyapi.weixin.qq.com/cgi-bin/{path}{If(path.Contains("?"), "&", "?")}access_token={Functions.Execute("GetQYAccessToken")}") With {.Content = content}
        Return JObject.Parse(client.GetData)
    End Function
End Module
