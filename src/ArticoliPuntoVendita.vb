Imports TPCommonDB
''' <summary>
''' Reads and writes ArticoloPuntoVendita rows. Queries select from ViewName, while inserts, updates
''' and deletes go through the uspInsArtPV, uspUpdArtPV and uspDelArtPV stored procedures. The
''' constructor opens one connection per instance and every method uses it, so the instance has to
''' be disposed to close it.
''' </summary>
Public Class ArticoliPuntoVendita
  Implements IDisposable

  ''' <summary>
  ''' Opened once by the constructor and shared by every query and procedure call of this instance.
  ''' Dispose sets it back to Nothing.
  ''' </summary>
  Private _DBConn As SqlClient.SqlConnection = Nothing

  Public Const TableName As String = "Articolo_PuntoVendita"
  ''' <summary>
  ''' ItemList, GetItemID and GetItem all read from this view rather than the table, which is where
  ''' the display-only columns below come from. GetItemID spells the same view name out as a
  ''' literal, so renaming the view means changing both places.
  ''' </summary>
  Public Const ViewName As String = "viewArticolo_PuntoVendita"

  ''' <summary>
  ''' These constants name view columns when reading. Prefixed with "@", they also name stored
  ''' procedure parameters, so renaming one affects both uses.
  ''' </summary>
  Public Const TableField_ID As String = "IDArtPV"
  Public Const TableField_IDArt As String = "IDArt"
  Public Const TableField_IDPV As String = "IDPV"
  Public Const TableField_ScortaMin As String = "ScortaMin"
  Public Const TableField_ScortaMax As String = "ScortaMax"
  Public Const TableField_DataInventario As String = "DataInventario"
  Public Const TableField_IDFornUltimoOrdine As String = "IDFornUltimoOrdine"
  Public Const TableField_DataUltimoOrdine As String = "DataUltimoOrdine"
  Public Const TableField_QtaUltimoOrdine As String = "QtaUltimoOrdine"
  Public Const TableField_ValUltimoOrdine As String = "ValUltimoOrdine"
  Public Const TableField_IDFornUltimoAcq As String = "IDFornUltimoAcq"
  Public Const TableField_DataUltimoAcq As String = "DataUltimoAcq"
  Public Const TableField_QtaUltimoAcq As String = "QtaUltimoAcq"
  Public Const TableField_ValUltimoAcq As String = "ValUltimoAcq"
  Public Const TableField_TimeStampCol As String = "TimeStampCol"
  ' Campi Fittizi in visualizzazione
  Public Const TableField_CodFornUltimoOrdine As String = "CodFornUltimoOrdine"
  ''' <summary>
  ''' These columns and the quantity columns that follow are read from the view only. No insert or
  ''' update in this class sends them.
  ''' </summary>
  Public Const TableField_DescrFornUltimoOrdine As String = "DescrFornUltimoOrdine"
  Public Const TableField_CodFornUltimoAcq As String = "CodFornUltimoAcq"
  Public Const TableField_DescrFornUltimoAcq As String = "DescrFornUltimoAcq"
  Public Const TableField_CodPV As String = "CodPV"
  Public Const TableField_DescrPV As String = "DescrPV"
  Public Const TableField_QtaGiacenza As String = "QtaGiacenza"
  Public Const TableField_QtaMisuraGiacenza As String = "QtaMisuraGiacenza"
  ' Utilizzato dalla Gestione Magazzino (Giacenza presso Magazzino Esterno {solo per visualizzazione})
  Public Const TableField_QtaGiacenzaDeposito As String = "QtaGiacenzaDeposito" ' Giacenze in IDPVDeposito registrate su questo PV
  Public Const TableField_FLMagEsterno As String = "FLMagEsterno" ' Campo di appoggio, non utilizzato.
  Public Const TableField_FLDeposito As String = "FLDeposito" ' Campo di appoggio, non utilizzato

#Region "Strutture Dati"
  ''' <summary>
  ''' In-memory copy of one row. Because it is a value type, AddItem and UpdItem take it ByRef so
  ''' they can write the new ID and TimeStamp back into the caller's own variable.
  ''' </summary>
  Public Structure ArticoloPuntoVendita
    Public ID As Long
    Public IDArt As Integer
    Public IDPV As Integer
    Public ScortaMin As Decimal
    Public ScortaMax As Decimal
    Public DataInventario As Date
    Public IDFornUltimoOrdine As Integer
    Public DataUltimoOrdine As Date
    Public QtaUltimoOrdine As Decimal
    Public ValUltimoOrdine As Decimal
    Public IDFornUltimoAcq As Integer
    Public DataUltimoAcq As Date
    Public QtaUltimoAcq As Decimal
    Public ValUltimoAcq As Decimal
    Public QtaGiacenza As Decimal ' Campo fittizio, in questo contesto, utilizzato solo per la visualizzazione
    Public QtaMisuraGiacenza As Decimal ' Campo fittizio, in questo contesto, utilizzato solo per la visualizzazione
    Public QtaGiacenzaDeposito As Decimal ' Giacenze in IDPVDeposito registrate su questo PV
    ''' <summary>
    ''' The row version, read with the row or returned by a procedure, and handed back to the update
    ''' and delete procedures. It is typed Object because it is stored exactly as the reader or
    ''' procedure output provides it.
    ''' </summary>
    Public TimeStamp As Object

    ''' <summary>
    ''' A structure's own defaults are zero and the date 0001-01-01, so this is called before
    ''' filling. It sets -1 to mark an unset ID and 1 January 1900 to mark an unset date, which is
    ''' what GetItem returns when no row is read.
    ''' </summary>
    Public Sub SetDefault()
      Me.ID = -1
      Me.IDArt = -1
      Me.IDPV = -1
      Me.ScortaMin = 0D
      Me.ScortaMax = 0D
      Me.DataInventario = New Date(1900, 1, 1)
      Me.IDFornUltimoOrdine = -1
      Me.DataUltimoOrdine = New Date(1900, 1, 1)
      Me.QtaUltimoOrdine = 0D
      Me.ValUltimoOrdine = 0D
      Me.IDFornUltimoAcq = -1
      Me.DataUltimoAcq = New Date(1900, 1, 1)
      Me.QtaUltimoAcq = 0D
      Me.ValUltimoAcq = 0D
      Me.QtaGiacenza = 0D
      Me.QtaMisuraGiacenza = 0D
      Me.QtaGiacenzaDeposito = 0D
      Me.TimeStamp = Nothing
    End Sub
  End Structure
#End Region

#Region "Metodi Privati Vari"

#End Region

#Region "Metodi per ottenere un DataTable"
  ''' <summary>
  ''' Joins Fields with commas, using all columns when Fields is null or empty, then appends Filter
  ''' and Sort as raw WHERE and ORDER BY text when they are not blank. For example, Fields {IDArt,
  ''' ScortaMin}, Filter "IDPV = 3" and Sort "IDArt" give SELECT IDArt,ScortaMin FROM
  ''' viewArticolo_PuntoVendita WHERE IDPV = 3 ORDER BY IDArt.
  ''' </summary>
  Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                           Optional ByVal Filter As String = Nothing,
                           Optional ByVal Sort As String = Nothing) As DataTable
    '********************************************************************************
    ' Ritorna un datatable avente ad oggetto un articolo specifico
    '********************************************************************************
    Dim sSQL As String

    sSQL = "SELECT {0} FROM {1}"
    If (Fields Is Nothing OrElse Fields.Length.Equals(0)) Then
      sSQL = String.Format(sSQL, "*", ViewName)
    Else
      sSQL = String.Format(sSQL, String.Join(",", Fields), ViewName)
    End If
    If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " WHERE " & Filter
    If Not String.IsNullOrWhiteSpace(Sort) Then sSQL &= " ORDER BY " & Sort

    With New MSSqlServer
      ' The ID column name is passed to GetDataTable along with the query text.
      Return .GetDataTable(sSQL, _DBConn, TableField_ID, 360)
    End With
  End Function
#End Region

#Region "Metodi per ottenere una singola entità"
  ''' <summary>
  ''' Returns -1 when the scalar query yields Nothing or DBNull, so callers test for -1 rather than
  ''' handling an error.
  ''' </summary>
  Public Function GetItemID(ByVal IDArt As Integer,
                            ByVal IDPV As Integer) As Long
    '********************************************************************************
    ' Ritorna l'ID di un singolo ArticoloPuntoVendita
    '********************************************************************************
    Dim lItemID As Long = -1
    Dim sSQL As String = String.Format("SELECT IDArtPV FROM viewArticolo_PuntoVendita WHERE IDArt = {0} AND IDPV = {1}", _
                                       IDArt, IDPV)
    Dim oRes As Object = New MSSqlServer().ExecuteScalar(sSQL, _DBConn)

    If (oRes IsNot Nothing) AndAlso (Not IsDBNull(oRes)) Then
      lItemID = CLng(oRes)
    End If
    Return lItemID
  End Function

  ''' <summary>
  ''' When the pair has no row, GetItemID gives -1 and the lookup by that ID normally reads nothing.
  ''' The result then carries the SetDefault values, with ID = -1.
  ''' </summary>
  Public Function GetItem(ByVal IDArt As Integer,
                          ByVal IDPV As Integer) As ArticoloPuntoVendita
    '********************************************************************************
    ' Ritorna un singolo Articolo in una specifica Area Vendita
    '********************************************************************************
    Return GetItem(GetItemID(IDArt, IDPV))
  End Function


  Public Function GetItem(ByVal IDArtPV As Long) As ArticoloPuntoVendita
    '********************************************************************************
    ' Ritorna un singolo Articolo in una specifica Area Vendita
    '********************************************************************************
    Dim Item As ArticoloPuntoVendita
    Dim sSQL As String
    Dim RecordSet As SqlClient.SqlDataReader

    ' IDArtPV is formatted into the SQL as a number, and only the first row read is used.
    sSQL = String.Format("SELECT * FROM {0} WHERE IDArtPV = {1}", ViewName, IDArtPV)
    RecordSet = New MSSqlServer().ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)

    Item = New ArticoloPuntoVendita
    ' Defaults are set before reading so that a missing row still yields a structure with ID -1
    ' and placeholder dates.
    Item.SetDefault()

    ' Each column is assigned through implicit conversion from the reader's Object value to the
    ' field's type.
    If RecordSet.Read Then
      Item.ID = RecordSet(TableField_ID)
      Item.IDArt = RecordSet(TableField_IDArt)
      Item.IDPV = RecordSet(TableField_IDPV)
      Item.ScortaMin = RecordSet(TableField_ScortaMin)
      Item.ScortaMax = RecordSet(TableField_ScortaMax)
      Item.DataInventario = RecordSet(TableField_DataInventario)
      Item.IDFornUltimoOrdine = RecordSet(TableField_IDFornUltimoOrdine)
      Item.DataUltimoOrdine = RecordSet(TableField_DataUltimoOrdine)
      Item.QtaUltimoOrdine = RecordSet(TableField_QtaUltimoOrdine)
      Item.ValUltimoOrdine = RecordSet(TableField_ValUltimoOrdine)
      Item.IDFornUltimoAcq = RecordSet(TableField_IDFornUltimoAcq)
      Item.DataUltimoAcq = RecordSet(TableField_DataUltimoAcq)
      Item.QtaUltimoAcq = RecordSet(TableField_QtaUltimoAcq)
      Item.ValUltimoAcq = RecordSet(TableField_ValUltimoAcq)
      Item.QtaGiacenza = RecordSet(TableField_QtaGiacenza)
      Item.QtaMisuraGiacenza = RecordSet(TableField_QtaMisuraGiacenza)
      Item.QtaGiacenzaDeposito = RecordSet(TableField_QtaGiacenzaDeposito)
      Item.TimeStamp = RecordSet(TableField_TimeStampCol)
    End If
    ' The reader is closed before returning so the shared connection is free for the next command.
    RecordSet.Close()

    Return Item
  End Function
#End Region

#Region "Metodi per manipolazione della tabella"
  ''' <summary>
  ''' Inserts one row per DataTable row through AddItem and writes each new ID back into the row's
  ''' IDArtPV column, so the table holds the database keys afterwards. Only IDArt, IDPV, ScortaMin,
  ''' ScortaMax and DataInventario reach the procedure; the other columns of the row are not sent.
  ''' </summary>
  Public Sub AddItems(ByRef Items As DataTable)
    '********************************************************************************
    ' Aggiunge i nuovi articoli al PV 
    '********************************************************************************
    Dim Item As ArticoloPuntoVendita
    Dim oRow As DataRow

    ' A null or empty table returns without any database call.
    If Items Is Nothing Then Exit Sub
    If Items.Rows.Count.Equals(0) Then Exit Sub
    Item = New ArticoloPuntoVendita
    For i As Integer = 0 To Items.Rows.Count - 1
      oRow = Items.Rows(i)
      ' The same structure is reused for every row, so it is reset each time to keep values from
      ' the previous row out.
      Item.SetDefault()
      ' The row's ID and TimeStamp are copied in, but AddItem overwrites both with the values
      ' returned by the insert.
      Item.ID = CLng(oRow(TableField_ID))
      Item.IDArt = CInt(oRow(TableField_IDArt))
      Item.IDPV = CInt(oRow(TableField_IDPV))
      Item.ScortaMin = CDec(oRow(TableField_ScortaMin))
      Item.ScortaMax = CDec(oRow(TableField_ScortaMax))
      Item.DataInventario = CDate(oRow(TableField_DataInventario))
      Item.TimeStamp = oRow(TableField_TimeStampCol)

      AddItem(Item)

      oRow(TableField_ID) = Item.ID
    Next

  End Sub

  Public Sub AddItem(ByRef Item As ArticoloPuntoVendita)
    '********************************************************************************
    ' Replica un Articolo in un PuntoVendita
    '********************************************************************************
    Dim SPParams As MSSqlServer.StoredProcedureProperty

    ' The two extra constructor arguments name the TimeStamp and ID parameters whose values are
    ' read back after the call.
    SPParams = New MSSqlServer.StoredProcedureProperty("uspInsArtPV", "@" & TableField_TimeStampCol, "@" & TableField_ID)
    ' Names and values are parallel arrays matched by position, so both must keep the same order.
    ' The two output parameters come last, with placeholders Nothing and -1.
    SPParams.ParametersName = New String() {"@IDArt", "@IDPV", "@" & TableField_ScortaMin, "@" & TableField_ScortaMax, "@" & TableField_DataInventario, "@" & TableField_TimeStampCol, "@" & TableField_ID}
    SPParams.ParametersValue = New Object() {Item.IDArt, Item.IDPV, Item.ScortaMin, Item.ScortaMax, Item.DataInventario, Nothing, -1}

    Call New MSSqlServer().ExecStoredProcedure(SPParams, _DBConn, MSSqlServer.ReturnValueType.None, 360)

    ' The new key and row version reach the caller only through ByRef. A caller that passes a copy
    ' of the structure will not see them.
    Item.ID = CInt(SPParams.IDFieldValue)
    Item.TimeStamp = SPParams.TimeStampFieldValue
  End Sub


  Public Sub UpdItem(ByRef Item As ArticoloPuntoVendita)
    '********************************************************************************
    ' Modifica i dati riguardanti un Articolo in un PuntoVendita
    '********************************************************************************
    Dim SPParams As MSSqlServer.StoredProcedureProperty

    SPParams = New MSSqlServer.StoredProcedureProperty("uspUpdArtPV", "@" & TableField_TimeStampCol, Nothing)
    SPParams.ParametersName = New String() {"@" & TableField_ID, "@IDArt", "@IDPV", _
                                            "@" & TableField_ScortaMin, "@" & TableField_ScortaMax, "@" & TableField_DataInventario,
                                            "@Original" & TableField_TimeStampCol, "@" & TableField_TimeStampCol}
    SPParams.ParametersValue = New Object() {Item.ID, Item.IDArt, Item.IDPV, _
                                             Item.ScortaMin, Item.ScortaMax, Item.DataInventario,
                                             Item.TimeStamp, Nothing}

    Call New MSSqlServer().ExecStoredProcedure(SPParams, _DBConn, MSSqlServer.ReturnValueType.None, 360)

    ' Storing the returned row version lets the same structure be passed to a later UpdItem or
    ' DelItem. Keeping the old value would send an outdated one.
    Item.TimeStamp = SPParams.TimeStampFieldValue
  End Sub


  ''' <summary>
  ''' Deletes by ID and passes the TimeStamp the caller holds. No output parameters are named, so
  ''' nothing is written back even though Item is passed ByRef.
  ''' </summary>
  Public Sub DelItem(ByRef Item As ArticoloPuntoVendita)
    '********************************************************************************
    ' Elimina un Articolo in un PuntoVendita
    '********************************************************************************
    Dim SPParams As MSSqlServer.StoredProcedureProperty

    SPParams = New MSSqlServer.StoredProcedureProperty("uspDelArtPV", Nothing, Nothing)
    SPParams.ParametersName = New String() {"@" & TableField_ID, "@" & TableField_TimeStampCol}
    SPParams.ParametersValue = New Object() {Item.ID, Item.TimeStamp}

    Call New MSSqlServer().ExecStoredProcedure(SPParams, _DBConn, MSSqlServer.ReturnValueType.None, 360)
  End Sub
#End Region

#Region "Altri Metodi Pubblici"
  ''' <summary>
  ''' Calls ufnGetUltimoPrezzoAcq with IDPV, IDArt and Data. Data is formatted as an eight-digit
  ''' yyyyMMdd string literal (year, then month, then day, with no separators).
  ''' </summary>
  Public Function GetUltimoPrezzoAcq(ByVal IDPV As Integer,
                                     ByVal IDArt As Integer,
                                     ByVal Data As Date) As Decimal
    '********************************************************************************
    ' Ritorna l'ultimo prezzo di acquisto registrato per questa merce nel PV, fino
    ' alla Data indicata.
    '********************************************************************************
    Dim sSQL As String = String.Format("SELECT dbo.ufnGetUltimoPrezzoAcq({0},{1},'{2:yyyyMMdd}')", IDPV, IDArt, Data)

    ' Rounds the result to three decimals with midpoints away from zero. For example, 1.2345
    ' becomes 1.235 and -1.2345 becomes -1.235, whereas the default banker's rounding would give
    ' 1.234.
    Return Math.Round(CDec(New MSSqlServer().ExecuteScalar(sSQL, _DBConn)), 3, MidpointRounding.AwayFromZero)
  End Function
#End Region

#Region " IDisposable Support "
  ' Per rilevare chiamate ridondanti
  Private disposedValue As Boolean

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' Because disposedValue is checked here, the connection is closed and released only on the
    ' first call made with disposing True. Later calls do nothing.
    If Not Me.disposedValue Then
      If disposing Then
        If _DBConn IsNot Nothing Then
          _DBConn.Close()
          _DBConn.Dispose()
          ' Clearing the field makes the null check above skip the cleanup on any later call.
          _DBConn = Nothing
        End If
      End If
    End If

    Me.disposedValue = True
  End Sub

#Region " IDisposable Support "
  ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
    Dispose(True)
    ' Tells the runtime that no finalizer needs to run for this object after explicit disposal.
    GC.SuppressFinalize(Me)
  End Sub
#End Region

#End Region

#Region "Costruttori e Distruttori"
  ''' <summary>
  ''' Opens the connection once for the whole lifetime of the instance. Pair construction with
  ''' Dispose, for example in a Using block, so that the connection gets closed.
  ''' </summary>
  Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)

    _DBConn = New MSSqlServer().OpenDBConn(DBParams, 400, 120)

  End Sub
#End Region

End Class
