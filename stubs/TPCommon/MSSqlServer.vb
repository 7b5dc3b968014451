' Stand-in for the maker's helper library (TPCommonDB.MSSqlServer), which is not to be had.
' It runs the library's SQL with the .NET Framework's System.Data.SqlClient, holding only the members the library calls.
Namespace TPCommonDB

    Public Class MSSqlServer

        Public Const TableField_TimeStamp As String = "TimeStampCol"
        Public Const DBNumericFormat As String = "D"
        Public Const CommandTimeOutForUpdate As Integer = 360

        Public Enum ReturnValueType
            None = 0
            NoReturnValue
            SPReturnValue
            ReturnValue
            DataReader
            SQLReader
            ResultSet
        End Enum

        Public Class DBParameters
            Public Property Server As String
            Public Property Database As String
            Public Property User As String
            Public Property Password As String
        End Class

        Public Class StoredProcedureProperty
            Friend ReadOnly StoredProcedureName As String
            Friend ReadOnly TimeStampFieldName As String
            Friend ReadOnly IDFieldName As String

            Public Sub New(ByVal StoredProcedureName As String,
                           Optional ByVal TimeStampFieldName As String = Nothing,
                           Optional ByVal IDFieldName As String = Nothing)
                Me.StoredProcedureName = StoredProcedureName
                Me.TimeStampFieldName = ParameterName(TimeStampFieldName)
                Me.IDFieldName = ParameterName(IDFieldName)
            End Sub

            Public Property ParametersName As String()
            Public Property ParametersValue As Object()
            Public Property TimeStampFieldValue As Object
            Public Property IDFieldValue As Object
        End Class

        Private Shared Function ParameterName(ByVal Name As String) As String
            If String.IsNullOrEmpty(Name) OrElse Name.StartsWith("@") Then Return Name
            Return "@" & Name
        End Function

        Public Function OpenDBConn(ByVal DBParams As DBParameters,
                                   Optional ByVal MaxPoolSize As Integer = 100,
                                   Optional ByVal ConnectTimeout As Integer = 15) As SqlConnection
            Dim csb As New SqlConnectionStringBuilder()
            csb.DataSource = DBParams.Server
            csb.InitialCatalog = DBParams.Database
            If String.IsNullOrEmpty(DBParams.User) Then
                csb.IntegratedSecurity = True
            Else
                csb.UserID = DBParams.User
                csb.Password = DBParams.Password
            End If
            csb.MaxPoolSize = MaxPoolSize
            csb.ConnectTimeout = ConnectTimeout
            Dim conn As New SqlConnection(csb.ConnectionString)
            conn.Open()
            Return conn
        End Function

        Public Function ExecuteScalar(ByVal SQLQuery As String, ByVal DBConn As SqlConnection) As Object
            Using cmd As New SqlCommand(SQLQuery, DBConn)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader(ByVal SQLQuery As String, ByVal DBConn As SqlConnection,
                                      Optional ByVal Behavior As CommandBehavior = CommandBehavior.Default,
                                      Optional ByVal QueryTimeOut As Integer = 360) As SqlDataReader
            Dim cmd As New SqlCommand(SQLQuery, DBConn)
            cmd.CommandTimeout = QueryTimeOut
            Return cmd.ExecuteReader(Behavior)
        End Function

        Public Function ExecuteNonQuery(ByVal SQLQuery As String, ByVal DBConn As SqlConnection,
                                        Optional ByVal QueryTimeOut As Integer = 360) As Integer
            Using cmd As New SqlCommand(SQLQuery, DBConn)
                cmd.CommandTimeout = QueryTimeOut
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function GetDataTable(ByVal SQLQuery As String, ByVal DBConn As SqlConnection,
                                     ByVal PrimaryKey As Object,
                                     Optional ByVal QueryTimeOut As Integer = 360) As DataTable
            Using cmd As New SqlCommand(SQLQuery, DBConn)
                cmd.CommandTimeout = QueryTimeOut
                Dim dt As DataTable = Fill(cmd)
                SetPrimaryKey(dt, PrimaryKey)
                Return dt
            End Using
        End Function

        Public Function GetDataTable(ByVal SPProperty As StoredProcedureProperty,
                                     ByVal DBConn As SqlConnection) As DataTable
            Using cmd As SqlCommand = BuildCommand(SPProperty, DBConn, 360)
                Dim dt As DataTable = Fill(cmd)
                ReadOutputs(SPProperty, cmd)
                Return dt
            End Using
        End Function

        Public Function GetTableSchema(ByVal TableName As String, ByVal DBConn As SqlConnection,
                                       Optional ByVal PrimaryKey As String() = Nothing) As DataTable
            Return GetDataTable("SELECT * FROM " & TableName & " WHERE 1 = 0", DBConn, PrimaryKey)
        End Function

        Public Function ExecStoredProcedure(ByVal SPProperty As StoredProcedureProperty,
                                            ByVal DBConn As SqlConnection,
                                            Optional ByVal ReturnType As ReturnValueType = ReturnValueType.None,
                                            Optional ByVal QueryTimeOut As Integer = 360) As Object
            Dim cmd As SqlCommand = BuildCommand(SPProperty, DBConn, QueryTimeOut)
            Select Case ReturnType
                Case ReturnValueType.NoReturnValue
                    cmd.ExecuteNonQuery()
                    ReadOutputs(SPProperty, cmd)
                    Return Nothing
                Case ReturnValueType.SPReturnValue, ReturnValueType.ReturnValue
                    Dim ret As SqlParameter = cmd.Parameters.Add("@RETURN_VALUE", SqlDbType.Int)
                    ret.Direction = ParameterDirection.ReturnValue
                    cmd.ExecuteNonQuery()
                    ReadOutputs(SPProperty, cmd)
                    Return ret.Value
                Case ReturnValueType.DataReader, ReturnValueType.SQLReader, ReturnValueType.ResultSet
                    Return cmd.ExecuteReader(CommandBehavior.Default)
                Case Else
                    Dim dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    If dr.FieldCount > 0 Then Return dr
                    dr.Close()
                    ReadOutputs(SPProperty, cmd)
                    Return dr.RecordsAffected
            End Select
        End Function

        Private Shared Function Fill(ByVal cmd As SqlCommand) As DataTable
            Dim dt As New DataTable()
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Private Shared Sub SetPrimaryKey(ByVal dt As DataTable, ByVal PrimaryKey As Object)
            Dim names As String()
            If PrimaryKey Is Nothing Then
                Return
            ElseIf TypeOf PrimaryKey Is String Then
                names = New String() {CStr(PrimaryKey)}
            ElseIf TypeOf PrimaryKey Is String() Then
                names = CType(PrimaryKey, String())
            Else
                Throw New ArgumentException("PrimaryKey must be a String or a String()")
            End If
            If names.Length = 0 Then Return
            Dim cols(names.Length - 1) As DataColumn
            For i As Integer = 0 To names.Length - 1
                cols(i) = dt.Columns(names(i))
                If cols(i) Is Nothing Then Throw New ArgumentException("Column " & names(i) & " is not in the result")
            Next
            dt.PrimaryKey = cols
        End Sub

        Private Shared Function BuildCommand(ByVal spp As StoredProcedureProperty, ByVal DBConn As SqlConnection,
                                             ByVal QueryTimeOut As Integer) As SqlCommand
            Dim names As String() = If(spp.ParametersName, New String() {})
            Dim values As Object() = If(spp.ParametersValue, New Object() {})
            If names.Length <> values.Length Then Throw New ArgumentException("ParametersName and ParametersValue differ in length")

            Dim cmd As New SqlCommand(spp.StoredProcedureName, DBConn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = QueryTimeOut
            For i As Integer = 0 To names.Length - 1
                Dim value As Object = values(i)
                If value Is Nothing Then
                    value = DBNull.Value
                ElseIf value.GetType().IsEnum Then
                    value = Convert.ChangeType(value, [Enum].GetUnderlyingType(value.GetType()))
                End If
                Dim name As String = ParameterName(names(i))
                If String.Equals(name, spp.TimeStampFieldName, StringComparison.OrdinalIgnoreCase) Then
                    AddOutput(cmd, name, SqlDbType.BigInt, value)
                ElseIf String.Equals(name, spp.IDFieldName, StringComparison.OrdinalIgnoreCase) Then
                    AddOutput(cmd, name, If(TypeOf value Is Long, SqlDbType.BigInt, SqlDbType.Int), value)
                Else
                    cmd.Parameters.AddWithValue(name, value)
                End If
            Next
            Return cmd
        End Function

        Private Shared Sub AddOutput(ByVal cmd As SqlCommand, ByVal name As String, ByVal type As SqlDbType, ByVal value As Object)
            Dim p As SqlParameter = cmd.Parameters.Add(name, type)
            p.Direction = ParameterDirection.InputOutput
            p.Value = value
        End Sub

        Private Shared Sub ReadOutputs(ByVal spp As StoredProcedureProperty, ByVal cmd As SqlCommand)
            If spp.TimeStampFieldName IsNot Nothing AndAlso cmd.Parameters.Contains(spp.TimeStampFieldName) Then
                spp.TimeStampFieldValue = cmd.Parameters(spp.TimeStampFieldName).Value
            End If
            If spp.IDFieldName IsNot Nothing AndAlso cmd.Parameters.Contains(spp.IDFieldName) Then
                spp.IDFieldValue = cmd.Parameters(spp.IDFieldName).Value
            End If
        End Sub

    End Class

End Namespace
