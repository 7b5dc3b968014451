Imports System.Data.SqlClient

''' <summary>
''' Stores and reads extra label text for articles. AddItem inserts one info record through a stored
''' procedure and writes the returned timestamp back into the caller's structure, while ItemList
''' reads records from the view. DataRow2Item turns a row into the structure, and AddItems chains it
''' with AddItem to insert a whole DataTable, optionally under a different article. The constructor
''' opens one connection that all methods share, and Dispose closes it.
''' </summary>
Public Class ArticoloInformazioniEtichettaProdotto

    Implements IDisposable


#Region " Constants "

    Public Const TableName As String = "Articolo_InfornazioniEtichettaProdotto"
    Public Const ViewName As String = "viewArticolo_InfornazioniEtichettaProdotto"

    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_ValoreInfo1 As String = "ValoreInfo1"
    Public Const TableField_ValoreInfo2 As String = "ValoreInfo2"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

#End Region

#Region " Structures "

    ''' <summary>
    ''' One info record. SetDefault puts -1 in both keys, empty strings in the two values and
    ''' Nothing in the timestamp.
    ''' </summary>
    Public Structure ArticoloInformazioneEtichettaProdotto
        Public IDArt As Integer
        Public Codice As Short
        Public ValoreInfo1 As String
        Public ValoreInfo2 As String
        Public TimeStamp As Object

        Public Sub SetDefault()
            IDArt = -1
            Codice = -1
            ValoreInfo1 = String.Empty
            ValoreInfo2 = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

#End Region

#Region " Properties "

    Private _DBConn As SqlConnection = Nothing

#End Region

#Region " Methods "

    Public Sub AddItem(ByRef Item As ArticoloInformazioneEtichettaProdotto)

        'Creo l'oggetto che contiene le informazioni per chiamare la Stored Procedure
        Dim SPInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspInsInfoEtichettaProd", "@TimeStampCol")

        'setta i paramentri della stored 
        SPInfo.ParametersName = {"@IDArt", "@Codice", "@ValoreInfo1", "@ValoreInfo2", "@TimeStampCol"}
        SPInfo.ParametersValue = {Item.IDArt, Item.Codice, Item.ValoreInfo1, Item.ValoreInfo2, Nothing}
        Dim SQLSrv As New TPCommonDB.MSSqlServer
        SQLSrv.ExecStoredProcedure(SPInfo, _DBConn)

        'setta le informazioni di ritorno
        Item.TimeStamp = SPInfo.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Makes one stored procedure call per row; if a call throws, the loop stops and the rows
    ''' already sent stay inserted. Timestamps end up in the local ItemData copies, not in the
    ''' DataTable. An IDArt other than -1 inserts every row under that article: rows read for
    ''' article 10, passed with IDArt 20, are added to article 20.
    ''' </summary>
    Public Sub AddItems(ByVal Items As DataTable, ByVal IDArt As Integer)

        For Each ItemRow As DataRow In Items.Rows
            Dim ItemData As ArticoloInformazioneEtichettaProdotto = DataRow2Item(ItemRow, IDArt)
            AddItem(ItemData)
        Next

    End Sub

    Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQLQuery As String = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQLQuery = String.Format(SQLQuery, "*", ViewName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), ViewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery = SQLQuery & " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQLQuery = SQLQuery & " ORDER BY " & Sort

        'Esegue la query e torna i dati
        Dim SQLTPServer As New TPCommonDB.MSSqlServer
        ' IDArt and Codice are passed to GetDataTable with the query. Fields, Filter and Sort
        ' follow the same rules as the queue class's ItemList.
        Return SQLTPServer.GetDataTable(SQLQuery, _DBConn, {TableField_IDArt, TableField_Codice}, 360)

    End Function

    Public Function DataRow2Item(ByVal ItemRow As DataRow, ByVal IDArt As Integer) As ArticoloInformazioneEtichettaProdotto
        Dim Item As New ArticoloInformazioneEtichettaProdotto
        Item.SetDefault()

        ' IDArt -1 takes the article from the row, which must then contain an IDArt column; any
        ' other value overrides it.
        If IDArt.Equals(-1) Then
            Item.IDArt = ItemRow.Item(TableField_IDArt)
        Else
            Item.IDArt = IDArt
        End If
        ' Codice is converted to Short, so a null or out-of-range value in the row throws. DBNull
        ' info values become empty strings through ToString and are then trimmed. TimeStamp is not
        ' read from the row and stays Nothing from SetDefault.
        Item.Codice = ItemRow.Item(TableField_Codice)
        Item.ValoreInfo1 = ItemRow.Item(TableField_ValoreInfo1).ToString.Trim
        Item.ValoreInfo2 = ItemRow.Item(TableField_ValoreInfo2).ToString.Trim

        Return Item

    End Function

    Public Sub New(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)

        Dim SQLServer As New TPCommonDB.MSSqlServer
        ' Opens the connection used by every method; the parameters themselves are not kept.
        _DBConn = SQLServer.OpenDBConn(DBParams, 400)

    End Sub

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Same dispose pattern as the queue class: the flag prevents a second close, and the field
        ' is cleared afterwards.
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

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
