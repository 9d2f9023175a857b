Option Compare Text
Imports System.Security.Cryptography
Imports System.Web.Security
Imports Newtonsoft
Imports Foxtable

Partial Public Module UserCode


    ''' <summary>
    ''' Returns the JS-SDK signature. The cached jsapi_ticket and Args(0), Args(1), Args(2) fill
    ''' noncestr, timestamp and url in that order, and the joined string is hashed with SHA1.
    ''' HashPasswordForStoringInConfigFile gives upper-case hex, so ToLower yields the lower-case
    ''' digest. The Static locals keep the ticket and its fetch time between calls, so while fetches
    ''' succeed the ticket is fetched at most once an hour.
    ''' </summary>
    Public Function GetWeiXinTicket(ByVal ParamArray Args() As Object) As Object
        '参数 Object() {1,单元格|2,时间戳|2，URL}
        '使用 
        'ticket_sign = GetWeiXinTicket(1, txt_datetimeSTR, top.document.URL);

        Static ticket_time_last As Date
        Static ticket_last As String
        Dim ticket_time_now = Date.Now()

        ' The Static date starts at Date.MinValue, so the first call always fetches. A failed
        ' fetch leaves the time unchanged, so the next call tries again. Meanwhile the earlier
        ' ticket is used, or Nothing if no fetch has succeeded yet.
        If (ticket_time_now - ticket_time_last).TotalSeconds > 3600 Then
            Dim sURL As String
            Dim oHttp As Foxtable.HttpClient
            Dim json As String
            Dim oJSObject As Newtonsoft.Json.Linq.JObject
            sURL = "https://qyapi.weixin.qq.com/cgi-bin/get_jsapi_ticket?access_token={0}"
            oHttp = New Foxtable.HttpClient(CExp(sURL, Functions.Execute("GetQYAccessToken")))
            json = oHttp.GetData
            ' An empty reply is fetched once more, and the second reply is passed to Parse as it
            ' is.
            If json = "" Then json = oHttp.GetData()
            oJSObject = Newtonsoft.Json.Linq.JObject.Parse(json)
            If oJSObject("errcode") = "0" Then
                ticket_last = oJSObject("ticket")
                ticket_time_last = Date.Now

            Else
                System.Windows.Forms.MessageBox.Show("获取jsapi_ticket,原因:" & vbCrLf & oJSObject.ToString())
            End If
        End If
        Dim jstr = "jsapi_ticket={0}&noncestr={1}&timestamp={2}&url={3}"
        Dim s As String = CExp(jstr, ticket_last, Args(0), Args(1), Args(2))

        Return FormsAuthentication.HashPasswordForStoringInConfigFile(s, "SHA1").ToLower
    End Function


    ''' <summary>
    ''' Returns the corp access token, cached in Static locals and fetched again only when the last
    ''' success is over 3600 seconds old. GetWeiXinTicket and the button handlers all get their
    ''' token through this function.
    ''' </summary>
    Public Function GetQYAccessToken(ByVal ParamArray Args() As Object) As Object
        Dim corpid = "YOUR_CORP_ID"
        Dim corpsecret = "YOUR_CORP_SECRET"
        Static access_last As String
        Static acctok_last As Date
        If (Date.Now() - acctok_last).TotalSeconds > 3600 Then
            Dim json As String
            Dim oHttp As Foxtable.HttpClient
            Dim sURL As String = "https://qyapi.weixin.qq.com/cgi-bin/gettoken?corpid={0}&corpsecret={1}"
            oHttp = New Foxtable.HttpClient(CExp(sURL, corpid, corpsecret))

            json = oHttp.GetData
            If json = "" Then json = oHttp.GetData()
            Dim oJSObj As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(json)
            ' Only a present, non-zero errcode counts as failure. A reply with errcode 0, or with
            ' none, is taken as success, and only then is the cache time set.
            If Not oJSObj("errcode") Is Nothing AndAlso oJSObj("errcode") <> "0" Then
                System.Windows.Forms.MessageBox.Show("获取access_token失败,原因:" + vbCrLf + oJSObj.ToString())
            Else
                access_last = oJSObj("access_token")
                acctok_last = Date.Now()

            End If
        End If
        Return access_last
    End Function

    ''' <summary>
    ''' In-memory session table, built on the first request. It holds the encrypted user name, the
    ''' random session id and the last activity time.
    ''' </summary>
    Private UserInfoDT As Foxtable.DataTable
    Private LastClearTime As Date
    ''' <summary>
    ''' Checks login and session for web pages. A login posted to logon.htm starts a session and
    ''' redirects to default.htm. Any other path needs cookies that match a session row, or it is
    ''' sent to logon.htm. A logon.htm request that did not log in gets the login form.
    ''' </summary>
    Public Function WebUIEvent(ByVal ParamArray Args() As Object) As Object
        Const KeyStr = "123"

        Dim e As Foxtable.RequestEventArgs = Args(0)
        Dim oUser As String
        Dim oUserid As String
        If UserInfoDT Is Nothing Then
            LastClearTime = Date.Now
            Dim oBu As New Foxtable.DataTableBuilder("UserInfos")
            oBu.AddDef("UserName", GetType(String), 16)
            oBu.AddDef("UserID", GetType(String), 16)
            oBu.AddDef("ActiveTime", GetType(Date))
            UserInfoDT = oBu.Build(True)
        End If
        ' Idle sessions are purged at most once every 30 minutes, and only when a request comes
        ' in. A row last active at 10:00 survives a purge at 10:29, whose cutoff is 9:59, and is
        ' removed at the next purge, no earlier than 10:59.
        If (Date.Now() - LastClearTime).TotalMinutes >= 30 Then
            UserInfoDT.DeleteFor("ActiveTime < #" & Date.Now.AddMinutes(-30) & "#")
            LastClearTime = Date.Now()

        End If
        Dim oWeb As New Foxtable.wui
        Dim oSql As Foxtable.SQLCommand
        Dim ODt As Foxtable.DataTable
        If e.path = "logon.htm" Then
            If e.PostValues.ContainsKey("username") AndAlso e.PostValues.ContainsKey("password") Then
                Dim sPwd As String
                Dim isMatch = False
                oUser = e.PostValues("username")
                sPwd = e.PostValues("password")

                oSql = New Foxtable.SQLCommand
                oSql.ConnectionName = "QYWX"
                oSql.CommandText = "SELECT 姓名,密码 From {用户}"
                ODt = oSql.ExecuteReader(False)
                Dim rowView = ODt.SQLFind("姓名 = '" & Replace(oUser, "'", "''") & "'", "", 0)
                ' String.Equals compares exactly and ignores Option Compare Text, so the password
                ' must match in letter case too.
                If Not rowView Is Nothing AndAlso String.Equals(rowView("密码"), sPwd) Then
                    isMatch = True
                End If
                If isMatch Then

                    ' The cookie holds the encrypted name, so later lookups compare encrypted
                    ' values. Deleting any existing row for that name first keeps one session per
                    ' user, and a new login retires the old session id.
                    oUserid = Foxtable.Rand.NextString(16)
                    oUser = Foxtable.Ooo.EncryptText(oUser, KeyStr, KeyStr)
                    Dim UserInfoRow = UserInfoDT.Find("username = '" & oUser & "'", "", 0)

                    If Not UserInfoRow Is Nothing Then UserInfoRow.Delete()
                    UserInfoRow = UserInfoDT.AddNew(1)
                    UserInfoRow("UserName") = oUser
                    UserInfoRow("UserID") = oUserid
                    UserInfoRow("ActiveTime") = Date.Now()

                    oWeb.AppendCookie("username", oUser, -1)
                    oWeb.AppendCookie("userid", oUserid, -1)
                    oWeb.InsertHTML("<meta http-equiv='Refresh' content='0; url=/default.htm'>")
                    e.WriteString(oWeb.Build())
                    Return ""


                End If

            End If
        Else
            oUser = e.Cookies("username")
            oUserid = e.Cookies("userid")
            Dim UserInfoRow = UserInfoDT.Find("UserName = '" & Replace(oUser, "'", "''") & "'", "", 0)
            ' A session holds only if the cookie id equals the stored one. A match renews
            ' ActiveTime, which carries the row past the next purge.
            If Not UserInfoRow Is Nothing AndAlso UserInfoRow("UserID") = oUserid Then

                UserInfoRow("ActiveTime") = Date.Now()
            Else
                oWeb.InsertHTML("<meta http-equiv='Refresh' content='0; url=/logon.htm'>")
                e.WriteString(oWeb.Build())
                Return ""
            End If
        End If
        Select Case e.path
            Case "logon.htm"

                oWeb.AddPageTitle("", "pageheader", "库存查询", "由示例团队开发")
                ' Getting here with both fields posted means the login did not match, so an error
                ' tip is shown above the form for 2000 milliseconds.
                If e.PostValues.ContainsKey("username") AndAlso e.PostValues.ContainsKey("password") Then

                    oWeb.AddToptips("", "toptip1", "用户名或密码错误!").msec = 2000

                End If

                oWeb.AddForm("", "form1", "logon.htm")
                With oWeb.AddInputGroup("form1", "ipg1", "")
                    .AddInput("username", "户名", "text")
                    .AddInput("password", "密码", "password")
                End With
                With oWeb.AddButtonGroup("form1", "btg1", True)
                    .Add("btn1", "登录", "submit")
                End With
        End Select
        e.WriteString(oWeb.Build)



    End Function
    ''' <summary>
    ''' Home page menu. Only default.htm gets the grid of links to list.htm and exit.htm; any other
    ''' path is answered with an empty page.
    ''' </summary>
    Public Function WebUIEvent_zhuce(ByVal ParamArray Args() As Object) As Object
        Dim e As Foxtable.RequestEventArgs = Args(0)


        Dim wui2 As New Foxtable.wui
        If e.path = "default.htm" Then
            wui2.AddPageTitle("", "pageheader", "库存查询", "由示例团队开发")
            Dim GridDef2 As Foxtable.wGrid = wui2.AddGrid("", "g1")
            GridDef2.Add("c1", "库存查询", "./images/button.png", "list.htm")
            GridDef2.Add("c12", "退出", "./images/exit.png", "exit.htm")
        End If
        e.WriteString(wui2.Build)


    End Function
    ''' <summary>
    ''' Filter page. The select lists the product names from the stock query, and the leading "|"
    ''' puts an empty entry first. The form posts the choice to chaxun.htm, which WebUIEvent_csb
    ''' handles. The brands.js script tag is appended for every path.
    ''' </summary>
    Public Function WebUIEvent_s(ByVal ParamArray Args() As Object) As Object
        Dim e As Foxtable.RequestEventArgs = Args(0)


        Dim wui3 As New Foxtable.wui
        Dim oSql As Foxtable.SQLCommand
        Dim oDt As Foxtable.DataTable
        oSql = New Foxtable.SQLCommand
        oSql.ConnectionName = "QYWX"
        oSql.CommandText = "Select 类别,库存编码,产品名称,规格,单位,备注,(期初库存数量+入库数量-出库数量)AS 库存数量 From 库存表  "
        oDt = oSql.ExecuteReader(False)
        If e.path = "filter.htm" Then
            wui3.AddForm("", "form1", "chaxun.htm")
            Dim selectvariables As List(Of String) = oDt.GetValues("产品名称", "", "")
            With wui3.AddInputGroup("form1", "ipg1", "数据筛选")
                .AddSelect("product", "产品名称", "|" & String.Join("|", selectvariables.ToArray)).Attribute = "onchange='getBrands()'"
            End With
            With wui3.AddButtonGroup("form1", "btg1", True)
                .Add("btn1", "确定", "submit")
            End With
        End If
        wui3.AppendHTML("<script src='./lib/brands.js'></script>", False)
        e.WriteString(wui3.Build)

    End Function

    ''' <summary>
    ''' Logout deletes both cookies and redirects to logon.htm. The session row stays in the table
    ''' until a purge removes it.
    ''' </summary>
    Public Function WebUIEvent_tc(ByVal ParamArray Args() As Object) As Object

        Dim e As Foxtable.RequestEventArgs = Args(0)

        Dim wui As New Foxtable.wui
        If e.path = "exit.htm" Then
            wui.DeleteCookie("username")
            wui.DeleteCookie("userid")
            wui.InsertHTML("<meta http-equiv='Refresh' content='0; url=/logon.htm'>")
            e.WriteString(wui.Build)
        End If

    End Function
    ''' <summary>
    ''' Returns a filter on the posted product and stores the product in a cookie, with lifetime
    ''' argument 30, on the wui passed as Args(1). Without a posted product the cookie is deleted
    ''' and Nothing is returned.
    ''' </summary>
    Public Function QTFunction(ByVal ParamArray Args() As Object) As Object
        Dim e As Foxtable.RequestEventArgs = Args(0)

        Dim where As String
        Dim wui1 As Foxtable.wui = Args(1)

        If e.PostValues.ContainsKey("product") Then
            where = "产品名称 = '" & Replace(e.PostValues("product"), "'", "''") & "'"

            wui1.AppendCookie("product", e.PostValues("product"), 30)
        Else
            wui1.DeleteCookie("product")

        End If
        Return where
    End Function
    ''' <summary>
    ''' Rebuilds the same filter from the product cookie that QTFunction set, and returns Nothing
    ''' when there is no cookie.
    ''' </summary>
    Public Function QTFunction2(ByVal ParamArray Args() As Object) As Object
        Dim e As Foxtable.RequestEventArgs = Args(0)
        Dim where2 As String
        If e.Cookies.ContainsKey("product") Then
            where2 = "产品名称 = '" & Replace(e.Cookies("product"), "'", "''") & "'"

        End If
        Return where2
    End Function
    ''' <summary>
    ''' Paged stock list. ROW_NUMBER ordered by 类别 numbers the rows from 1, and each page takes
    ''' pageSize of them.
    ''' </summary>
    Public Function WebUIEvent_ssb(ByVal ParamArray Args() As Object) As Object
        Dim e As Foxtable.RequestEventArgs = Args(0)

        Dim page = 0                                                '当前页
        Dim pageSize = 15                                           '每页个数
        Dim top As Integer
        Dim bottom As Integer
        Dim total As Integer

        Dim wui1 As Foxtable.wui
        Dim oSql As Foxtable.SQLCommand
        Dim oDt As Foxtable.DataTable
        If e.path = "list.htm" Then

            If e.GetValues.ContainsKey("page") Then                 '获取传入的页码数
                ' TryParse leaves page at 0 when the value is not a number; pages count from 0.
                Integer.TryParse(e.GetValues("page"), page)

            End If
            ' Page 2 gives top 31 and bottom 45, so it shows rows 31 to 45.
            top = page * pageSize + 1                               '记录开始顺序
            bottom = (page + 1) * pageSize                          '记录结束顺序

            oSql = New Foxtable.SQLCommand
            oSql.ConnectionName = "QYWX"
            oSql.CommandText = "Select Count(*) From {库存表}"
            total = oSql.ExecuteScalar
            ' 库存数量 is derived as opening stock plus received minus issued, for example 10 + 5 - 3
            ' = 12.
            oSql.CommandText = "Select * From (Select Row_Number() Over(Order By [类别]) As [NO.],  类别,库存编码,产品名称,规格,单位,备注,(期初库存数量+入库数量-出库数量)AS 库存数量 From 库存表) As a  "
            oSql.CommandText = oSql.CommandText + "  Where [NO.]>= " & top & " And [NO.] <= " & bottom
            oDt = oSql.ExecuteReader(False)
            wui1 = New Foxtable.wui
            wui1.AddPageTitle("", "ph1", "库存明细", "")
            wui1.AddTable("", "Table1").CreateFromDataTable(oDt, False, "", "", "类别", "库存编码", "产品名称", "规格", "单位", "备注", "库存数量")
            With wui1.AddButtonGroup("", "btg2", False)
                If page > 0 Then
                    .Add("btnPrev", "上一页", "", "List.htm?page=" & page - 1)
                End If
                ' Next is shown only while rows remain past this page: with total 45, page 2 ends
                ' at 45 and shows no Next. The links say List.htm, which the Option Compare Text
                ' match in HttpRequest still routes here.
                If bottom < total Then
                    .Add("btnNext", "下一页", "", "List.htm?page=" & page + 1)
                End If
                .Add("btn1", "查询", "", "filter.htm")
            End With
            e.WriteString(wui1.Build)
        End If

    End Function


    ''' <summary>
    ''' Result page for the filter form. Without a posted product, where stays Nothing, which VB
    ''' compares as an empty string, so the unfiltered list is shown.
    ''' </summary>
    Function WebUIEvent_csb(ByVal ParamArray Args() As Object) As Object
        Dim e As Foxtable.RequestEventArgs = Args(0)

        Dim where As String
        Dim wui1 As New Foxtable.wui
        If e.PostValues.ContainsKey("product") Then
            where = "产品名称 = '" & Replace(e.PostValues("product"), "'", "''") & "'"
        End If
        Dim oSql As Foxtable.SQLCommand
        oSql = New Foxtable.SQLCommand
        oSql.ConnectionName = "QYWX"
        oSql.CommandText = "Select 类别,库存编码,产品名称,规格,单位,备注,(期初库存数量+入库数量-出库数量)AS 库存数量 From 库存表"
        If where > "" Then

            oSql.CommandText = oSql.CommandText + " where " & where
        End If
        With wui1.AddTable("", "Table1")
            .CreateFromDataTable(oSql.ExecuteReader(False))
        End With
        With wui1.AddButtonGroup("", "btg1", True)
            .Add("btn1", "返回首页", "", "default.htm")
            .Add("btn2", "重新筛选", "", "filter.htm")
        End With
        e.WriteString(wui1.Build)
    End Function

End Module
