Imports System.Data.SqlClient

' The settings of stubs/start-database.sh, and the data a test inserts itself.
Public Module TestDatabase

    Private Function Setting(ByVal Name As String, ByVal DefaultValue As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(Name)
        Return If(String.IsNullOrEmpty(value), DefaultValue, value)
    End Function

    Public Function Params() As TPCommonDB.MSSqlServer.DBParameters
        Dim p As New TPCommonDB.MSSqlServer.DBParameters()
        p.Server = "127.0.0.1," & Setting("ZV_TDS_PORT", "14330")
        p.Database = Setting("ZV_DB_NAME", "zenravia")
        p.User = Setting("ZV_DB_USER", "zenravia")
        p.Password = Setting("ZV_DB_PASSWORD", "zenravia")
        Return p
    End Function

    ''' <summary>Runs SQL through the stand-in and returns the first column of the first row.</summary>
    Public Function Sql(ByVal Text As String) As Object
        Using conn As SqlConnection = New TPCommonDB.MSSqlServer().OpenDBConn(Params())
            Using cmd As New SqlCommand(Text, conn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>A code no other test uses.</summary>
    Public Function NewCode(Optional ByVal Prefix As String = "T") As String
        Return Prefix & Guid.NewGuid().ToString("N").Substring(0, 12).ToUpperInvariant()
    End Function

End Module
