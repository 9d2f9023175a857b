' Routes each incoming HTTP request by its path. The two WeChat callback paths get a signature
' check, page paths go to named Foxtable functions, and "addnew" goes to AddNewCls. Option Compare
' Text makes the Select Case path matches case-insensitive.
Option Compare Text

Imports Foxtable

Partial Public Module UserCode
    '以下代码初始化时自动执行
    Public Sub Initialize()
        If Not Syscmd.Project.Update(False, False) Then Return
    End Sub

    Public Sub HttpRequest(e As RequestEventArgs)
        Select Case e.path
            Case "fzwx", "fzwx1"
                ' 创建WXBizCrypt实例时，corpid是企业号的标识
                Dim wxcpt = New WXBizCrypt("<CORP_ID>", "<TOKEN>", "<ENCODING_AES_KEY>")
                ' Only GET requests are signature-checked; other methods on these paths get no
                ' handling here.
                If e.Request.HttpMethod = "GET" Then
                    wxcpt.CheckQYSignature(e)
                End If
        End Select
        ' A separate Select Case, so a request never goes through both blocks. Paths matching
        ' neither block are left unhandled.
        Select Case e.path
            Case "logon.htm"
                Functions.Execute("WebUIEvent", e)
            Case "exit.htm"
                Functions.Execute("WebUIEvent_tc", e)
            Case "default.htm"
                Functions.Execute("WebUIEvent_zhuce", e)
            Case "filter.htm"
                Functions.Execute("WebUIEvent_s", e)
            Case "list.htm"
                Functions.Execute("WebUIEvent_ssb", e)
            Case "chaxun.htm"
                Functions.Execute("WebUIEvent_csb", e)
            Case "addnew"
                ' A new AddNewCls is built around the request and used just for this single AddNew
                ' call.
                Call New AddNewCls(e).AddNew()
        End Select
    End Sub

End Module
