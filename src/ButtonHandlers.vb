' Form button handlers that keep a local Users table in step with an enterprise WeChat account
' through its HTTP API, and start or stop an embedded HTTP server. Each API handler fills the
' placeholders of a request URL with an access token from the GetQYAccessToken function, parses
' the JSON reply, and checks for errcode "0" before changing local data; otherwise it shows the
' raw reply. A user's department list is stored as array text without its brackets, which PushUser
' splits back on commas and the CSV export rewrites with semicolons. GetMenu fills TextBox1 with
' menu JSON that CreateMenu later sends back, and both use the agent id in NumericComboBox1.
' Option Compare Text makes string comparisons such as the errcode and field-name checks
' case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports SystemEx
Imports StringEx
Imports Foxtable
Imports Foxtable.Num9
Imports Newtonsoft.Json.Linq

Namespace My

    Partial Friend Class MyApplication
    End Class

End Namespace

Partial Public Module UserCode

    Public Sub StopHttpServer(ByVal e As Foxtable.ControlEventArgs)
        ' Closes the server that StartHttpServer configured and started.
        OO_00oOO.HttpServer.Close()
    End Sub

    ''' <summary>
    ''' 从企业号拉取微信用户
    ''' </summary>
    Public Sub PullUserFromWeixin(ByVal e As Foxtable.ControlEventArgs)

        ' Works on the row selected in the Users table, so a current row must exist; its userid
        ' picks the remote user whose data overwrites the local fields.
        Dim row As Row = OO_00oOO.Tables("Users").Current
        Dim url = "https://qyapi.weixin.qq.com/cgi-bin/user/get?access_token={0}&userid={1}"
        url = OO_00oOO.CExp(url, OO_00oOO.Functions.Execute("GetQYAccessToken"), row("userid"))
        Dim hc As New HttpClient(url)
        Dim json = JObject.Parse(hc.GetData)
        ' Copies each listed field straight from the reply; a key missing from the reply comes
        ' back as Nothing from the JObject indexer.
        For Each f As String In {"userid", "name", "position", "mobile", "gender", "email", "weixinid", "avatar", "status"}
            row(f) = json(f)
        Next
        If Not json("department") Is Nothing Then
            ' The department ids are serialized and the outer brackets are trimmed, so an array
            ' like [2,5] is kept as 2,5; PushUser later splits this text on commas.
            row("department") = HttpFunctions.CompressJson(json("department")).Trim("["c, "]"c)
        End If
        If Not json("extattr") Is Nothing Then
            ' Only the attrs array inside extattr is kept, stored in the same bracket-less form.
            row("extattr") = HttpFunctions.CompressJson(json("extattr")("attrs")).Trim("["c, "]"c)
        End If

    End Sub

    Public Sub DeleteMenu(ByVal e As Foxtable.ControlEventArgs)

        Dim url = "https://qyapi.weixin.qq.com/cgi-bin/menu/delete?access_token={0}&agentid={1}"
        Dim token = OO_00oOO.Functions.Execute("GetQYAccessToken")
        ' The agent id chosen on the form decides which application's menu is deleted.
        Dim appid As String = e.Form.Controls("NumericComboBox1").Value

        url = OO_00oOO.CExp(url, token, appid)
        Dim hc As New HttpClient(url)
        Dim json = JObject.Parse(hc.GetData)
        If json("errcode") = "0" Then
            MessageBox.Show("菜单已经删除!")
        Else
            MessageBox.Show(json.ToString())
        End If

    End Sub

    ''' <summary>
    ''' 导出上传新用户并批量推送
    ''' </summary>
    Public Sub ExportAndSyncUsers(ByVal e As Foxtable.ControlEventArgs)

        ' Builds the CSV in memory: a header row, then one line per Users row, with the seven
        ' columns in the header's order.
        Dim sb As New Text.StringBuilder
        sb.AppendLine("姓名,帐号,微信号,手机号,邮箱,所在部门,职位")
        Dim fields() As String = {"name", "userid", "weixinid", "mobile", "email", "department", "position"}

        For Each row As Row In OO_00oOO.Tables("Users").Rows
            For i As Integer = 0 To fields.Length - 1
                If fields(i) = "department" Then
                    ' Department is written unquoted, with its commas turned into semicolons, so a
                    ' stored 2,5 becomes 2;5 and does not split into extra CSV columns.
                    sb.Append(row(fields(i)).Replace(",", ";"))
                Else
                    ' Other fields are quoted, with any embedded quotes doubled, so Li "Al"
                    ' becomes "Li ""Al""".
                    sb.Append("""" & row(fields(i)).Replace("""", """""") & """")
                End If
                ' The last column ends the line instead of adding a comma.
                If i = fields.Length - 1 Then
                    sb.AppendLine()
                Else
                    sb.Append(",")
                End If
            Next
        Next
        Dim strfilename As String = "c:\data\newuers.csv"

        ' The file is overwritten, since append is False, in UTF-8 before the upload, which reads
        ' it from this path.
        OO_00oOO.FileSys.WriteAllText(strfilename, sb.ToString(), False, Encoding.UTF8)

        ' 上传该文件
        Dim url = "https://qyapi.weixin.qq.com/cgi-bin/material/add_material?type=file&access_token={0}"
        ' The upload has to succeed first, because the sync request refers to the media_id it
        ' returns.
        Dim hc As New HttpClient(OO_00oOO.CExp(url, OO_00oOO.Functions.Execute("GetQYAccessToken")))
        hc.Files.Add("media", strfilename)
        Dim json = JObject.Parse(hc.GetData)
        Dim strMediaId As String
        If json("errcode") = "0" Then
            ' Records the uploaded file in Materials so that its media id is kept locally.
            Dim row As Foxtable.DataRow = OO_00oOO.DataTables("Materials").AddNew(1)
            row("type") = "file"
            row("mediaID") = json("media_id")
            row("UpdateTime") = DateTime.Now
            row("FileName") = OO_00oOO.FileSys.GetName(strfilename)
            row.Save()
            strMediaId = json("media_id")
        Else
            MessageBox.Show(json.ToString())
            Exit Sub
        End If

        '发送全覆盖更新
        url = "https://qyapi.weixin.qq.com/cgi-bin/batch/syncuser?access_token={0}"
        ' The second request is a full-coverage user sync from the uploaded file, with a callback
        ' block for job notifications.
        hc = New HttpClient(OO_00oOO.CExp(url, OO_00oOO.Functions.Execute("GetQYAccessToken")))
        json = New Newtonsoft.Json.Linq.JObject
        json("media_id") = strMediaId
        json("callback") = New Newtonsoft.Json.Linq.JObject
        json("callback")("url") = "http://203.0.113.19/wefox/"
        json("callback")("token") = "YOUR_CALLBACK_TOKEN"
        json("callback")("encodingaeskey") = "YOUR_ENCODING_AES_KEY"
        hc.Content = json.ToString
        json = JObject.Parse(hc.GetData)

        If json("errcode") = "0" Then
            ' The returned jobid is stored in BatchJob so the job can be identified later.
            Dim row As Foxtable.DataRow = OO_00oOO.DataTables("BatchJob").AddNew(1)
            row("JobId") = json("jobid")
            row.Save()
        Else
            MessageBox.Show(json.ToString())
            Exit Sub
        End If

    End Sub

    Public Sub StartHttpServer(ByVal e As Foxtable.ControlEventArgs)

        ' The prefixes and WebPath must be set before Start, which begins serving on them.
        OO_00oOO.HttpServer.Prefixes.Add("http://10.80.137.224/")
        OO_00oOO.HttpServer.Prefixes.Add("http://wxserver.example/")
        OO_00oOO.HttpServer.WebPath = "d:\web"
        OO_00oOO.HttpServer.Start()

    End Sub

    Public Sub GetMenu(ByVal e As Foxtable.ControlEventArgs)

        Dim url = "https://qyapi.weixin.qq.com/cgi-bin/menu/get?access_token={0}&agentid={1}"
        Dim token = OO_00oOO.Functions.Execute("GetQYAccessToken")
        Dim appid As String = e.Form.Controls("NumericComboBox1").Value

        url = OO_00oOO.CExp(url, token, appid)
        Dim hc As New HttpClient(url)
        Dim json = JObject.Parse(hc.GetData)
        ' A reply that contains a menu key counts as success; its JSON goes into TextBox1, where
        ' it can be edited and resent by CreateMenu.
        If Not json("menu") Is Nothing Then
            e.Form.Controls("TextBox1").Value = json("menu").ToString
        Else
            MessageBox.Show(json.ToString)
        End If

    End Sub

    ''' <summary>
    ''' 删除用户
    ''' </summary>
    Public Sub DeleteUser(ByVal e As Foxtable.ControlEventArgs)
        ' Uses the current Users row. The local row is deleted only after the remote delete
        ' reports errcode 0, and the table is then saved so the removal is kept.
        Dim row As Foxtable.Row = OO_00oOO.Tables("Users").Current
        Dim url = "https://qyapi.weixin.qq.com/cgi-bin/user/delete?access_token={0}&userid={1}"
        url = OO_00oOO.CExp(url, OO_00oOO.Functions.Execute("GetQYAccessToken"), row("userid"))
        Dim hc As New HttpClient(url)
        Dim json = JObject.Parse(hc.GetData)
        If json("errcode") = "0" Then
            row.Delete()
            MessageBox.Show("用户删除成功")
            OO_00oOO.DataTables("Users").Save()
        Else
            MessageBox.Show(json.ToString())
        End If

    End Sub

    ''' <summary>
    ''' 导入已有用户到表
    ''' </summary>
    Public Sub ImportUsers(ByVal e As Foxtable.ControlEventArgs)

        ' Fetches the users of department 1, including child departments (fetch_child=1), with
        ' status=0 as the filter.
        Dim url = "https://qyapi.weixin.qq.com/cgi-bin/user/list?access_token={0}&department_id=1&fetch_child=1&status=0"
        url = OO_00oOO.CExp(url, OO_00oOO.Functions.Execute("GetQYAccessToken"))
        Dim hc As New HttpClient(url)
        Dim json = JObject.Parse(hc.GetData)

        If json("errcode") = "0" Then
            Dim r As Foxtable.DataRow
            For Each rec As Newtonsoft.Json.Linq.JToken In json("userlist")
                ' Looks up an existing local row by userid, doubling single quotes for the filter,
                ' so O'Hara becomes 'O''Hara'. A match is updated in place, so importing again
                ' does not duplicate users.
                r = OO_00oOO.DataTables("Users").Find("userid = '" + rec("userid").ToString.Replace("'", "''") + "'", "", 0)
                If r Is Nothing Then
                    r = OO_00oOO.DataTables("Users").AddNew(1)
                End If

                For Each f As String In {"userid", "name", "position", "mobile", "gender", "email", "weixinid", "avatar", "status"}
                    r(f) = rec(f)
                Next
                If Not rec("department") Is Nothing Then
                    r("department") = HttpFunctions.CompressJson(rec("department")).Trim("["c, "]"c)
                End If
                If Not rec("extattr") Is Nothing Then
                    r("extattr") = HttpFunctions.CompressJson(rec("extattr")("attrs")).Trim("["c, "]"c)
                End If
            Next
            ' One Save after the loop writes all added and changed rows together.
            OO_00oOO.DataTables("Users").Save()
        Else
            MessageBox.Show(json.ToString)
        End If

    End Sub

    Public Sub CreateMenu(ByVal e As Foxtable.ControlEventArgs)

        Dim url = "https://qyapi.weixin.qq.com/cgi-bin/menu/create?access_token={0}&agentid={1}"
        Dim token = OO_00oOO.Functions.Execute("GetQYAccessToken")
        Dim appid As String = e.Form.Controls("NumericComboBox1").Value
        ' TextBox1 must hold the menu JSON, which is sent unchanged as the request body.
        Dim json As String = e.Form.Controls("TextBox1").Value
        url = OO_00oOO.CExp(url, token, appid)
        Dim hc As New HttpClient(url)
        hc.Content = json
        Dim jobj = JObject.Parse(hc.GetData)

        If jobj("errcode") = "0" Then
            MessageBox.Show("菜单设置成功!")
        Else
            MessageBox.Show(jobj.ToString())
        End If

    End Sub

    ''' <summary>
    ''' 推送用户信息
    ''' </summary>
    Public Sub PushUser(ByVal e As Foxtable.ControlEventArgs)

        Dim row As Foxtable.Row = OO_00oOO.Tables("Users").Current

        Dim url = "https://qyapi.weixin.qq.com/cgi-bin/user/get?access_token={0}&userid={1}"
        url = OO_00oOO.CExp(url, OO_00oOO.Functions.Execute("GetQYAccessToken"), row("userid"))
        Dim hc As New HttpClient(url)

        Dim json = JObject.Parse(hc.GetData)

        ' The lookup decides the action: errcode 60111, handled as user not found, leads to
        ' create; 0 leads to update; any other reply is shown and the method stops.
        If json("errcode") = "60111" Then
            '不存在
            url = "https://qyapi.weixin.qq.com/cgi-bin/user/create?access_token={0}"
        ElseIf json("errcode") = "0" Then
            '已经存在
            url = "https://qyapi.weixin.qq.com/cgi-bin/user/update?access_token={0}"
        Else
            MessageBox.Show(json.ToString)
            Exit Sub
        End If


        ' A fresh token is fetched for the create or update call.
        hc = New HttpClient(OO_00oOO.CExp(url, OO_00oOO.Functions.Execute("GetQYAccessToken")))

        '组装json数据
        json = New Newtonsoft.Json.Linq.JObject
        ' Only these seven fields are sent, all as strings; avatar, status and extattr are not
        ' pushed.
        For Each f As String In {"userid", "name", "position", "mobile", "gender", "email", "weixinid"}
            json(f) = row(f).ToString
        Next
        ' The stored department text is split on commas into a string array, so 2,5 becomes
        ' ["2","5"].
        json("department") = New Newtonsoft.Json.Linq.JArray(row("department").Split(","))

        hc.Content = json.ToString
        json = JObject.Parse(hc.GetData)

        If json("errcode") = "0" Then
            MessageBox.Show("用户更新/更新成功")
        Else
            MessageBox.Show(json.ToString)
        End If

    End Sub
End Module
