' Part of the SQL Server stand-in (see Program.vb): one client connection, from PRELOGIN to the
' end, with the MariaDB connection that runs its statements.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports MySqlConnector

Public Class TdsSession

    Private Const PacketTabularResult As Byte = &H4
    Private Const TokenColMetadata As Byte = &H81
    Private Const TokenRow As Byte = &HD1
    Private Const TokenDone As Byte = &HFD
    Private Const TokenDoneProc As Byte = &HFE
    Private Const TokenDoneInProc As Byte = &HFF
    Private Const TokenError As Byte = &HAA
    Private Const TokenEnvChange As Byte = &HE3
    Private Const TokenLoginAck As Byte = &HAD
    Private Const TokenReturnStatus As Byte = &H79
    Private Const TokenReturnValue As Byte = &HAC
    Private Const DoneMore As UShort = &H1
    Private Const DoneError As UShort = &H2
    Private Const DoneCount As UShort = &H10
    Private Const DoneAttention As UShort = &H20

    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _connectionString As String
    Private _db As MySqlConnection
    Private _packetSize As Integer = 4096
    Private _packetId As Byte

    Private Class RpcParameter
        Public Name As String
        Public IsOutput As Boolean
        Public Type As TdsType
        Public Value As Object
        Public Bound As MySqlParameter
    End Class

    Public Sub New(ByVal Client As TcpClient, ByVal ConnectionString As String)
        _client = Client
        _stream = Client.GetStream()
        _connectionString = ConnectionString
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(type)
                If message Is Nothing Then Exit Do
                ' Only PRELOGIN, LOGIN7, SQL batch, RPC and attention requests are served. Any
                ' other type, such as the transaction manager request that SqlClient sends for
                ' BeginTransaction, gets an error reply, whereas SQL Server would carry it out.
                Select Case type
                    Case &H12 : Send(PreLoginResponse())
                    Case &H10 : Send(Login(message))
                    Case &H1 : Send(Batch(message))
                    Case &H3 : Send(Rpc(message))
                    Case &H6 : Send(Tokens(Sub(w) WriteDone(w, TokenDone, DoneAttention, 0)))
                    Case Else : Send(Tokens(Sub(w) WriteFailure(w, TokenDone, "Unsupported request type " & type)))
                End Select
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            If _db IsNot Nothing Then _db.Dispose()
            _client.Close()
        End Try
    End Sub

#Region "Packets"

    Private Function ReadMessage(ByRef Type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header) Then Return Nothing
            Type = header(0)
            Dim body(((CInt(header(2)) << 8) Or header(3)) - 9) As Byte
            If Not ReadExactly(body) Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal buffer As Byte()) As Boolean
        Dim offset As Integer = 0
        While offset < buffer.Length
            Dim n As Integer = _stream.Read(buffer, offset, buffer.Length - offset)
            If n = 0 Then Return False
            offset += n
        End While
        Return True
    End Function

    Private Sub Send(ByVal payload As Byte())
        Dim offset As Integer = 0
        Do
            Dim n As Integer = Math.Min(_packetSize - 8, payload.Length - offset)
            Dim last As Boolean = offset + n >= payload.Length
            Dim packet(n + 7) As Byte
            packet(0) = PacketTabularResult
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            _packetId = CByte((_packetId + 1) Mod 256)
            packet(6) = _packetId
            Array.Copy(payload, offset, packet, 8, n)
            _stream.Write(packet, 0, packet.Length)
            offset += n
            If last Then Exit Do
        Loop
        _stream.Flush()
    End Sub

    Private Shared Function Tokens(ByVal Body As Action(Of BinaryWriter)) As Byte()
        Dim ms As New MemoryStream()
        Using w As New BinaryWriter(ms, Encoding.Unicode)
            Body(w)
        End Using
        Return ms.ToArray()
    End Function

#End Region

#Region "Login"

    Private Shared Function PreLoginResponse() As Byte()
        ' Options: VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, then the terminator.
        Dim data As Byte()() = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim ms As New MemoryStream()
        Dim offset As Integer = data.Length * 5 + 1
        For i As Integer = 0 To data.Length - 1
            ms.WriteByte(CByte(i))
            ms.WriteByte(CByte(offset >> 8)) : ms.WriteByte(CByte(offset And &HFF))
            ms.WriteByte(0) : ms.WriteByte(CByte(data(i).Length))
            offset += data(i).Length
        Next
        ms.WriteByte(&HFF)
        For Each option1 As Byte() In data
            ms.Write(option1, 0, option1.Length)
        Next
        Return ms.ToArray()
    End Function

    Private Function Login(ByVal message As Byte()) As Byte()
        _packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(message, 8)))
        Dim database As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)

        Return Tokens(
            Sub(w)
                Try
                    Dim csb As New MySqlConnectionStringBuilder(_connectionString)
                    csb.Database = database
                    _db = New MySqlConnection(csb.ConnectionString)
                    _db.Open()
                Catch ex As Exception
                    WriteError(w, "Login failed: " & ex.Message)
                    WriteDone(w, TokenDone, DoneError, 0)
                    Return
                End Try
                WriteEnvChange(w, 1, Encoding.Unicode.GetBytes(database), True)
                WriteEnvChange(w, 7, TdsType.DefaultCollation, False)
                WriteEnvChange(w, 4, Encoding.Unicode.GetBytes(_packetSize.ToString()), True)

                Dim ack As Byte() = Tokens(
                    Sub(a)
                        a.Write(CByte(1))
                        a.Write(New Byte() {&H74, 0, 0, 4})
                        WriteBVarChar(a, "Microsoft SQL Server")
                        a.Write(New Byte() {15, 0, 7, 208})
                    End Sub)
                w.Write(TokenLoginAck) : w.Write(CUShort(ack.Length)) : w.Write(ack)
                WriteDone(w, TokenDone, 0, 0)
            End Sub)
    End Function

    Private Shared Sub WriteEnvChange(ByVal w As BinaryWriter, ByVal Type As Byte, ByVal NewValue As Byte(), ByVal IsText As Boolean)
        ' B_VARCHAR values count characters, B_VARBYTE values count bytes; the old value is empty.
        w.Write(TokenEnvChange)
        w.Write(CUShort(NewValue.Length + 3))
        w.Write(Type)
        w.Write(CByte(If(IsText, NewValue.Length \ 2, NewValue.Length)))
        w.Write(NewValue)
        w.Write(CByte(0))
    End Sub

#End Region

#Region "Requests"

    Private Shared Function SkipAllHeaders(ByVal message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    Private Function Batch(ByVal message As Byte()) As Byte()
        Dim start As Integer = SkipAllHeaders(message)
        Dim sql As String = SqlTranslator.Translate(Encoding.Unicode.GetString(message, start, message.Length - start))
        Return Tokens(
            Sub(w)
                Try
                    Using cmd As New MySqlCommand(sql, _db)
                        cmd.CommandTimeout = 0
                        Using reader As MySqlDataReader = cmd.ExecuteReader()
                            Dim sent As Boolean = False
                            Dim more As Boolean = True
                            While more
                                If reader.FieldCount > 0 Then
                                    Dim rows As Long = WriteResultSet(w, reader)
                                    more = reader.NextResult()
                                    WriteDone(w, TokenDone, If(more, DoneCount Or DoneMore, DoneCount), rows, True)
                                    sent = True
                                Else
                                    more = reader.NextResult()
                                End If
                            End While
                            If Not sent Then WriteDone(w, TokenDone, DoneCount, Math.Max(0, reader.RecordsAffected))
                        End Using
                    End Using
                Catch ex As Exception
                    WriteFailure(w, TokenDone, ex.Message)
                End Try
            End Sub)
    End Function

    Private Function Rpc(ByVal message As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        r.BaseStream.Position = SkipAllHeaders(message)
        Dim nameLength As Integer = r.ReadUInt16()
        Dim procedure As String
        If nameLength = &HFFFF Then
            ' SqlClient can name a well-known system procedure such as sp_executesql by number,
            ' and SQL Server runs that procedure. Here the number only becomes the name sp#
            ' followed by it, which MariaDB is then asked to call.
            procedure = "sp#" & r.ReadUInt16()
        Else
            procedure = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2))
        End If
        procedure = procedure.Replace("[", "").Replace("]", "")
        If procedure.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then procedure = procedure.Substring(4)
        ' The RPC option flags, such as the recompile request, are read and ignored.
        r.ReadUInt16()

        Dim parameters As New List(Of RpcParameter)
        While r.BaseStream.Position < message.Length
            Dim p As New RpcParameter()
            p.Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            ' Only the by-reference (output) bit of the status is used, so a parameter flagged to
            ' take its default is still bound with the value sent.
            p.IsOutput = (r.ReadByte() And 1) <> 0
            p.Type = TdsType.ReadTypeInfo(r)
            p.Value = p.Type.ReadValue(r)
            parameters.Add(p)
        End While

        Return Tokens(
            Sub(w)
                Dim affected As Long = 0
                Try
                    Using cmd As New MySqlCommand(procedure, _db)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandTimeout = 0
                        For Each p As RpcParameter In parameters
                            p.Bound = cmd.Parameters.AddWithValue(p.Name.TrimStart("@"c), p.Value)
                            If p.IsOutput Then p.Bound.Direction = ParameterDirection.InputOutput
                        Next
                        Using reader As MySqlDataReader = cmd.ExecuteReader()
                            Do
                                If reader.FieldCount > 0 Then
                                    Dim rows As Long = WriteResultSet(w, reader)
                                    WriteDone(w, TokenDoneInProc, DoneCount Or DoneMore, rows, True)
                                End If
                            Loop While reader.NextResult()
                            affected = Math.Max(0, reader.RecordsAffected)
                        End Using
                    End Using
                Catch ex As Exception
                    WriteFailure(w, TokenDoneProc, ex.Message)
                    Return
                End Try

                ' The return status is always 0, whereas SQL Server reports the procedure's RETURN
                ' value, so a caller reading @RETURN_VALUE gets 0 here.
                w.Write(TokenReturnStatus) : w.Write(0)
                Dim ordinal As Integer = 0
                For Each p As RpcParameter In parameters
                    If p.IsOutput Then
                        w.Write(TokenReturnValue)
                        w.Write(CUShort(ordinal))
                        WriteBVarChar(w, p.Name)
                        w.Write(CByte(1))
                        w.Write(0UI)
                        w.Write(CUShort(1))
                        p.Type.WriteTypeInfo(w)
                        p.Type.WriteValue(w, p.Bound.Value)
                    End If
                    ordinal += 1
                Next
                WriteDone(w, TokenDoneProc, DoneCount, affected)
            End Sub)
    End Function

#End Region

#Region "Tokens"

    Private Shared Function WriteResultSet(ByVal w As BinaryWriter, ByVal reader As MySqlDataReader) As Long
        Dim schema As DataTable = reader.GetSchemaTable()
        Dim types(reader.FieldCount - 1) As TdsType
        w.Write(TokenColMetadata)
        w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            Dim scale As Object = schema.Rows(i)("NumericScale")
            types(i) = TdsType.ForClrType(reader.GetFieldType(i), If(IsDBNull(scale), 4, CInt(scale)))
            w.Write(0UI)
            ' Every column is flagged nullable whatever MariaDB reports, whereas SQL Server
            ' reports each column's real nullability.
            w.Write(CUShort(&H9))
            types(i).WriteTypeInfo(w)
            WriteBVarChar(w, reader.GetName(i))
        Next

        Dim rows As Long = 0
        While reader.Read()
            w.Write(TokenRow)
            For i As Integer = 0 To types.Length - 1
                types(i).WriteValue(w, reader.GetValue(i))
            Next
            rows += 1
        End While
        Return rows
    End Function

    Private Shared Sub WriteDone(ByVal w As BinaryWriter, ByVal Token As Byte, ByVal Status As UShort, ByVal Count As Long, Optional ByVal IsSelect As Boolean = False)
        ' SqlClient counts the rows of a DONE as affected only when its command is not a SELECT.
        w.Write(Token)
        w.Write(Status)
        w.Write(If(IsSelect, CUShort(&HC1), CUShort(0)))
        w.Write(Count)
    End Sub

    Private Shared Sub WriteFailure(ByVal w As BinaryWriter, ByVal DoneToken As Byte, ByVal Message As String)
        WriteError(w, Message)
        WriteDone(w, DoneToken, DoneError, 0)
    End Sub

    Private Shared Sub WriteError(ByVal w As BinaryWriter, ByVal Message As String)
        If Message.Length > 4000 Then Message = Message.Substring(0, 4000)
        Dim body As Byte() = Tokens(
            Sub(e)
                e.Write(50000)
                e.Write(CByte(1))
                e.Write(CByte(16))
                e.Write(CUShort(Message.Length))
                e.Write(Encoding.Unicode.GetBytes(Message))
                WriteBVarChar(e, "ZenraVia")
                WriteBVarChar(e, "")
                e.Write(1)
            End Sub)
        w.Write(TokenError) : w.Write(CUShort(body.Length)) : w.Write(body)
    End Sub

    Private Shared Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal Text As String)
        w.Write(CByte(Text.Length))
        w.Write(Encoding.Unicode.GetBytes(Text))
    End Sub

#End Region

End Class
