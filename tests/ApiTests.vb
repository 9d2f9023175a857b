''' <summary>
''' Tests drive the program through its own functions and buttons, then check the outcome both on
''' the API server, read back with Api, and in the local Users, BatchJob and Materials tables.
''' Member and menu tests first seed the server with user/create or set the form's controls, so each
''' test sets up what it reads. Many assertions compare exact reply texts from Click, such as 用户删除成功
''' and 菜单设置成功!, so changing those messages in the program breaks them.
''' </summary>
Public Class ApiTests
    <Fact>
    Public Sub TheTokenIsKeptAndTheTicketSigned()
        Assert.Equal(Functions.Execute("GetQYAccessToken"), Functions.Execute("GetQYAccessToken"))
        Dim ticket = Api("get_jsapi_ticket")("ticket")
        ' The expected value is the SHA-1 of the four fields joined in the order jsapi_ticket,
        ' noncestr, timestamp, url, with the url left unescaped.
        Assert.Equal(Sha1($"jsapi_ticket={ticket}&noncestr=n1&timestamp=100&url=http://a/"), Functions.Execute("GetWeiXinTicket", "n1", "100", "http://a/"))
    End Sub

    <Fact>
    Public Sub AFailedTokenOrTicketIsAskedForAgain()
        For Each cached In GetType(UserCode).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Where(Function(f) f.Name.StartsWith("$STATIC$"))
            cached.SetValue(Nothing, Nothing) ' as an hour later, nothing kept
        Next
        Dim hosts = Environment.GetEnvironmentVariable("FOXTABLE_HOSTS")
        For Each down In {"get", "get_"} ' the token and the ticket, then the ticket alone, fail once
            Environment.SetEnvironmentVariable("FOXTABLE_HOSTS", $"https://qyapi.weixin.qq.com/cgi-bin/{down}=http://127.0.0.1:1/ {hosts}")
            Assert.ThrowsAny(Of Exception)(Function() Functions.Execute("GetWeiXinTicket", "n1", "100", "http://a/"))
        Next
        Environment.SetEnvironmentVariable("FOXTABLE_HOSTS", hosts)
        ' With the map restored, the server still answers and the signed ticket must match again,
        ' which shows that a failed call was not kept as the cached value.
        Assert.Equal(0, CInt(Api("get_jsapi_ticket")("errcode")))
        TheTokenIsKeptAndTheTicketSigned()
    End Sub

    <Fact>
    Public Sub TheServerButtonsStartAndStopTheSite()
        Click("StopHttpServer")
        Assert.Throws(Of Net.WebException)(Function() Page("default.htm"))
        Click("StartHttpServer")
        Assert.Contains("list.htm", Page("default.htm"))
    End Sub

    <Fact>
    Public Sub ImportUsersAddsEachMemberOnce()
        Api("user/create", "{""userid"":""imp1"",""name"":""甲"",""department"":[1,2]}")
        Click("ImportUsers")
        Click("ImportUsers")
        ' After two imports there must be a single imp1 row, with its departments [1,2] stored as
        ' the text 1,2.
        Assert.Equal("1,2", Tables("Users").Rows.Single(Function(r) r("userid") = "imp1")("department"))
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM Users WHERE userid = 'imp1'"))
    End Sub

    <Fact>
    Public Sub PushUserCreatesThenUpdates()
        Dim user = NewUser("push1")
        Assert.Equal("用户更新/更新成功", Click("PushUser"))
        user("name") = "丁"
        Click("PushUser")
        Assert.Equal("丁", Api("user/get?userid=push1")("name").ToString)
    End Sub

    <Fact>
    Public Sub PullUserReadsTheMember()
        Api("user/create", "{""userid"":""pull1"",""name"":""戊"",""department"":[3]}")
        Dim user = NewUser("pull1")
        Click("PullUserFromWeixin")
        Assert.Equal("戊", user("name"))
        Assert.Equal("3", user("department"))
    End Sub

    <Fact>
    Public Sub DeleteUserDeletesOnlyAMemberOfTheServer()
        Api("user/create", "{""userid"":""del1"",""name"":""己""}")
        NewUser("del1").Save()
        Assert.Equal("用户删除成功", Click("DeleteUser"))
        Assert.Equal(60111, CInt(Api("user/get?userid=del1")("errcode")))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM Users WHERE userid = 'del1'"))
        NewUser("ghost")
        Assert.Contains("60111", Click("DeleteUser"))
        ' ghost exists only in the table, so the server's 60111 comes back in the reply and the
        ' row stays.
        Assert.Contains(Tables("Users").Rows, Function(r) r("userid") = "ghost")
    End Sub

    <Fact>
    Public Sub ExportAndSyncUsersSendsTheTable()
        Dim jobs = Scalar("SELECT COUNT(*) FROM BatchJob")
        ' The name holds a comma, so the uploaded CSV must quote it for the server to read it back
        ' whole.
        NewUser("sync1", "1,2")("name") = "丙,丁"
        Assert.Null(Click("ExportAndSyncUsers"))
        Assert.Equal(jobs + 1, Scalar("SELECT COUNT(*) FROM BatchJob"))
        Assert.Equal("newuers.csv", Scalar("SELECT FileName FROM Materials ORDER BY _Identify DESC"))
        Dim member = Api("user/get?userid=sync1")
        Assert.Equal("丙,丁", member("name").ToString)
        Assert.Equal("[1,2]", HttpFunctions.CompressJson(member("department")))
    End Sub

    <Fact>
    Public Sub MenusAreCreatedReadAndDeleted()
        Dim agent As Object = Window.Controls("NumericComboBox1"), menu As Object = Window.Controls("TextBox1")
        OnForm(Sub()
                   agent.Value = 1000002
                   menu.Value = "{""button"":[{""type"":""view"",""name"":""库存"",""url"":""http://a/""}]}"
               End Sub)
        Assert.Equal("菜单设置成功!", Click("CreateMenu"))
        OnForm(Sub() menu.Value = "")
        Click("GetMenu")
        Assert.Contains("库存", menu.Value)
        Assert.Equal("菜单已经删除!", Click("DeleteMenu"))
        Assert.Contains("46003", Click("GetMenu"))
    End Sub
End Class
