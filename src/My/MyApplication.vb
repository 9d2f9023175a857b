' The program's start: the host's functions and HTTP server are joined to UserCode, then the main form opens.
Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            MainForm = New MainForm()
        End Sub

        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            Foxtable.Functions.Add(GetType(UserCode))
            AddHandler Foxtable.HttpServer.Request, AddressOf UserCode.HttpRequest
            UserCode.Initialize()
        End Sub
    End Class

End Namespace
