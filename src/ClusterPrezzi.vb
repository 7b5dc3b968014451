Option Explicit On
Option Infer Off

Imports System.Data.SqlClient
Imports TPCommonDB

''' <summary>
''' Holds one connection, opened in the constructor and closed by Dispose. GetItemIDs runs on that
''' connection, so it must be called before Dispose, which sets it to Nothing.
''' </summary>
Public Class ClusterPrezzi
    Implements IDisposable

    Private _DBConn As SqlConnection = Nothing

    Public Const TableName As String = "ClusterPrezzi"
    Public Const TableField_ID As String = "IDClusterPrezzi"

    ''' <summary>
    ''' Returns the IDClusterPrezzi values in reader order. Filter and Sort go in as raw SQL after
    ''' WHERE and ORDER BY, and a null, empty or whitespace one leaves that clause out. For example,
    ''' Filter "X = 1" with an empty Sort gives SELECT IDClusterPrezzi FROM ClusterPrezzi WHERE X =
    ''' 1.
    ''' </summary>
    Public Function GetItemIDs(ByVal Filter As String, ByVal Sort As String) As ObjectModel.Collection(Of Integer)
        Dim ret As New ObjectModel.Collection(Of Integer)

        Dim _SQL As String = String.Format("SELECT {0} FROM {1}", TableField_ID, TableName)
        If Not (String.IsNullOrWhiteSpace(Filter)) Then _SQL &= " WHERE " & Filter
        If Not (String.IsNullOrWhiteSpace(Sort)) Then _SQL &= " ORDER BY " & Sort

        ' The Using closes the reader before the method returns, which leaves the shared
        ' connection free for the next command.
        Using dr As SqlDataReader = New MSSqlServer().ExecuteReader(_SQL, _DBConn, CommandBehavior.SingleResult, 360)
            While dr.Read()
                ret.Add(CInt(dr(TableField_ID)))
            End While
        End Using
        Return ret
    End Function

    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        Dim SQLServer As New MSSqlServer()

        ' The connection is opened here, so a wrong server, database or login fails in the
        ' constructor rather than at the first query.
        _DBConn = SQLServer.OpenDBConn(DBParams, 400S, 120S)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        ' The flag is set whether or not disposing is True, so a second Dispose call does nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
