Imports TPCommonDB
Imports TPCommonDB.MSSqlServer
Imports ZenraVia.Articoli.Depositi
Imports ZenraVia.Articoli.PuntiVendita
Imports ZenraVia.Articoli.Fornitori

''' <summary>
''' Data access for the Fornitore_PuntoVendita_Articoli rows. One connection is opened by New,
''' shared by every method and released by Dispose. Each method builds its own MSSqlServer helper
''' and passes that shared connection to it.
''' </summary>
Public Class ArticoliFornPV
    Implements IDisposable


#Region "Variabili private"

    ''' <summary>
    ''' Set only by New and cleared to Nothing by Dispose, so any method called after Dispose hands
    ''' the helper a Nothing connection.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

#End Region

#Region "Enumerators"


#End Region

#Region "Constants"

    ''' <summary>
    ''' Writes, ItemRefillable and ResetOrdinabilita use the table. GetItem and ItemList read from
    ''' the view, because they need the Cod/Descr columns that the table writes never send.
    ''' </summary>
    Public Const TableName As String = "Fornitore_PuntoVendita_Articoli"
    Public Const ViewName As String = "viewFornitore_PuntoVendita_Articoli"

    Public Const TableField_ID As String = "IDArtFornPV"

    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_IDArtForn As String = "IDArtForn"

    Public Const TableField_FLOrdinabile As String = "FLOrdinabile"
    Public Const TableField_DataNPO As String = "DataNPO"
    Public Const TableField_IDDepositoForn As String = "IDDepositoForn"


    ''' <summary>
    ''' The constants from here down to DescrForn are only read from ViewName. AddItem and UpdItem
    ''' never send them.
    ''' </summary>
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_IDFornitore As String = "IDFornitore"
    Public Const TableField_DataNPOTesto As String = "DataNPOTesto"
    Public Const TableField_CodDepositoForn As String = "CodDepositoForn"
    Public Const TableField_DescrDepositoForn As String = "DescrDepositoForn"

    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"

    Public Const TableField_CodArt As String = "CodArt"
    Public Const TableField_DescrArt As String = "DescrArt"

    Public Const TableField_CodArtForn As String = "CodArtForn"
    Public Const TableField_CodForn As String = "CodForn"
    Public Const TableField_DescrForn As String = "DescrForn"

    Public Const TableField_TimeStampCol As String = "TimeStampCol"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns the key of the row matching the IDArtForn and IDPV pair, or -1 when no row matches.
    ''' For example, a pair with no row makes ExecuteScalar give Nothing, Result stays -1, and -1 is
    ''' returned.
    ''' </summary>
    Public Function GetItemID(ByVal IDArtForn As Long, ByVal IDPV As Integer) As Long

        Dim Result As Long = -1
        Dim SQLQuery As String
        Dim SQLScalar

        ' The literal table name here is the same as TableName. Keep them in step if either
        ' changes.
        SQLQuery = String.Format("SELECT IDArtFornPV FROM Fornitore_PuntoVendita_Articoli WHERE IDArtForn = {0} AND IDPV = {1}", IDArtForn, IDPV)
        Dim DM As New MSSqlServer
        SQLScalar = DM.ExecuteScalar(SQLQuery, _DBConn)
        ' A missing row (Nothing) or a NULL key (DBNull) both leave Result at -1 instead of
        ' failing the cast.
        If (SQLScalar IsNot Nothing) AndAlso (Not IsDBNull(SQLScalar)) Then Result = CType(SQLScalar, Long)
        ' Any negative value is folded into -1, so callers only need to test for -1.
        If Result < 0 Then Result = -1

        Return Result

    End Function

    ''' <summary>
    ''' Loads one row by key from the view. SetDefault runs first, so when no row matches, the
    ''' returned item keeps ID = -1, and callers test that. The numeric, flag, date and timestamp
    ''' columns are assigned directly and so must not be NULL, because DBNull cannot convert to
    ''' Long, Boolean or Date. The code and description columns go through ToString, which turns
    ''' NULL into an empty string.
    ''' </summary>
    Public Function GetItem(ByVal IDArtFornPV As Long) As ArticoloFornPV
        Dim SQLQuery As String
        SQLQuery = String.Format("SELECT * FROM {0} WHERE IDArtFornPV = {1}", ViewName, IDArtFornPV)

        Dim DM As New MSSqlServer
        Dim DRItem As SqlClient.SqlDataReader
        DRItem = DM.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

        Dim Item As ArticoloFornPV
        Item = New ArticoloFornPV
        Item.SetDefault()
        If DRItem.Read() Then
            Item.ID = DRItem(TableField_ID)
            Item.IDArtForn = DRItem(TableField_IDArtForn)
            Item.IDPV = DRItem(TableField_IDPV)
            Item.Ordinabile = DRItem(TableField_FLOrdinabile)
            Item.DataNPO = DRItem(TableField_DataNPO)
            Item.IDDepositoForn = DRItem(TableField_IDDepositoForn)
            Item.TimeStamp = DRItem(TableField_TimeStampCol)

            Item.CodDepositoForn = DRItem(TableField_CodDepositoForn).ToString
            Item.DescrDepositoForn = DRItem(TableField_DescrDepositoForn).ToString

            Item.CodArtForn = DRItem(TableField_CodArtForn).ToString
            Item.CodArt = DRItem(TableField_CodArt).ToString
            Item.DescrArt = DRItem(TableField_DescrArt).ToString
            Item.CodForn = DRItem(TableField_CodForn).ToString
            Item.DescrForn = DRItem(TableField_DescrForn).ToString

            Item.CodPV = DRItem(TableField_CodPV).ToString
            Item.DescrPV = DRItem(TableField_DescrPV).ToString
        End If
        ' The reader must be closed before the shared connection can run another command, because
        ' an open SqlDataReader blocks further commands on a non-MARS connection.
        DRItem.Close()

        Return Item
    End Function

    ''' <summary>
    ''' Same mapping as the overload above, but selected by the IDArtForn and IDPV pair. A change to
    ''' one column mapping has to be repeated in both overloads.
    ''' </summary>
    Public Function GetItem(ByVal IDArtForn As Long, ByVal IDPV As Integer) As ArticoloFornPV
        Dim SQLQuery As String
        SQLQuery = String.Format("SELECT * FROM {0} WHERE IDArtForn = {1} AND IDPV = {2}", ViewName, IDArtForn, IDPV)

        Dim DM As New MSSqlServer
        Dim DRItem As SqlClient.SqlDataReader
        DRItem = DM.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

        Dim Item As ArticoloFornPV
        Item = New ArticoloFornPV
        Item.SetDefault()
        If DRItem.Read() Then
            Item.ID = DRItem(TableField_ID)
            Item.IDArtForn = DRItem(TableField_IDArtForn)
            Item.IDPV = DRItem(TableField_IDPV)
            Item.Ordinabile = DRItem(TableField_FLOrdinabile)
            Item.DataNPO = DRItem(TableField_DataNPO)
            Item.IDDepositoForn = DRItem(TableField_IDDepositoForn)
            Item.TimeStamp = DRItem(TableField_TimeStampCol)

            Item.CodDepositoForn = DRItem(TableField_CodDepositoForn).ToString
            Item.DescrDepositoForn = DRItem(TableField_DescrDepositoForn).ToString

            Item.CodArtForn = DRItem(TableField_CodArtForn).ToString
            Item.CodArt = DRItem(TableField_CodArt).ToString
            Item.DescrArt = DRItem(TableField_DescrArt).ToString
            Item.CodForn = DRItem(TableField_CodForn).ToString
            Item.DescrForn = DRItem(TableField_DescrForn).ToString

            Item.CodPV = DRItem(TableField_CodPV).ToString
            Item.DescrPV = DRItem(TableField_DescrPV).ToString
        End If
        DRItem.Close()

        Return Item
    End Function

    ''' <summary>
    ''' ParametersName and ParametersValue are parallel arrays, so their order must match. The
    ''' trailing Nothing and -1 fill the output slots named in the constructor. Item is ByRef
    ''' because the structure is a value type: the new ID and timestamp copied back at the end only
    ''' reach the caller through the reference.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArticoloFornPV)
        Dim SPP As New StoredProcedureProperty("uspInsArtFornPV", "@TimeStampCol", "@IDArtFornPV")
        SPP.ParametersName = {"@IDArtForn", "@IDPV", "@FLOrdinabile", "@DataNPO", "@IDDepositoForn", "@TimeStampCol", "@IDArtFornPV"}
        SPP.ParametersValue = {Item.IDArtForn, Item.IDPV, Item.Ordinabile, Item.DataNPO, Item.IDDepositoForn, Nothing, -1}

        Dim DM As New MSSqlServer
        DM.ExecStoredProcedure(SPP, _DBConn, ReturnValueType.NoReturnValue, 360)
        Item.ID = SPP.IDFieldValue
        Item.TimeStamp = SPP.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As ArticoloFornPV)
        ' @OriginalTimeStampCol carries the timestamp the caller already holds. The timestamp read
        ' back afterwards replaces it, so the same item can be updated again without reloading.
        Dim SPP As New StoredProcedureProperty("uspUpdArtFornPV", "@TimeStampCol")
        SPP.ParametersName = {"@IDArtFornPV", "@IDArtForn", "@IDPV", "@FLOrdinabile", "@DataNPO", "@IDDepositoForn", "@OriginalTimeStampCol", "@TimeStampCol"}
        SPP.ParametersValue = {Item.ID, Item.IDArtForn, Item.IDPV, Item.Ordinabile, Item.DataNPO, Item.IDDepositoForn, Item.TimeStamp, Nothing}

        Dim DM As New MSSqlServer
        DM.ExecStoredProcedure(SPP, _DBConn, ReturnValueType.NoReturnValue, 360)
        Item.TimeStamp = SPP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Builds the SELECT against the view. Fields are joined with commas, and Filter and Sort are
    ''' appended verbatim as SQL text. For example, Fields {"IDArt","CodPV"}, Filter "IDPV = 3" and
    ''' Sort "CodArt" give SELECT IDArt,CodPV FROM viewFornitore_PuntoVendita_Articoli WHERE IDPV =
    ''' 3 ORDER BY CodArt. Nothing, an empty array or whitespace leave out the matching part.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQL As String = "SELECT {0} FROM {1}"
        If (Fields Is Nothing) OrElse (Fields.Length.Equals(0)) Then
            SQL = String.Format(SQL, "*", ViewName)
        Else
            SQL = String.Format(SQL, String.Join(",", Fields), ViewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQL &= " ORDER BY " & Sort

        Dim DM As New MSSqlServer
        Return DM.GetDataTable(SQL, _DBConn, TableField_ID, 360)
    End Function

    ''' <summary>
    ''' Returns the FLOrdinabile flag only while DataNPO is unset or not yet past. Otherwise, and
    ''' also when no row exists, it returns False. For example, a DataNPO five days ago gives False
    ''' without reading the flag, while a DataNPO of today or later returns whatever FLOrdinabile
    ''' holds.
    ''' </summary>
    Public Function ItemRefillable(IDArtForn As Long, IDPV As Integer) As Boolean

        Dim Result As Boolean = False
        Dim SQLQuery As String
        Dim SQLScalar
        Dim DM As New MSSqlServer


        SQLQuery = String.Format("SELECT DataNPO FROM {0} WHERE IDArtForn = {1} AND IDPV = {2}",
                                 TableName,
                                 IDArtForn, IDPV)

        SQLScalar = DM.ExecuteScalar(SQLQuery, _DBConn)
        ' 1/1/1900 is the same "no date" sentinel used by SetDefault and SetInfoOrdinabilità. A
        ' missing row or a NULL DataNPO also ends up here.
        Dim DataNPO As Date = #1/1/1900#
        If (SQLScalar IsNot Nothing) AndAlso (Not IsDBNull(SQLScalar)) Then DataNPO = CType(SQLScalar, Date)

        ' Now.Date is today at midnight, so a DataNPO equal to today still counts as not past.
        If (DataNPO = #1/1/1900#) OrElse (DataNPO >= Now.Date) Then
            SQLQuery = String.Format("SELECT FLOrdinabile FROM {0} WHERE IDArtForn = {1} AND IDPV = {2}",
                             TableName,
                             IDArtForn, IDPV)
            SQLScalar = DM.ExecuteScalar(SQLQuery, _DBConn)
            If (SQLScalar IsNot Nothing) AndAlso (Not IsDBNull(SQLScalar)) Then Result = CType(SQLScalar, Boolean)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Gives the column layout of the view, matching what ItemList returns when no fields are
    ''' chosen.
    ''' </summary>
    Public Function ItemListSchema() As DataTable
        Dim DM As New MSSqlServer

        Return DM.GetTableSchema(ViewName, _DBConn)
    End Function

    ''' <summary>
    ''' Clears FLOrdinabile for every row of this IDPV whose IDArtForn belongs to IDFornitore in
    ''' Fornitore_Articoli. DataNPO is left as it is, and this command uses a 30 timeout where the
    ''' others use 360.
    ''' </summary>
    Public Sub ResetOrdinabilita(ByVal IDFornitore As Integer, ByVal IDPV As Integer)
        Dim SQLQuery As String = String.Format("UPDATE {0} SET FLOrdinabile = 0 WHERE IDArtForn IN (SELECT IDArtForn FROM Fornitore_Articoli WHERE IDFornitore = {1}) AND IDPV = {2}",
                                               TableName, IDFornitore, IDPV)

        Dim DM As New MSSqlServer
        DM.ExecuteNonQuery(SQLQuery, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Writes the flag and date through the stored procedure. Omitting DataNPO sends the 1/1/1900
    ''' sentinel, which ItemRefillable treats as no date. No output parameters are read back, so no
    ''' timestamp is returned to the caller.
    ''' </summary>
    Public Sub SetInfoOrdinabilità(ByVal IDArtForn As Long,
                                   ByVal IDPV As Integer,
                                   ByVal FLOrdinabile As Boolean,
                                   Optional ByVal DataNPO As Date = #1/1/1900#)
        Dim SPP As New StoredProcedureProperty("uspSetInfoOrdiniabilitaArtForn")
        SPP.ParametersName = {"@IDArtForn", "@IDPV", "@FLOrdinabile", "@DataNPO"}
        SPP.ParametersValue = {IDArtForn, IDPV, FLOrdinabile, DataNPO}

        Dim DM As New MSSqlServer
        DM.ExecStoredProcedure(SPP, _DBConn, ReturnValueType.NoReturnValue, 360)

    End Sub

#End Region

    Public Sub New(ByVal DBParams As DBParameters)
        Dim DM As New MSSqlServer

        _DBConn = DM.OpenDBConn(DBParams, 400, 120)

    End Sub


#Region " IDisposable Support "
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes a second Dispose call do nothing.
        If Not disposedValue Then
            If disposing Then
                ' Rilascio delle componenti e Chiusura di eventuali
                ' connessioni al database

                If _DBConn IsNot Nothing Then
                    ' The connection is closed, disposed and then set to Nothing, so the null
                    ' check skips it on any later pass.
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If

        End If
        disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Types"
    ''' <summary>
    ''' A value type. A freshly created instance has zero IDs and Nothing strings until SetDefault
    ''' puts in the -1 and empty-string defaults that GetItem and callers rely on.
    ''' </summary>
    Structure ArticoloFornPV
        Public ID As Long
        Public IDArtForn As Long
        Public IDPV As Integer
        Public Ordinabile As Boolean
        Public DataNPO As Date
        Public IDDepositoForn As Integer
        ''' <summary>
        ''' Untyped (Object). It holds the timestamp exactly as the reader or helper returned it,
        ''' and is passed back unchanged to UpdItem.
        ''' </summary>
        Public TimeStamp
        Public CodArtForn As String
        Public CodPV As String
        Public DescrPV As String
        Public CodArt As String
        Public DescrArt As String
        Public CodForn As String
        Public DescrForn As String
        Public CodDepositoForn As String
        Public DescrDepositoForn As String

        ''' <summary>
        ''' A -1 in any ID marks "not loaded", and 1/1/1900 is the shared no-date sentinel.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDArtForn = -1
            IDPV = -1
            Ordinabile = False
            DataNPO = #1/1/1900#
            IDDepositoForn = -1
            TimeStamp = Nothing

            CodArtForn = String.Empty
            CodArt = String.Empty
            DescrArt = String.Empty
            CodForn = String.Empty
            DescrForn = String.Empty
            CodPV = String.Empty
            DescrPV = String.Empty
            CodDepositoForn = String.Empty
            DescrDepositoForn = String.Empty
        End Sub
    End Structure
#End Region

End Class
