' Stand-in for the host program's API (namespace Foxtable), tables and SQL: only the members that the
' program calls. Every table lives in one SQLite database (setting FOXTABLE_DB), which is made from the
' program's schema.sql when the file is missing.
Namespace Foxtable

    Partial Public Module OO_00oOO
        Private ReadOnly Loaded As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Shown As New Dictionary(Of String, Table)(StringComparer.OrdinalIgnoreCase)

        Friend Function Setting(name As String, fallback As String) As String
            Dim value = Environment.GetEnvironmentVariable(name)
            Return If(String.IsNullOrEmpty(value), fallback, value)
        End Function

        ' FOXTABLE_HOSTS: space-separated pairs FROM=TO; a URL that starts with FROM is sent to TO instead.
        Friend Function MapUrl(url As String) As String
            For Each pair In Setting("FOXTABLE_HOSTS", "https://qyapi.weixin.qq.com/=http://127.0.0.1:8090/ http://10.80.137.224/=http://127.0.0.1:8080/ http://wxserver.example/=http://127.0.0.1:8080/").Split(" "c)
                Dim fromTo = pair.Split("="c)
                If url.StartsWith(fromTo(0), StringComparison.OrdinalIgnoreCase) Then Return fromTo(1) & url.Substring(fromTo(0).Length)
            Next
            Return url
        End Function

        Friend Function Connect() As SqliteConnection
            Dim file = Setting("FOXTABLE_DB", "foxtable.db")
            Dim isNew = Not IO.File.Exists(file)
            Dim connection As New SqliteConnection("Data Source=" & file)
            connection.Open()
            If isNew Then
                Using command As New SqliteCommand(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")), connection)
                    command.ExecuteNonQuery()
                End Using
            End If
            Return connection
        End Function

        Friend Function Query(sql As String) As DataTable
            Dim table As New DataTable
            Using connection = Connect(), adapter As New SqliteDataAdapter(sql, connection)
                adapter.Fill(table)
            End Using
            Return table
        End Function

        ' Writes added, changed and deleted rows to their table; an added row gets its _Identify back.
        Friend Sub Save(ParamArray rows() As System.Data.DataRow)
            If rows.Length = 0 Then Return
            Using connection = Connect(), adapter As New SqliteDataAdapter($"SELECT * FROM [{rows(0).Table.TableName}]", connection), builder As New SqliteCommandBuilder(adapter)
                AddHandler adapter.RowUpdated, Sub(sender, e) If e.StatementType = StatementType.Insert Then e.Row("_Identify") = New SqliteCommand("SELECT last_insert_rowid()", connection).ExecuteScalar()
                adapter.Update(rows)
            End Using
        End Sub

        Public ReadOnly Property DataTables(name As String) As DataTable
            Get
                If Not Loaded.ContainsKey(name) Then
                    Loaded(name) = Query($"SELECT * FROM [{name}]")
                    Loaded(name).TableName = name
                End If
                Return Loaded(name)
            End Get
        End Property

        Public ReadOnly Property Tables(name As String) As Table
            Get
                If Not Shown.ContainsKey(name) Then Shown(name) = New Table With {.DataSource = DataTables(name)}
                Return Shown(name)
            End Get
        End Property

        Public Function CExp(format As String, ParamArray args() As Object) As String
            Return String.Format(format, args)
        End Function

        Public Class Functions
            Private Shared ReadOnly Holders As New List(Of Type)

            ' The program hands in the module that holds its custom functions.
            Public Shared Sub Add(holder As Type)
                Holders.Add(holder)
            End Sub

            Public Shared Function Execute(name As String, ParamArray args() As Object) As Object
                For Each holder In Holders
                    Dim method = holder.GetMethod(name)
                    If method IsNot Nothing Then Return method.Invoke(Nothing, New Object() {args})
                Next
                Throw New MissingMethodException(name)
            End Function
        End Class

        Public Class FileSys
            Public Shared Sub WriteAllText(path As String, text As String, append As Boolean, encoding As Text.Encoding)
                If append Then IO.File.AppendAllText(path, text, encoding) Else IO.File.WriteAllText(path, text, encoding)
            End Sub

            Public Shared Function GetName(path As String) As String
                Return path.Substring(path.LastIndexOfAny({"\"c, "/"c}) + 1)
            End Function
        End Class
    End Module

    Public Class DataTable
        Inherits System.Data.DataTable

        Public Function Find(filter As String, sort As String, index As Integer) As DataRow
            Dim found = [Select](filter, sort)
            Return If(index < found.Length, New DataRow(found(index)), Nothing)
        End Function

        ''' <summary>
        ''' This stub searches only the rows already loaded, while Foxtable's SQLFind queries the
        ''' backend database.
        ''' </summary>
        Public Function SQLFind(filter As String, sort As String, index As Integer) As DataRow
            Return Find(filter, sort, index)
        End Function

        Public Function AddNew(count As Integer) As DataRow
            Dim row As DataRow = Nothing
            For i = 1 To count
                row = New DataRow(Rows.Add())
            Next
            Return row
        End Function

        Public Sub DeleteFor(filter As String)
            For Each row In [Select](filter)
                row.Delete()
            Next
        End Sub

        Public Function GetValues(column As String, filter As String, sort As String) As List(Of String)
            Dim view As New DataView(Me, filter, If(sort > "", sort, column), DataViewRowState.CurrentRows)
            Return view.ToTable(True, column).Rows.Cast(Of System.Data.DataRow).Select(Function(r) r(0).ToString).ToList
        End Function

        Public Sub Save()
            OO_00oOO.Save(Rows.Cast(Of System.Data.DataRow).ToArray)
        End Sub
    End Class

    Public Class DataRow
        Private ReadOnly Row As System.Data.DataRow

        Friend Sub New(row As System.Data.DataRow)
            Me.Row = row
        End Sub

        ' A string column reads back as "" rather than DBNull.
        Default Public Property Item(name As String) As Object
            Get
                Dim value = Row(name)
                Return If(value Is DBNull.Value AndAlso Row.Table.Columns(name).DataType Is GetType(String), "", value)
            End Get
            Set(value As Object)
                If TypeOf value Is JValue Then value = CType(value, JValue).Value
                Row(name) = If(value, DBNull.Value)
            End Set
        End Property

        Public Sub Save()
            OO_00oOO.Save(Row)
        End Sub

        Public Sub Delete()
            Row.Delete()
        End Sub

        ' Drops the row from memory only.
        Public Sub Remove()
            Row.Table.Rows.Remove(Row)
        End Sub
    End Class

    Public Class Row
        Inherits DataRow

        Friend Sub New(row As System.Data.DataRow)
            MyBase.New(row)
        End Sub
    End Class

    ' A table as a form shows it; the main form's grid binds to it, and its selected row is Current.
    Public Class Table
        Inherits Windows.Forms.BindingSource

        Public Shadows ReadOnly Property Current As Row
            Get
                Dim view = TryCast(MyBase.Current, DataRowView)
                Return If(view Is Nothing, Nothing, New Row(view.Row))
            End Get
        End Property

        Public ReadOnly Property Rows As List(Of Row)
            Get
                Return CType(DataSource, DataTable).Select().Select(Function(r) New Row(r)).ToList
            End Get
        End Property
    End Class

    Public Class DataTableBuilder
        Private ReadOnly Table As New DataTable

        Public Sub New(name As String)
            Table.TableName = name
        End Sub

        ''' <summary>
        ''' This stub ignores length, while Foxtable uses it as the length of a string column.
        ''' </summary>
        Public Sub AddDef(name As String, type As Type, Optional length As Integer = 0)
            Table.Columns.Add(name, type)
        End Sub

        Public Function Build(inMemory As Boolean) As DataTable
            Return Table
        End Function
    End Class

    Public Class SQLCommand
        ''' <summary>
        ''' ConnectionName is never read in this stub, so every command runs on the one SQLite
        ''' database, unlike Foxtable, where it picks the external data source.
        ''' </summary>
        Public Property ConnectionName As String
        Public Property CommandText As String

        ' {name} stands for the table's quoted name.
        Private ReadOnly Property Sql As String
            Get
                Return Text.RegularExpressions.Regex.Replace(CommandText, "\{(.+?)\}", "[$1]")
            End Get
        End Property

        Public Function ExecuteReader(Optional withKey As Boolean = False) As DataTable
            Return Query(Sql)
        End Function

        Public Function ExecuteScalar() As Object
            Using connection = Connect(), command As New SqliteCommand(Sql, connection)
                Return command.ExecuteScalar()
            End Using
        End Function
    End Class

    Public Class Syscmd
        Public Class Project
            ' Stand-in for the host's project update: there is no update server here, so nothing is updated.
            Public Shared Function Update(prompt As Boolean, force As Boolean) As Boolean
                Return True
            End Function
        End Class
    End Class

    Public Module Num9
    End Module

End Namespace
