''' <summary>
''' The main form: table Users, the agent id, the menu JSON and a button for each handler of ButtonHandlers.vb.
''' </summary>
Public Class MainForm
    Inherits Form

    Public Sub New()
        Text = "企业微信"
        ClientSize = New Drawing.Size(900, 500)
        ' Each button is named and labelled after its handler's method and placed five to a row: i
        ' = 7 puts it in column 2 at x 255 and row 1 at y 35.
        Dim handlers As Action(Of Foxtable.ControlEventArgs)() = {
            AddressOf StartHttpServer, AddressOf StopHttpServer, AddressOf ImportUsers, AddressOf PullUserFromWeixin,
            AddressOf PushUser, AddressOf DeleteUser, AddressOf ExportAndSyncUsers, AddressOf GetMenu,
            AddressOf CreateMenu, AddressOf DeleteMenu}
        For i = 0 To handlers.Length - 1
            Dim handler = handlers(i)
            Dim button As New Button With {.Name = handler.Method.Name, .Text = handler.Method.Name,
                .Bounds = New Drawing.Rectangle(5 + (i Mod 5) * 125, 5 + (i \ 5) * 30, 120, 25)}
            ' handler is declared inside the loop, so each lambda captures its own handler rather
            ' than the last one.
            AddHandler button.Click, Sub() handler(New Foxtable.ControlEventArgs(Me))
            Controls.Add(button)
        Next
        Controls.Add(New Label With {.Text = "agentid", .Bounds = New Drawing.Rectangle(5, 70, 60, 20)})
        ' The handlers look these controls up by the names NumericComboBox1 and TextBox1, so
        ' renaming either one breaks them.
        Controls.Add(New NumericUpDown With {.Name = "NumericComboBox1", .Maximum = Integer.MaxValue, .Bounds = New Drawing.Rectangle(70, 68, 120, 20)})
        Controls.Add(New ValueTextBox With {.Name = "TextBox1", .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Bounds = New Drawing.Rectangle(635, 5, 260, 490)})
        ' Binding to Tables("Users") makes the selected grid row the Current row that the user
        ' handlers act on.
        Controls.Add(New DataGridView With {.Name = "Users", .DataSource = Foxtable.Tables("Users"), .Bounds = New Drawing.Rectangle(5, 100, 625, 395)})
    End Sub

    ''' <summary>A text box whose text the handlers read and write as Value.</summary>
    Public Class ValueTextBox
        Inherits TextBox

        Public Property Value As String
            Get
                Return Text
            End Get
            Set(value As String)
                Text = value
            End Set
        End Property
    End Class

End Class
