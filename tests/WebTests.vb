''' <summary>
''' Drives the program's HTTP pages against the 17 stock rows and the one user that Host seeds. The
''' first 12 stock rows have one product and the last 5 have another. Serve runs a program function
''' beside the program's own request handler, so that function's output can be read directly.
''' </summary>
Public Class WebTests
    Private Shared Function Rows(page As String) As Integer
        ' One less than the count of <tr>, so 16 matches give 15 rows and a page with a single
        ' <tr> counts as zero.
        Return Text.RegularExpressions.Regex.Matches(page, "<tr>").Count - 1
    End Function

    <Fact>
    Public Sub LogonChecksThePasswordAndTheSessionCookies()
        Assert.Contains("用户名或密码错误", Page("logon.htm", "username=张三&password=PW"))
        Dim form = Page("logon.htm")
        Assert.Contains("name='password'", form)
        Assert.DoesNotContain("用户名或密码错误", form)
        Dim right = Page("logon.htm", "username=张三&password=pw")
        Assert.Contains("url=/default.htm", right)
        ' Turns each scripted cookie assignment, such as
        ' cookie='username='+encodeURIComponent('x'), into username=x, then joins them with "; "
        ' as a browser sends them.
        Dim cookies = String.Join("; ", Text.RegularExpressions.Regex.Matches(right, "cookie='(\w+)='\+encodeURIComponent\('(\w+)'").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value & "=" & m.Groups(2).Value))
        Dim check As Action(Of RequestEventArgs) = Sub(e) Functions.Execute("WebUIEvent", e)
        Assert.DoesNotContain("logon.htm", Serve(check, "probe", cookie:=cookies))
        ' Cookies that name no saved user are redirected to the logon page.
        Assert.Contains("url=/logon.htm", Serve(check, "probe", cookie:="username=x; userid=y"))
    End Sub

    <Fact>
    Public Sub DefaultOffersTheListAndExit()
        Dim home = Page("default.htm")
        Assert.Contains("href='list.htm'>", home)
        Assert.Contains("href='exit.htm'>", home)
    End Sub

    <Fact>
    Public Sub ListPagesFifteenRows()
        Dim first = Page("list.htm?page=0")
        ' With 15 rows per page, the 17 seeded rows leave 2 for page 1.
        Assert.Equal(15, Rows(first))
        Assert.Contains("下一页", first)
        Dim last = Page("list.htm?page=1")
        Assert.Equal(2, Rows(last))
        Assert.Contains("上一页", last)
        Assert.DoesNotContain("下一页", last)
        Assert.Contains("查询", last)
    End Sub

    <Fact>
    Public Sub FilterListsEachProductOnce()
        ' Each of the two seeded product names is offered once, even though they have 12 and 5
        ' rows.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(Page("filter.htm"), "<option>螺").Count)
    End Sub

    <Fact>
    Public Sub ChaxunShowsThePostedProduct()
        Dim nuts = Page("chaxun.htm", "product=螺母")
        ' The second product covers i = 13 to 17, which is five rows.
        Assert.Equal(5, Rows(nuts))
        Assert.DoesNotContain("螺丝", nuts)
        ' The value 24 equals 10 + 17 − 3, the opening, inbound and outbound figures of the i = 17
        ' row.
        Assert.Contains("<td>24</td>", nuts)
        ' An empty posted product matches nothing, while no post at all lists all 17 rows.
        Assert.Equal(0, Rows(Page("chaxun.htm", "product=")))
        Assert.Equal(17, Rows(Page("chaxun.htm")))
    End Sub

    <Fact>
    Public Sub ExitDeletesTheCookies()
        Dim page = Host.Page("exit.htm")
        Assert.Contains("cookie='username='+encodeURIComponent('')+'; path=/; max-age=0'", page)
        Assert.Contains("url=/logon.htm", page)
    End Sub

    <Fact>
    Public Sub TheFilterFunctionsReadThePostAndTheCookie()
        Dim where As Action(Of RequestEventArgs) = Sub(e)
                                                       Dim page As New wui
                                                       e.WriteString(Functions.Execute("QTFunction", e, page) & "|" & Functions.Execute("QTFunction2", e) & page.Build)
                                                   End Sub
        ' The post and the cookie carry different products, so each function's source shows in its
        ' own output.
        Dim posted = Serve(where, "probe", "product=螺丝", "product=" & Uri.EscapeDataString("螺母"))
        Assert.StartsWith("产品名称 = '螺丝'|产品名称 = '螺母'", posted)
        ' 2592000 seconds is 30 days.
        Assert.Contains("max-age=2592000", posted)
        Assert.StartsWith("|<", Serve(where, "probe"))
    End Sub

    <Fact>
    Public Sub AddNewSavesAnOrderOrSetsTheError()
        ' The response is the new order's _Identify.
        Dim id = Page("addnew", "产品=螺丝&客户=李四&数量=3&单价=1.5&日期=2026-12-01")
        Assert.Equal("李四", Scalar("SELECT 客户 FROM 订单 WHERE _Identify = " & id))
        Dim cookie As String = Nothing
        ' Without a date, the reply is empty, the error goes into a cookie and no order is saved.
        Assert.Equal("", Page("addnew", "产品=螺丝&客户=王五&数量=3&单价=1.5", setCookie:=cookie))
        Assert.StartsWith("error=" & Uri.EscapeDataString("请输入日期"), cookie)
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM 订单 WHERE 客户 = '王五'"))
    End Sub
End Class
