''' <summary>
''' Checks that starting the program leaves the main form up, with its ten named buttons, a grid
''' whose data source is the very Users table object, a numeric up-down and the form's own value
''' text box.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub TheStartOpensTheMainFormWithItsControls()
        Assert.IsType(Of MainForm)(Window)
        For Each name In {"StartHttpServer", "StopHttpServer", "ImportUsers", "PullUserFromWeixin", "PushUser", "DeleteUser", "ExportAndSyncUsers", "GetMenu", "CreateMenu", "DeleteMenu"}
            Assert.IsType(Of Button)(Window.Controls(name))
        Next
        Assert.Same(Tables("Users"), CType(Window.Controls("Users"), DataGridView).DataSource)
        Assert.IsType(Of NumericUpDown)(Window.Controls("NumericComboBox1"))
        Assert.IsType(Of MainForm.ValueTextBox)(Window.Controls("TextBox1"))
    End Sub
End Class
