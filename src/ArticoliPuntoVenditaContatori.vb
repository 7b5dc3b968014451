' Reads per-store stock counters for articles from a database view: the opening, purchased, sold
' and current stock, each as a whole-unit count, a decimal measured quantity and a decimal value.
' The constructor opens one SqlConnection and keeps it open, and GetItem, ItemList and
' PivotItemList all run over it until Dispose closes it. So an instance is built first, queried
' any number of times, then disposed. GetItem maps one view row into the
' ArticoloPuntoVenditaContatori structure. ItemList returns a DataTable built from a SELECT with
' optional columns, filter and sort. PivotItemList sends up to six store codes and an article-ID
' string to a stored procedure and loads its result set.
Imports TPCommonDB
Imports System.Data.SqlClient
Imports System.Data

Public Class ArticoliPuntoVenditaContatori
    Implements IDisposable

#Region " Class Variables"

    ''' <summary>
    ''' Opened once in New and shared by every query in the class; Dispose closes it and sets it to
    ''' Nothing, so a query after Dispose has no connection to use.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing 'La connessione al DB

#End Region

#Region " Fields & DataTypes"

    Public Const TableName As String = "Articolo_PuntoVendita_Contatori"
    Public Const ViewName As String = "viewArticolo_PuntoVendita_Contatori"

    ''' <summary>
    ''' Column names used as reader keys in GetItem and as key column names handed to GetDataTable
    ''' in ItemList.
    ''' </summary>
    Public Const TableField_ID As String = "IDArtPVContatori"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_IDArt As String = "IDArt"

    ''' <summary>
    ''' Each counter group has three columns that map to an Integer count (Qta...), a Decimal
    ''' measured quantity (QtaMisura...) and a Decimal value (Val...) in the structure below.
    ''' </summary>
    Public Const TableField_QtaGiacenzaIniziale As String = "QtaGiacenzaIniziale"
    Public Const TableField_QtaMisuraGiacenzaIniziale As String = "QtaMisuraGiacenzaIniziale"
    Public Const TableField_ValGiacenzaIniziale As String = "ValGiacenzaIniziale"

    Public Const TableField_QtaAcquistato As String = "QtaAcquistato"
    Public Const TableField_QtaMisuraAcquistato As String = "QtaMisuraAcquistato"
    Public Const TableField_ValAcquistato As String = "ValAcquistato"

    Public Const TableField_QtaVenduto As String = "QtaVenduto"
    Public Const TableField_QtaMisuraVenduto As String = "QtaMisuraVenduto"
    Public Const TableField_ValVenduto As String = "ValVenduto"

    Public Const TableField_QtaGiacenza As String = "QtaGiacenza"
    Public Const TableField_QtaMisuraGiacenza As String = "QtaMisuraGiacenza"
    Public Const TableField_ValGiacenza As String = "ValGiacenza"

    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ''' <summary>
    ''' GetItem does not copy these two columns into the structure; they are only reachable through
    ''' ItemList.
    ''' </summary>
    Public Const TableField_QuantitaImpegnata As String = "QuantitaImpegnata"
    Public Const TableField_QtaMisuraImpegnata As String = "QtaMisuraImpegnata"


    '-------------------------------
    'ATTENZIONE: FIELDS SOLTANTO DA LEGGERE (READONLY) SUL DB
    '-------------------------------
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_FLMagEsterno As String = "FLMagEsterno"
    Public Const TableField_FLDeposito As String = "FLDeposito"
    '-------------------------------

    Public Structure ArticoloPuntoVenditaContatori

        ''' <summary>
        ''' One row of the counters view. After SetDefault an ID of -1 marks that GetItem found no
        ''' row for the requested store and article.
        ''' </summary>
        Public ID As Long
        Public IDArt As Integer
        Public IDPV As Integer

        Public QtaGiacenzaIniziale As Integer
        Public QtaMisuraGiacenzaIniziale As Decimal
        Public ValGiacenzaIniziale As Decimal

        Public QtaAcquistato As Integer
        Public QtaMisuraAcquistato As Decimal
        Public ValAcquistato As Decimal

        Public QtaVenduto As Integer
        Public QtaMisuraVenduto As Decimal
        Public ValVenduto As Decimal

        Public QtaGiacenza As Integer
        Public QtaMisuraGiacenza As Decimal
        Public ValGiacenza As Decimal

        ''' <summary>
        ''' Holds TimeStampCol exactly as the reader returned it, typed as Object.
        ''' </summary>
        Public TimeStamp As Object

        ''' <summary>
        ''' Sets the IDs to -1 as the not-found marker and zeroes every counter. A value is only
        ''' replaced when GetItem reads a row.
        ''' </summary>
        Public Sub SetDefault()

            ID = -1
            IDArt = -1
            IDPV = -1

            QtaGiacenzaIniziale = 0
            ' Assigning Nothing to a Decimal in VB gives 0, so these end at zero like the Integer
            ' counts.
            QtaMisuraGiacenzaIniziale = Nothing
            ValGiacenzaIniziale = Nothing

            QtaAcquistato = 0
            QtaMisuraAcquistato = Nothing
            ValAcquistato = Nothing

            QtaVenduto = 0
            QtaMisuraVenduto = Nothing
            ValVenduto = Nothing

            QtaGiacenza = 0
            QtaMisuraGiacenza = Nothing
            ValGiacenza = Nothing

            TimeStamp = Nothing

        End Sub

    End Structure

#End Region

#Region " Metodi Pubblici della Classe"

    ''' <summary>
    ''' Both IDs are formatted straight into the WHERE clause. For example, GetItem(3, 120) runs
    ''' SELECT * FROM viewArticolo_PuntoVendita_Contatori WHERE IDPV = 3 AND IDArt = 120. Only the
    ''' first row is read. With no match the defaulted structure comes back, so callers check ID =
    ''' -1.
    ''' </summary>
    Public Function GetItem(ByVal IDPV As Integer, ByVal IDArt As Integer) As ArticoloPuntoVenditaContatori

        Dim SQL As String = String.Format("SELECT * FROM {0} WHERE IDPV = {1} AND IDArt = {2}", ViewName, IDPV, IDArt)

        Dim dr As SqlDataReader = New MSSqlServer().ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)

        Dim rArticoloPuntoVenditaContatori As New ArticoloPuntoVenditaContatori

        rArticoloPuntoVenditaContatori.SetDefault()

        ' The columns are assigned through implicit conversion from Object. A DBNull in any of
        ' them makes the assignment throw, so these columns must be non-null in the view.
        If dr.Read Then

            rArticoloPuntoVenditaContatori.ID = dr.Item(TableField_ID)
            rArticoloPuntoVenditaContatori.IDArt = dr.Item(TableField_IDArt)
            rArticoloPuntoVenditaContatori.IDPV = dr.Item(TableField_IDPV)

            rArticoloPuntoVenditaContatori.QtaGiacenzaIniziale = dr.Item(TableField_QtaGiacenzaIniziale)
            rArticoloPuntoVenditaContatori.QtaMisuraGiacenzaIniziale = dr.Item(TableField_QtaMisuraGiacenzaIniziale)
            rArticoloPuntoVenditaContatori.ValGiacenzaIniziale = dr.Item(TableField_ValGiacenzaIniziale)

            rArticoloPuntoVenditaContatori.QtaAcquistato = dr.Item(TableField_QtaAcquistato)
            rArticoloPuntoVenditaContatori.QtaMisuraAcquistato = dr.Item(TableField_QtaMisuraAcquistato)
            rArticoloPuntoVenditaContatori.ValAcquistato = dr.Item(TableField_ValAcquistato)

            rArticoloPuntoVenditaContatori.QtaVenduto = dr.Item(TableField_QtaVenduto)
            rArticoloPuntoVenditaContatori.QtaMisuraVenduto = dr.Item(TableField_QtaMisuraVenduto)
            rArticoloPuntoVenditaContatori.ValVenduto = dr.Item(TableField_ValVenduto)

            rArticoloPuntoVenditaContatori.QtaGiacenza = dr.Item(TableField_QtaGiacenza)
            rArticoloPuntoVenditaContatori.QtaMisuraGiacenza = dr.Item(TableField_QtaMisuraGiacenza)
            rArticoloPuntoVenditaContatori.ValGiacenza = dr.Item(TableField_ValGiacenza)

            rArticoloPuntoVenditaContatori.TimeStamp = dr.Item(TableField_TimeStampCol)

        End If

        ' Only the reader is closed; the shared connection stays open for the next call.
        dr.Close()

        Return rArticoloPuntoVenditaContatori

    End Function

    ''' <summary>
    ''' Fields are joined with commas, and Filter and Sort are appended as raw SQL text. Nothing,
    ''' empty or whitespace-only values are left out. For example, Fields {"IDPV","QtaGiacenza"},
    ''' Filter "IDArt = 5" and Sort "IDPV" give SELECT IDPV,QtaGiacenza FROM
    ''' viewArticolo_PuntoVendita_Contatori WHERE IDArt = 5 ORDER BY IDPV.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable

        Dim SQL As String = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQL = String.Format(SQL, "*", ViewName)
        Else
            SQL = String.Format(SQL, String.Join(",", Fields), ViewName)
        End If

        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQL &= " ORDER BY " & Sort

        Return New MSSqlServer().GetDataTable(SQL, _DBConn, New String() {TableField_IDPV, TableField_IDArt}, 360)

    End Function

    Public Function PivotItemList(ByVal CodiciPV As ArrayList, ByVal IDsArt As String) As DataTable

        'Codici dei Punti Vendita
        Dim CodPV1 As String = String.Empty
        Dim CodPV2 As String = String.Empty
        Dim CodPV3 As String = String.Empty
        Dim CodPV4 As String = String.Empty
        Dim CodPV5 As String = String.Empty
        Dim CodPV6 As String = String.Empty

        ' A null or empty list is rejected before any database call is made.
        If CodiciPV Is Nothing OrElse CodiciPV.Count.Equals(0) Then
            Throw New ArgumentException("ArrayList nullo oppure vuoto.", "CodiciPV")
        End If

        If CodiciPV.Count >= 1 Then CodPV1 = CodiciPV(0).ToString
        If CodiciPV.Count >= 2 Then CodPV2 = CodiciPV(1).ToString
        If CodiciPV.Count >= 3 Then CodPV3 = CodiciPV(2).ToString
        If CodiciPV.Count >= 4 Then CodPV4 = CodiciPV(3).ToString
        If CodiciPV.Count >= 5 Then CodPV5 = CodiciPV(4).ToString
        If CodiciPV.Count >= 6 Then CodPV6 = CodiciPV(5).ToString

        Dim SP As New MSSqlServer.StoredProcedureProperty("uspArticoliGiacenzePuntiVendita")

        ' The names and values are matched by position, so both arrays must keep the same order.
        SP.ParametersName = {"@CodPV1", "@CodPV2", "@CodPV3", "@CodPV4", "@CodPV5", "@CodPV6", "@IDsArt"}
        SP.ParametersValue = {CodPV1, CodPV2, CodPV3, CodPV4, CodPV5, CodPV6, IDsArt}

        ' The procedure is run asking for a result set, and its return value is cast to a reader
        ' so DataTable.Load can consume it.
        Dim dr As SqlDataReader = CType(New MSSqlServer().ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.ResultSet), SqlDataReader)

        Dim DT_Result As New DataTable

        DT_Result.Load(dr)

        Return DT_Result

    End Function

#End Region

#Region " Metodi e Funzioni private della Classe"

    ''' <summary>
    ''' The connection is opened here rather than per call, so every method depends on this
    ''' constructor having succeeded.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)

        'Apre la connessione e la mantiene aperta
        Dim oSQL As New MSSqlServer
        _DBConn = oSQL.OpenDBConn(DBParams, 400, 120)

    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' The connection is closed and released whatever its state. disposedValue is set
            ' either way, so later calls do nothing.
            If disposing Then
                ' Chiudo la connessione, anche se interrotta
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
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region " IDisposable Support "
    ''' <summary>
    ''' Set by Dispose(Boolean) so that a second Dispose call does nothing.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti
#End Region

End Class
