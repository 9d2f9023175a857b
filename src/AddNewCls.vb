' Checks that five posted order fields are present and non-empty, then saves them with the current
' time as a new 订单 row, writes that row's _Identify value to the response and removes the row.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode


    ''' <summary>
    ''' 公开插件逻辑代码
    ''' </summary>
    Public Class AddNewCls

        Private e As RequestEventArgs
        Public Sub New(ByVal e As RequestEventArgs)
            Me.e = e
        End Sub

        Public Sub AddNew()
            Dim arr() As String = {"产品", "客户", "数量", "单价", "日期"}
            '检查所有字段是否合法
            For Each s As String In arr
                ' The first missing or empty field sets the cookie and ends.
                If Not e.PostValues.ContainsKey(s) OrElse e.PostValues(s) = "" Then
                    e.AppendCookie("error", "请输入" & s)
                    Exit Sub
                End If
            Next

            Dim row As DataRow = DataTables("订单").AddNew(1)
            For Each s As String In arr
                ' The check above guarantees that each key exists and is non-empty here, so this
                ' lookup cannot miss.
                row(s) = e.PostValues(s)
            Next

            row("时间") = Now()
            row.Save()
            ' _Identify is read after Save and before Remove, while the row is still held.
            e.WriteString(row("_Identify"))
            row.Remove()
        End Sub
    End Class

End Module
