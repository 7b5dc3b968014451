' Stands in for Microsoft SQL Server, which is not to be had here: a small server that speaks to
' System.Data.SqlClient the part of the TDS protocol (7.4) that the library's calls use, on the
' loopback address, and hands every statement to MariaDB through MySqlConnector.
' Settings: ZV_TDS_PORT (where it listens), ZV_MARIADB_PORT, ZV_DB_USER, ZV_DB_PASSWORD (the
' MariaDB server it uses); the database is the one named at login.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports MySqlConnector

Module Program

    Private Function Setting(ByVal Name As String, ByVal DefaultValue As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(Name)
        Return If(String.IsNullOrEmpty(value), DefaultValue, value)
    End Function

    Sub Main()
        Dim csb As New MySqlConnectionStringBuilder()
        csb.Server = "127.0.0.1"
        csb.Port = CUInt(Setting("ZV_MARIADB_PORT", "13306"))
        csb.UserID = Setting("ZV_DB_USER", "zenravia")
        csb.Password = Setting("ZV_DB_PASSWORD", "zenravia")
        csb.SslMode = MySqlSslMode.None
        csb.AllowUserVariables = True
        ' The server runs with NO_BACKSLASH_ESCAPES, so that a backslash in a string is a plain character, as in T-SQL.
        csb.NoBackslashEscapes = True
        csb.Pooling = False

        Dim listener As New TcpListener(IPAddress.Loopback, CInt(Setting("ZV_TDS_PORT", "14330")))
        listener.Start()
        Console.WriteLine("TDS stand-in listening on {0}", listener.LocalEndpoint)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New TdsSession(client, csb.ConnectionString)
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

End Module
