Option Explicit On
Option Infer Off

Imports System.Data.SqlClient
Imports TPCommonDB

Public Class Promozioni
    Implements IDisposable

    ''' <summary>
    ''' Connection opened once by the constructor and shared by GetItemID and ItemList. Dispose
    ''' closes it and sets it to Nothing.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    ''' <summary>
    ''' Table and column names used to build the SQL below. They are public so callers can write
    ''' Fields, Filter and Sort text with the same names.
    ''' </summary>
    Public Const TableName As String = "Promozione"
    Public Const TableField_ID As String = "IDPromo"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"

    Public Function GetItemID(Codice As String) As Integer
        Dim ret As Integer = -1

        ' Codice is trimmed and each single quote is doubled so the value stays inside the SQL
        ' literal: " O'Neil " becomes 'O''Neil'. Codice must not be Nothing, because Trim is
        ' called on it.
        Dim _SQL As String = String.Format("SELECT " & TableField_ID & " FROM {0} WHERE Codice = '{1}'", TableName, Codice.Trim.Replace("'", "''"))
        Dim obj As Object = New MSSqlServer().ExecuteScalar(_SQL, _DBConn)

        ' When the scalar call returns Nothing, the -1 default is returned instead of an ID.
        If Not (obj Is Nothing) Then ret = CInt(obj)
        Return ret
    End Function

    Public Function ItemList(Optional Fields() As String = Nothing,  _
                             Optional ByVal Filter As String = Nothing, _
                             Optional ByVal Sort As String = Nothing) As DataTable
        ' Campi richiesti
        Dim _SQL As String = "SELECT {0} FROM {1}"
        ' A null or empty Fields array selects every column with "*".
        If (Fields Is Nothing) OrElse (Fields.Length.Equals(0)) Then
            _SQL = String.Format(_SQL, "*", TableName)
        Else
            _SQL = String.Format(_SQL, String.Join(",", Fields), TableName)
        End If

        ' Filter and Sort are appended as raw SQL text after the keywords. With Filter "Codice
        ' LIKE 'A%'", the query is "SELECT * FROM Promozione WHERE Codice LIKE 'A%'".
        If Not (String.IsNullOrWhiteSpace(Filter)) Then
            _SQL &= " WHERE " & Filter
        End If

        If Not (String.IsNullOrWhiteSpace(Sort)) Then
            _SQL &= " ORDER BY " & Sort
        End If

        Return New MSSqlServer().GetDataTable(_SQL, _DBConn, TableField_ID, 360)
    End Function

    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim cnDB As New MSSqlServer()

        ' The connection is opened here and reused by every query until Dispose.
        _DBConn = cnDB.OpenDBConn(DBParams, 400S, 120S)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti


    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The connection is released only on the first call, and only when disposing is True.
        ' disposedValue is set either way, so later calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region "IDisposable Support"


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        ' Finalization is skipped because the connection has already been released.
        GC.SuppressFinalize(Me)
    End Sub
#End Region


#End Region

End Class
