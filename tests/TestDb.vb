Imports System.IO
Imports POSMySQL.POSControl

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The database the tests run against: the server of POSINV_CONN (default 127.0.0.1:3307,
''' database posinv), loaded fresh from src/schema.sql for each test, together with the second
''' database (name + "2") that stands for another inventory's own server.
''' </summary>
Public Module TestDb
    Public Function ConnectionString() As String
        Dim s As String = Environment.GetEnvironmentVariable("POSINV_CONN")
        If String.IsNullOrEmpty(s) Then s = "Server=127.0.0.1;Port=3307;Database=posinv;Uid=pos;Pwd=pos"
        Return s
    End Function

    ''' <summary>Recreates both databases from the schema and returns an open connection to the first.</summary>
    Public Function Reset() As MySqlConnection
        Dim b As New MySqlConnectionStringBuilder(ConnectionString())
        Dim dbName As String = b.Database
        Dim schema As String = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql"))
        For Each name As String In {dbName, dbName & "2"}
            b.Database = ""
            Using c As New MySqlConnection(b.ConnectionString)
                c.Open()
                Exec(c, "DROP DATABASE IF EXISTS " & name & "; CREATE DATABASE " & name)
                c.ChangeDatabase(name)
                Call New MySqlScript(c, schema).Execute()
            End Using
        Next
        Dim conn As New MySqlConnection(ConnectionString())
        conn.Open()
        Return conn
    End Function

    Public Sub Exec(conn As MySqlConnection, sql As String)
        Using cmd As New MySqlCommand(sql, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Scalar(conn As MySqlConnection, sql As String) As Object
        Using cmd As New MySqlCommand(sql, conn)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function Rows(conn As MySqlConnection, sql As String) As DataTable
        Dim dt As New DataTable
        Using da As New MySqlDataAdapter(sql, conn)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>The module as the host program makes it.</summary>
    Public Function NewModule(conn As MySqlConnection, staffID As Integer, invID As Integer) As Global.POSInventoryJALLABEXModule.POSInventoryJALLABEXModule
        Return New Global.POSInventoryJALLABEXModule.POSInventoryJALLABEXModule(New CDBUtil(), conn, staffID, invID, 1)
    End Function
End Module
