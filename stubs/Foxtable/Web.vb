' Stand-in for the host program's API (namespace Foxtable), web side: its HTTP server and request, its
' page builder wui, its HTTP client and the other helpers that the program calls. Addresses pass
' through the FOXTABLE_HOSTS map.
Namespace Foxtable

    Partial Public Module OO_00oOO
        Public Class HttpServer
            Public Shared ReadOnly Prefixes As New List(Of String)
            Public Shared WebPath As String
            Public Shared Event Request(e As RequestEventArgs)
            Private Shared Listener As Net.HttpListener

            Public Shared Sub Start()
                Listener = New Net.HttpListener
                For Each prefix In Prefixes.Select(AddressOf MapUrl).Distinct
                    Listener.Prefixes.Add(prefix)
                Next
                Listener.Start()
                Dim serving = Listener
                Call New Threading.Thread(Sub() Serve(serving)) With {.IsBackground = True}.Start()
            End Sub

            Private Shared Sub Serve(serving As Net.HttpListener)
                Do
                    Dim context As Net.HttpListenerContext
                    Try
                        context = serving.GetContext()
                    Catch
                        Return
                    End Try
                    Dim e As New RequestEventArgs(context)
                    Try
                        RaiseEvent Request(e)
                    Catch
                        context.Response.StatusCode = 500
                    End Try
                    Dim body = Text.Encoding.UTF8.GetBytes(e.Output.ToString)
                    context.Response.ContentType = "text/html; charset=utf-8"
                    context.Response.OutputStream.Write(body, 0, body.Length)
                    context.Response.Close()
                Loop
            End Sub

            Public Shared Sub Close()
                Listener?.Close()
            End Sub
        End Class
    End Module

    Public Class ControlEventArgs
        ' Late bound, as the handlers read their controls' Value by name.
        Public ReadOnly Form As Object

        Public Sub New(form As Windows.Forms.Form)
            Me.Form = form
        End Sub
    End Class

    ' Cookies of a request; a missing one reads as Nothing.
    Public Class CookieValues
        Inherits Dictionary(Of String, String)

        Default Public Shadows Property Item(name As String) As String
            Get
                Dim value As String = Nothing
                TryGetValue(name, value)
                Return value
            End Get
            Set(value As String)
                MyBase.Item(name) = value
            End Set
        End Property
    End Class

    Public Class RequestEventArgs
        Public ReadOnly Request As Net.HttpListenerRequest
        Public ReadOnly Path As String
        Public ReadOnly GetValues As New Dictionary(Of String, String)
        Public ReadOnly PostValues As New Dictionary(Of String, String)
        Public ReadOnly Cookies As New CookieValues
        Friend ReadOnly Output As New Text.StringBuilder
        Private ReadOnly Response As Net.HttpListenerResponse

        Friend Sub New(context As Net.HttpListenerContext)
            Request = context.Request
            Response = context.Response
            Path = Uri.UnescapeDataString(Request.Url.AbsolutePath.Substring(1))
            Fill(GetValues, Request.QueryString)
            If Request.HasEntityBody Then
                Fill(PostValues, Web.HttpUtility.ParseQueryString(New IO.StreamReader(Request.InputStream, Text.Encoding.UTF8).ReadToEnd, Text.Encoding.UTF8))
            End If
            For Each cookie As Net.Cookie In Request.Cookies
                Cookies(cookie.Name) = Uri.UnescapeDataString(cookie.Value)
            Next
        End Sub

        Private Shared Sub Fill(values As Dictionary(Of String, String), from As Specialized.NameValueCollection)
            For Each name In from.AllKeys.Where(Function(n) n IsNot Nothing)
                values(name) = from(name)
            Next
        End Sub

        Public Sub WriteString(text As String)
            Output.Append(text)
        End Sub

        Public Sub AppendCookie(name As String, value As String)
            Response.AppendCookie(New Net.Cookie(name, Uri.EscapeDataString(value), "/"))
        End Sub
    End Class

    ' One element of a page: its HTML, where "<!--c-->" takes its children and "<!--a-->" its Attribute.
    Public Class wPart
        Friend Page As wui, Parent As String, Id As String, Html As String
        Public Attribute As String
        Public msec As Integer
    End Class

    Public Class wInputGroup
        Inherits wPart

        Public Sub AddInput(id As String, label As String, type As String)
            Page.Place(Of wPart)(Me.Id, id, $"<label>{wui.H(label)} <input id='{id}' name='{id}' type='{type}'></label><br>")
        End Sub

        Public Function AddSelect(id As String, label As String, values As String) As wPart
            Dim options = String.Concat(values.Split("|"c).Select(Function(v) $"<option>{wui.H(v)}</option>"))
            Return Page.Place(Of wPart)(Me.Id, id, $"<label>{wui.H(label)} <select id='{id}' name='{id}' <!--a-->>{options}</select></label><br>")
        End Function
    End Class

    Public Class wButtonGroup
        Inherits wPart

        Public Sub Add(id As String, text As String, type As String, Optional href As String = "")
            Page.Place(Of wPart)(Me.Id, id, If(href > "", $"<a id='{id}' href='{href}'>{wui.H(text)}</a> ", $"<button id='{id}' type='{type}'>{wui.H(text)}</button> "))
        End Sub
    End Class

    Public Class wGrid
        Inherits wPart

        Public Sub Add(id As String, text As String, image As String, href As String)
            Page.Place(Of wPart)(Me.Id, id, $"<a id='{id}' href='{href}'><img src='{image}' alt=''>{wui.H(text)}</a> ")
        End Sub
    End Class

    Public Class wTable
        Inherits wPart

        Public Sub CreateFromDataTable(table As System.Data.DataTable)
            CreateFromDataTable(table, False, "", "")
        End Sub

        ' Only the listed columns are shown, when any are listed.
        Public Sub CreateFromDataTable(table As System.Data.DataTable, editable As Boolean, filter As String, sort As String, ParamArray columns() As String)
            If columns.Length = 0 Then columns = table.Columns.Cast(Of Data.DataColumn).Select(Function(c) c.ColumnName).ToArray
            Dim rows = New Data.DataView(table, filter, sort, Data.DataViewRowState.CurrentRows).Cast(Of Data.DataRowView)
            Html = Html.Replace("<!--c-->", "<tr>" & String.Concat(columns.Select(Function(c) $"<th>{wui.H(c)}</th>")) & "</tr>" &
                String.Concat(rows.Select(Function(r) "<tr>" & String.Concat(columns.Select(Function(c) $"<td>{wui.H(r(c).ToString)}</td>")) & "</tr>")))
        End Sub
    End Class

    ' The host's page builder: elements placed under their parent's id, built into one HTML page.
    Public Class wui
        Private ReadOnly Parts As New List(Of wPart)
        Private ReadOnly Head As New Text.StringBuilder, Tail As New Text.StringBuilder

        Friend Shared Function H(text As String) As String
            Return Security.SecurityElement.Escape(text)
        End Function

        Friend Function Place(Of T As {wPart, New})(parent As String, id As String, html As String) As T
            Dim part As New T With {.Page = Me, .Parent = parent, .Id = id, .Html = html}
            Parts.Add(part)
            Return part
        End Function

        Public Sub AddPageTitle(parent As String, id As String, title As String, subtitle As String)
            Place(Of wPart)(parent, id, $"<div id='{id}'><h1>{H(title)}</h1><p>{H(subtitle)}</p></div>")
        End Sub

        Public Function AddToptips(parent As String, id As String, text As String) As wPart
            Return Place(Of wPart)(parent, id, $"<div id='{id}'>{H(text)}</div><script>setTimeout(function(){{document.getElementById('{id}').style.display='none'}},<!--m-->)</script>")
        End Function

        Public Sub AddForm(parent As String, id As String, action As String)
            Place(Of wPart)(parent, id, $"<form id='{id}' method='post' action='{action}'><!--c--></form>")
        End Sub

        Public Function AddInputGroup(parent As String, id As String, title As String) As wInputGroup
            Return Place(Of wInputGroup)(parent, id, $"<fieldset id='{id}'><legend>{H(title)}</legend><!--c--></fieldset>")
        End Function

        Public Function AddButtonGroup(parent As String, id As String, block As Boolean) As wButtonGroup
            Return Place(Of wButtonGroup)(parent, id, $"<div id='{id}'><!--c--></div>")
        End Function

        Public Function AddGrid(parent As String, id As String) As wGrid
            Return Place(Of wGrid)(parent, id, $"<div id='{id}'><!--c--></div>")
        End Function

        Public Function AddTable(parent As String, id As String) As wTable
            Return Place(Of wTable)(parent, id, $"<table id='{id}' border='1'><!--c--></table>")
        End Function

        Public Sub InsertHTML(html As String)
            Head.Append(html)
        End Sub

        Public Sub AppendHTML(html As String, Optional inHead As Boolean = False)
            If inHead Then Head.Append(html) Else Tail.Append(html)
        End Sub

        ' The page's script sets the cookie; days < 0 keeps it for the browser session.
        Public Sub AppendCookie(name As String, value As String, days As Integer)
            Head.Append($"<script>document.cookie='{name}='+encodeURIComponent('{Web.HttpUtility.JavaScriptStringEncode(value)}')+'; path=/{If(days >= 0, "; max-age=" & days * 86400, "")}'</script>")
        End Sub

        Public Sub DeleteCookie(name As String)
            AppendCookie(name, "", 0)
        End Sub

        Private Function Children(parent As String) As String
            Return String.Concat(Parts.Where(Function(p) p.Parent = parent).Select(Function(p) p.Html.Replace("<!--a-->", p.Attribute).Replace("<!--m-->", p.msec.ToString).Replace("<!--c-->", Children(p.Id))))
        End Function

        Public Function Build() As String
            Return $"<!DOCTYPE html><html><head><meta charset='utf-8'>{Head}</head><body>{Children("")}{Tail}</body></html>"
        End Function
    End Class

    Public Class HttpClient
        Private ReadOnly Url As String
        Public Content As String
        Public ReadOnly Files As New Dictionary(Of String, String)

        Public Sub New(url As String)
            Me.Url = MapUrl(url)
        End Sub

        ' GET; a POST of Content when it is set; a multipart POST of Files when there are any. "" on failure.
        Public Function GetData() As String
            Try
                Using client As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
                    If Files.Count > 0 Then
                        Dim boundary = Guid.NewGuid.ToString("N")
                        Dim body As IEnumerable(Of Byte) = {}
                        For Each file In Files
                            body = body.Concat(client.Encoding.GetBytes($"--{boundary}{vbCrLf}Content-Disposition: form-data; name=""{file.Key}""; filename=""{FileSys.GetName(file.Value)}""{vbCrLf}{vbCrLf}")).Concat(IO.File.ReadAllBytes(file.Value)).Concat(client.Encoding.GetBytes(vbCrLf))
                        Next
                        client.Headers.Add("Content-Type", "multipart/form-data; boundary=" & boundary)
                        Return client.Encoding.GetString(client.UploadData(Url, body.Concat(client.Encoding.GetBytes($"--{boundary}--{vbCrLf}")).ToArray))
                    End If
                    Return If(Content Is Nothing, client.DownloadString(Url), client.UploadString(Url, Content))
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class

    Public Class HttpFunctions
        Public Shared Function CompressJson(json As JToken) As String
            Return json.ToString(Newtonsoft.Json.Formatting.None)
        End Function
    End Class

    Public Class Rand
        Private Shared ReadOnly Random As New Random

        Public Shared Function NextString(length As Integer) As String
            Const Letters = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
            Return New String(Enumerable.Range(0, length).Select(Function(i) Letters(Random.Next(Letters.Length))).ToArray)
        End Function
    End Class

    Public Class Ooo
        ' AES with keys made from the two texts; the cipher text in hex, safe in a cookie and a filter.
        Public Shared Function EncryptText(plainText As String, key As String, iv As String) As String
            Using aes = Security.Cryptography.Aes.Create(), md5 = Security.Cryptography.MD5.Create()
                aes.Key = md5.ComputeHash(Text.Encoding.UTF8.GetBytes(key))
                aes.IV = md5.ComputeHash(Text.Encoding.UTF8.GetBytes(iv))
                Dim plain = Text.Encoding.UTF8.GetBytes(plainText)
                Return BitConverter.ToString(aes.CreateEncryptor.TransformFinalBlock(plain, 0, plain.Length)).Replace("-", "")
            End Using
        End Function
    End Class

End Namespace
