' Reads, validates, generates and saves the till codes attached to articles, each held as one row
' of Articolo_CodiciCassa with its price, label and fidelity settings. Records travel as the
' ArticoloCodiceCassa structure. GetItem fills it from the view and CheckItem validates it.
' AddItem, UpdItem and DelItem send it to stored procedures, and Item2DataRow and DataRow2Item
' copy it to and from grid rows. Every database call goes through the single connection in
' _DBConn, so the instance must be built with DBParams or given InitDBConn before any query, and
' disposed to close it. The row timestamp read with a record travels inside the structure, and
' each insert or update writes the new one back into the caller's variable through ByRef.
Option Explicit On
Option Strict On

''' <summary>
''' Implements IDisposable because each instance owns the connection held in _DBConn, and Dispose is
''' where that connection is closed.
''' </summary>
Public Class ArticoloCodiciCassa
  Implements IDisposable

#Region "Enumerativi Classe"

  ''' <summary>
  ''' Status of a code, stored as a number in CodStato and passed that way to the stored procedures.
  ''' AutoGenEAN creates codes as Nuovo, and Item2DataRow shows no description for Nessuno.
  ''' </summary>
  Enum Stato As Byte

    Nessuno = 0
    Variato = 1
    DaCancellare = 2
    Cancellato = 3
    Nuovo = 4

    VarNonApplicata = 98
    VarApplicata = 99

  End Enum

  ''' <summary>
  ''' Kind of code, stored numerically in CodTipo. GetTipoArtCodiceCassa infers it from the text,
  ''' and CheckItem applies length and digit rules per kind. Queries build the numeric text with
  ''' ToString("D"), so EAN_UPC becomes 1.
  ''' </summary>
  Enum Tipo As Integer

    SCONOSCIUTO = 0
    EAN_UPC = 1
    PLU_BREVE = 2
    EAN_BILANCIA = 3
    ALFANUM = 4
    EAN_CARTONE = 5
    EAN_BILANCIA_QTA = 6
    PREMIO_FIDELITY = 7

  End Enum

  ''' <summary>
  ''' Outcomes of CheckItem, which returns the first rule a code breaks. The EAN_UPC length and
  ''' check-digit values are also reported for EAN_CARTONE codes.
  ''' </summary>
  Enum CheckItemResult
    OK = 0
    CodiceObbligatorio
    CodiceNonNumerico
    EAN_UPC_LunghezzaCodiceErrata
    EAN_UPC_CheckDigitErrato
    EAN_BILANCIA_LunghezzaCodiceErrata
    EAN_BILANCIA_CifraInizialeErrata
    PLU_BREVE_LunghezzaCodiceErrata
    CostoPuntiErrato
    RaccoltaFidelityErrata
    CategoriaFidelityErrata
  End Enum

#End Region

#Region "Strutture"

  ''' <summary>
  ''' One till code with its article link and its label, price and fidelity settings, matching one
  ''' row of the view. As a value type, a variable declared = Nothing has every field zeroed or
  ''' Nothing. Each method here that builds one therefore calls SetDefault first to get the -1 "no
  ''' ID" values.
  ''' </summary>
  Public Structure ArticoloCodiceCassa

    Dim ID As Int32
    Dim IDArt As Int32
    Dim Codice As String
    Dim CodTipo As ArticoloCodiciCassa.Tipo
    Dim CodStato As ArticoloCodiciCassa.Stato
    Dim Descrizione As String

    ''' <summary>
    ''' Only ever read, from the view in GetItem and from the row in DataRow2Item. AddItem and
    ''' UpdItem don't send it.
    ''' </summary>
    Dim DescrArt As String


    Dim NumPezzi As Int16
    Dim Prezzo As Decimal
    Dim ScontoVal As Decimal
    Dim ScontoPerc As Decimal
    Dim IDLayoutEtichettaStandard As Int32
    Dim IDLayoutEtichettaOfferta As Int32
    Dim NumEtichetteStandard As Byte
    Dim NumEtichetteOfferta As Byte
    ''' <summary>
    ''' Sent on insert and update and read by GetItem, but neither Item2DataRow nor DataRow2Item
    ''' copies it.
    ''' </summary>
    Dim NumEtichetteStampare As Byte
    Dim DataUltimaVendita As Date

    Dim IDRaccoltaFid As Int32
    Dim IDCategoriaTessFid As Int32
    Dim CostoPunti As Int32

    Dim EtichettaScaffale As Boolean
    Dim EtichettaProdotto As Boolean

    ''' <summary>
    ''' Row version returned by the insert and update procedures and read from TimeStampCol. It is
    ''' kept as Object so it can be sent back unchanged as the original value on update and delete.
    ''' </summary>
    Dim TimeStamp As Object

    ''' <summary>
    ''' Sets the values an empty record needs: -1 for every ID so lookups and CheckItem can tell
    ''' "not set", one piece, one standard label, EAN_UPC as the kind and no status. GetItem returns
    ''' exactly this when no row is found, so callers test for ID = -1.
    ''' </summary>
    Public Sub SetDefault()

      ID = -1
      IDArt = -1
      Codice = String.Empty
      CodTipo = ArticoloCodiciCassa.Tipo.EAN_UPC
      CodStato = ArticoloCodiciCassa.Stato.Nessuno
      Descrizione = String.Empty
      DescrArt = String.Empty
      NumPezzi = 1
      Prezzo = 0
      ScontoVal = 0
      ScontoPerc = 0
      IDLayoutEtichettaStandard = -1
      IDLayoutEtichettaOfferta = -1
      NumEtichetteStandard = 1
      NumEtichetteOfferta = 0
      NumEtichetteStampare = 0
      ' DataRow2Item uses the same date when the last-sale column is DBNull, so both paths give
      ' one value for a missing date.
      DataUltimaVendita = New Date(1900, 1, 1)
      IDRaccoltaFid = -1
      IDCategoriaTessFid = -1
      CostoPunti = 0
      EtichettaScaffale = False
      EtichettaProdotto = False

      TimeStamp = Nothing

    End Sub

  End Structure


#End Region

#Region "Const"

  '---------------------------------------------------------
  Public Const TableName As String = "Articolo_CodiciCassa"
  ''' <summary>
  ''' Whole records are read from the view, which also supplies columns the insert never sends, such
  ''' as DescrArt and CodArt. Counts, ID lookups and code generation query the base table instead.
  ''' </summary>
  Public Const ViewName As String = "viewArticolo_CodiciCassa"

  '---------------------------------------------------------
  Public Const TableField_ID As String = "IDArtCodCassa"
  Public Const TableField_IDArt As String = "IDArt"
  Public Const TableField_Codice As String = "Codice"
  Public Const TableField_CodTipo As String = "CodTipo"
  Public Const TableField_CodStato As String = "CodStato"
  Public Const TableField_Descrizione As String = "Descrizione"
  Public Const TableField_NumPezzi As String = "NumPezzi"
  Public Const TableField_Prezzo As String = "Prezzo"
  Public Const TableField_ScontoVal As String = "ScontoVal"
  Public Const TableField_ScontoPerc As String = "ScontoPerc"
  Public Const TableField_IDLayoutEtichettaStandard As String = "IDLayoutEtichettaStandard"
  Public Const TableField_IDLayoutEtichettaOfferta As String = "IDLayoutEtichettaOfferta"
  Public Const TableField_NumEtichetteStandard As String = "NumEtichetteStandard"
  Public Const TableField_NumEtichetteOfferta As String = "NumEtichetteOfferta"
  Public Const TableField_NumEtichetteStampare As String = "NumEtichetteStampare"
  Public Const TableField_DataUltimaVendita As String = "DataUltimaVendita"
  Public Const TableField_IDRaccoltaFid As String = "IDRaccoltaFid"
  Public Const TableField_IDCategoriaTessFid As String = "IDCategoriaTessFid"
  Public Const TableField_CostoPunti As String = "CostoPunti"
  Public Const TableField_CodOffertaCassa As String = "CodOffertaCassa"
  Public Const TableField_TimeStampCol As String = "TimeStampCol"
  Public Const TableField_DescrTipo As String = "DescrTipo"
  Public Const TableField_DescrStato As String = "DescrStato"
  Public Const TableField_DescrArt As String = "DescrArt"
  Public Const TableField_DataUltimaVenditaTesto As String = "DataUltimaVenditaTesto"
  Public Const TableField_CodStatoArt As String = "CodStatoArt"
  Public Const TableField_CodArt As String = "CodArt"
  Public Const TableField_CodRaccoltaFid As String = "CodRaccoltaFid"
  Public Const TableField_CodCategoriaTessFid As String = "CodCategoriaTessFid"
  Public Const TableField_FLEtichettaScaffale As String = "FLEtichettaScaffale"
  Public Const TableField_FLEtichettaProdotto As String = "FLEtichettaProdotto"
  Public Const TableField_CodiceLayoutEtichettaStandard As String = "CodiceLayoutEtichettaStandard"
  Public Const TableField_CodiceLayoutEtichettaOfferta As String = "CodiceLayoutEtichettaOfferta"
  Public Const TableField_RaccoltaFidelity_DataInizio As String = "RaccoltaFidelity_DataInizio"
  Public Const TableField_RaccoltaFidelity_DataFine As String = "RaccoltaFidelity_DataFine"

  Public Const TableField_PrezzoVendPVLocale As String = "PrezzoVendPVLocale"
#End Region

#Region "Variabili di classe"

  ''' <summary>
  ''' The one connection every method uses. It is Nothing until the parameterized constructor or
  ''' InitDBConn opens it, and Dispose closes and clears it.
  ''' </summary>
  Private _DBConn As SqlClient.SqlConnection = Nothing

#End Region

#Region "Metodi di library"

  ''' <summary>
  ''' Opens the connection for an instance built with the parameterless constructor. Query methods
  ''' can't run until this or the parameterized constructor has set _DBConn.
  ''' </summary>
  Public Sub InitDBConn(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)

    Dim DBMSSql As New TPCommonDB.MSSqlServer

    _DBConn = DBMSSql.OpenDBConn(DBParams, 400, 120)

  End Sub

  ''' <summary>
  ''' True when no row in the base table has exactly this code. The code is trimmed and single
  ''' quotes are doubled before it goes into the literal, so O'Neil is searched as 'O''Neil'. Codice
  ''' must not be Nothing, because Trim is called on it.
  ''' </summary>
  Public Function CheckUniqueItemCod(ByVal Codice As String) As Boolean

    Dim SQLQuery As String = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", TableName, Codice.Trim.Replace("'", "''"))
    Dim DBMSSql As New TPCommonDB.MSSqlServer

    Return CType(DBMSSql.ExecuteScalar(SQLQuery, _DBConn), Integer) = 0

  End Function

  ''' <summary>
  ''' Infers a kind from the text alone. Non-numeric codes are ALFANUM. Numeric codes follow these
  ''' length rules in order: a leading 2 with 6 or 7 digits gives EAN_BILANCIA, then up to 6 digits
  ''' gives PLU_BREVE, 8, 12 or 13 digits gives EAN_UPC, and 14 digits gives EAN_CARTONE. Anything
  ''' else is ALFANUM. For example, 2123456 is EAN_BILANCIA, while 21234567 has 8 digits and falls
  ''' through to EAN_UPC.
  ''' </summary>
  Public Function GetTipoArtCodiceCassa(ByVal Codice As String) As Tipo

    If IsNumeric(Codice) Then

      ' The scale test must come first, because a 6-digit code starting with 2 would otherwise be
      ' taken as PLU_BREVE by the next test.
      If Codice.StartsWith("2") Then

        If Codice.Length.Equals(6) OrElse Codice.Length.Equals(7) Then
          Return Tipo.EAN_BILANCIA
        End If

      End If

      ' Reached by numeric codes not starting with 2, and by codes starting with 2 at any length
      ' other than 6 or 7. A lone 2, for instance, becomes PLU_BREVE.
      If Codice.Length <= 6 Then
        Return Tipo.PLU_BREVE

      ElseIf Codice.Length.Equals(13) OrElse Codice.Length.Equals(12) OrElse Codice.Length.Equals(8) Then
        Return Tipo.EAN_UPC

      ElseIf Codice.Length.Equals(14) Then
        Return Tipo.EAN_CARTONE
      Else
        ' Numeric but of no recognised length, such as 9 to 11 digits, or 7 digits without a
        ' leading 2.
        Return Tipo.ALFANUM
      End If

    End If

    Return Tipo.ALFANUM


  End Function

#End Region

#Region "Metodi CRUD"

  ''' <summary>
  ''' Returns rows of the view, with all columns when Fields is Nothing or empty, otherwise the
  ''' given names joined by commas. Filter and Sort are appended as raw SQL after WHERE and ORDER
  ''' BY. They must therefore be valid SQL in view column names, with any quotes in literals already
  ''' doubled.
  ''' </summary>
  Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable

    Dim SQLQuery As String = "SELECT {0} FROM {1}"

    If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
      SQLQuery = String.Format(SQLQuery, "*", ViewName)
    Else
      SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), ViewName)
    End If

    If Not String.IsNullOrWhiteSpace(Filter) Then
      SQLQuery &= String.Concat(" WHERE ", Filter)
    End If

    If Not String.IsNullOrWhiteSpace(Sort) Then
      SQLQuery &= String.Concat(" ORDER BY ", Sort)
    End If

    Dim DBmSQLServer As New TPCommonDB.MSSqlServer

    Return DBmSQLServer.GetDataTable(SQLQuery, _DBConn, TableField_Codice, 360)


  End Function

  ''' <summary>
  ''' Returns the view's column layout from GetTableSchema rather than any rows.
  ''' </summary>
  Public Function ItemListSchema() As DataTable

    Dim DBmSQLServer As New TPCommonDB.MSSqlServer

    Return DBmSQLServer.GetTableSchema(ViewName, _DBConn, Nothing)

  End Function

  ''' <summary>
  ''' Returns the IDs of the base-table rows matching the raw Filter, in Sort order, and an empty
  ''' array when nothing matches.
  ''' </summary>
  Public Function GetItemIDs(Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As Int32()

    Dim SQLQuery As String = String.Format("SELECT {0} FROM {1}", TableField_ID, TableName)
    ' Starts empty, so its upper bound is -1. The first row grows it to one element at index 0,
    ' the second to two elements at index 1, and so on.
    Dim Result() As Int32 = {}

    If Not String.IsNullOrWhiteSpace(Filter) Then
      SQLQuery &= String.Concat(" WHERE ", Filter)
    End If

    If Not String.IsNullOrWhiteSpace(Sort) Then
      SQLQuery &= String.Concat(" ORDER BY ", Sort)
    End If

    Dim DBmSQLServer As New TPCommonDB.MSSqlServer

    With DBmSQLServer.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

      Do While .Read

        ReDim Preserve Result(Result.GetUpperBound(0) + 1)
        Result(Result.GetUpperBound(0)) = CType(.Item(TableField_ID), Integer)

      Loop

      ' SqlClient allows one open reader per connection by default, so the reader is closed before
      ' _DBConn serves the next command.
      .Close()

    End With

    Return Result

  End Function

  ''' <summary>
  ''' Lists every till code reached by one offer header, together with the offer detail row it comes
  ''' from. For an Articolo detail the entity ID is the article itself. For GruppoArticoli it is a
  ''' group, so every article in the group contributes all its codes. The key is IDOffertaDettaglio
  ''' plus the code ID, because the same code can appear under more than one detail row.
  ''' </summary>
  Public Function ItemListOfferta(ByVal IDOffertaTestata As Long, ByVal CodTipoEntitaAnag As OfferteDettaglio.CodTipoEntitaAnag) As DataTable

    Dim SQLQuery As String = Nothing

    ' Only these two entity types set a query. For any other, SQLQuery stays Nothing and
    ' String.Format raises ArgumentNullException.
    Select Case CodTipoEntitaAnag

      Case OfferteDettaglio.CodTipoEntitaAnag.Articolo
        SQLQuery = "SELECT OffertaDettaglio.IDOffertaDettaglio, viewArticolo_CodiciCassa.* " &
                   "FROM OffertaDettaglio INNER JOIN viewArticolo " &
                   "ON viewArticolo.IDArt = OffertaDettaglio.IDEntitaAnag " &
                   "INNER JOIN viewArticolo_CodiciCassa ON viewArticolo_CodiciCassa.IDArt = viewArticolo.IDArt " &
                   "WHERE(IDOffertaTestata = {0} And CodTipoEntitaAnag = 2) "

      Case OfferteDettaglio.CodTipoEntitaAnag.GruppoArticoli
        SQLQuery = "SELECT OffertaDettaglio.IDOffertaDettaglio, viewArticolo_CodiciCassa.* " &
                   "FROM  OffertaTestata INNER JOIN OffertaDettaglio " &
                   "ON OffertaDettaglio.IDOffertaTestata = OffertaTestata.IDOffertaTestata " &
                   "AND OffertaDettaglio.CodTipoEntitaAnag = 3 INNER JOIN viewArticolo ON " &
                   "viewArticolo.IDGruppoArt = OffertaDettaglio.IDEntitaAnag INNER JOIN viewArticolo_CodiciCassa " &
                   "ON viewArticolo_CodiciCassa.IDArt = viewArticolo.IDArt " &
                   "WHERE OffertaTestata.IDOffertaTestata = {0}"

    End Select

    ' IDOffertaTestata is a Long, so formatting it into the text yields digits only.
    SQLQuery = String.Format(SQLQuery, IDOffertaTestata)

    Dim DBmSQLServer As New TPCommonDB.MSSqlServer

    Dim PKCols() As String = {"IDOffertaDettaglio", TableField_ID}

    Return DBmSQLServer.GetDataTable(SQLQuery, _DBConn, PKCols, 360)

  End Function

  ''' <summary>
  ''' Reads a separate view, keyed like ItemListOfferta by detail row plus code ID, with no filter
  ''' applied.
  ''' </summary>
  Public Function ItemListVariazioniOfferte() As DataTable

    Dim DBmSQLServer As New TPCommonDB.MSSqlServer

    Dim SQLQuery As String = "SELECT * FROM viewArticolo_CodiciCassa_VariazioniOfferte"

    Dim PKCols() As String = {"IDOffertaDettaglio", TableField_ID}

    Return DBmSQLServer.GetDataTable(SQLQuery, _DBConn, PKCols, 360)

  End Function

  ''' <summary>
  ''' Looks up the ID by exact code in the base table. It returns -1 without querying when the code
  ''' is Nothing, empty or whitespace, and also when the scalar call yields Nothing.
  ''' </summary>
  Public Function GetItemID(ByVal Codice As String) As Int32

    Dim Result As Int32 = -1

    If Not String.IsNullOrWhiteSpace(Codice) Then

      Dim SQLQuery As String = String.Format("SELECT IDArtCodCassa FROM Articolo_CodiciCassa WHERE Codice = '{0}'", Codice.Trim.Replace("'", "''"))

      Dim DBMSSql As New TPCommonDB.MSSqlServer
      Dim Res As Object = DBMSSql.ExecuteScalar(SQLQuery, _DBConn)
      If Res IsNot Nothing Then Result = CType(Res, Integer)

    End If

    Return Result

  End Function

  ''' <summary>
  ''' Works in two steps: it resolves the code to an ID, then loads the full record by that ID. When
  ''' the code isn't found, the SetDefault values come back with ID -1.
  ''' </summary>
  Public Function GetItem(ByVal Codice As String) As ArticoloCodiceCassa

    Dim Result As ArticoloCodiceCassa = Nothing

    Result.SetDefault()

    Dim IDArtCodCassa As Int32 = GetItemID(Codice)

    If Not IDArtCodCassa.Equals(-1) Then
      Result = GetItem(IDArtCodCassa)
    End If

    Return Result

  End Function

  ''' <summary>
  ''' Loads one record from the view by ID. Only the first row is read, and if there is none the
  ''' result keeps its SetDefault values. Each column is cast directly, so every column read here
  ''' must be non-null in the view.
  ''' </summary>
  Public Function GetItem(ByVal IDArtCodCassa As Int32) As ArticoloCodiceCassa

    Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDArtCodCassa = {1}", ViewName, IDArtCodCassa)
    Dim Result As ArticoloCodiceCassa = Nothing
    Dim DBmSQLServer As New TPCommonDB.MSSqlServer

    Result.SetDefault()

    With DBmSQLServer.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

      If .Read Then

        Result.ID = CType(.Item(TableField_ID), Int32)
        Result.IDArt = CType(.Item(TableField_IDArt), Int32)
        Result.Codice = .Item(TableField_Codice).ToString
        Result.CodTipo = CType(.Item(TableField_CodTipo), Tipo)
        Result.CodStato = CType(.Item(TableField_CodStato), Stato)
        Result.Descrizione = .Item(TableField_Descrizione).ToString

        Result.DescrArt = .Item(TableField_DescrArt).ToString

        Result.NumPezzi = CType(.Item(TableField_NumPezzi), Int16)
        Result.Prezzo = CType(.Item(TableField_Prezzo), Decimal)
        Result.ScontoVal = CType(.Item(TableField_ScontoVal), Decimal)
        Result.ScontoPerc = CType(.Item(TableField_ScontoPerc), Decimal)
        Result.IDLayoutEtichettaStandard = CType(.Item(TableField_IDLayoutEtichettaStandard), Int32)
        Result.IDLayoutEtichettaOfferta = CType(.Item(TableField_IDLayoutEtichettaOfferta), Int32)
        Result.NumEtichetteStandard = CType(.Item(TableField_NumEtichetteStandard), Byte)
        Result.NumEtichetteOfferta = CType(.Item(TableField_NumEtichetteOfferta), Byte)
        Result.NumEtichetteStampare = CType(.Item(TableField_NumEtichetteStampare), Byte)
        Result.DataUltimaVendita = CType(.Item(TableField_DataUltimaVendita), Date)

        Result.IDRaccoltaFid = CType(.Item(TableField_IDRaccoltaFid), Int32)
        Result.IDCategoriaTessFid = CType(.Item(TableField_IDCategoriaTessFid), Int32)
        Result.CostoPunti = CType(.Item(TableField_CostoPunti), Int32)

        Result.EtichettaScaffale = CType(.Item(TableField_FLEtichettaScaffale), Boolean)
        Result.EtichettaProdotto = CType(.Item(TableField_FLEtichettaProdotto), Boolean)

        ' Kept exactly as read, so UpdItem and DelItem can send it back as the original version.
        Result.TimeStamp = .Item(TableField_TimeStampCol)

      End If

      .Close()

    End With

    Return Result

  End Function

  ''' <summary>
  ''' Inserts through uspInsArtCodCassa. Names and values are two arrays matched by position, so a
  ''' new parameter must go at the same index in both. The constructor names which parameters are
  ''' the timestamp and ID outputs. After the call those outputs are copied into Item, which is
  ''' ByRef, so the caller's variable receives the new ID and timestamp. Item.ID on entry is not
  ''' sent.
  ''' </summary>
  Public Sub AddItem(ByRef Item As ArticoloCodiceCassa)

    ' The log call comes before the insert, so it happens whether or not the insert then succeeds.
    TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Normal, TPCommon.Log.LoggerType.DB, String.Format("Insert Codice Cassa: '{0}'", Item.Codice), Nothing, Nothing)


    'PARAMETRI STORED PROCEDURE (uspInsArtCodCassa)
    '-------------------------------------------------------------------------
    '@IDArt int ,
    '@Codice varchar(14),
    '@CodTipo tinyint ,
    '@CodStato tinyint ,
    '@Descrizione varchar(max),
    '@NumPezzi smallint,
    '@Prezzo decimal(18,4),
    '@ScontoVal decimal(18,4) ,
    '@ScontoPerc decimal(18,4) ,
    '@IDLayoutEtichettaStandard int ,
    '@IDLayoutEtichettaOfferta int ,
    '@NumEtichetteStandard tinyint ,
    '@NumEtichetteOfferta tinyint ,
    '@NumEtichetteStampare tinyint ,
    '@IDRaccoltaFid int ,
    '@IDCategoriaTessFid int ,
    '@CostoPunti int ,
    '@FLEtichettaScaffale bit ,
    '@FLEtichettaProdotto bit ,

    '@TimeStampCol datetime OUTPUT,
    '@IDArtCodCassa int OUTPUT
    '-------------------------------------------------------------------------

    Dim StoredProcInsert As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspInsArtCodCassa", "@" & TableField_TimeStampCol, "@" & TableField_ID)

    StoredProcInsert.ParametersName = New String() {"@" & TableField_IDArt,
                                                    "@" & TableField_Codice,
                                                    "@" & TableField_CodTipo,
                                                    "@" & TableField_CodStato,
                                                    "@" & TableField_Descrizione,
                                                    "@" & TableField_NumPezzi,
                                                    "@" & TableField_Prezzo,
                                                    "@" & TableField_ScontoVal,
                                                    "@" & TableField_ScontoPerc,
                                                    "@" & TableField_IDLayoutEtichettaStandard,
                                                    "@" & TableField_IDLayoutEtichettaOfferta,
                                                    "@" & TableField_NumEtichetteStandard,
                                                    "@" & TableField_NumEtichetteOfferta,
                                                    "@" & TableField_NumEtichetteStampare,
                                                    "@" & TableField_IDRaccoltaFid,
                                                    "@" & TableField_IDCategoriaTessFid,
                                                    "@" & TableField_CostoPunti,
                                                    "@" & TableField_FLEtichettaScaffale,
                                                    "@" & TableField_FLEtichettaProdotto,
                                                    "@" & TableField_TimeStampCol,
                                                    "@" & TableField_ID}

    ' The last two values only initialise the output parameters; the procedure's results replace
    ' them after execution.
    StoredProcInsert.ParametersValue = New Object() {Item.IDArt,
                                                     Item.Codice,
                                                     Item.CodTipo,
                                                     Item.CodStato,
                                                     Item.Descrizione,
                                                     Item.NumPezzi,
                                                     Item.Prezzo,
                                                     Item.ScontoVal,
                                                     Item.ScontoPerc,
                                                     Item.IDLayoutEtichettaStandard,
                                                     Item.IDLayoutEtichettaOfferta,
                                                     Item.NumEtichetteStandard,
                                                     Item.NumEtichetteOfferta,
                                                     Item.NumEtichetteStampare,
                                                     Item.IDRaccoltaFid,
                                                     Item.IDCategoriaTessFid,
                                                     Item.CostoPunti,
                                                     Item.EtichettaScaffale,
                                                     Item.EtichettaProdotto,
                                                     Nothing,
                                                     -1}

    Dim DBmSQLServer As New TPCommonDB.MSSqlServer

    DBmSQLServer.ExecStoredProcedure(StoredProcInsert, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.None, 360)

    ' Copied back so the caller can pass this same item to UpdItem or DelItem without reloading
    ' it.
    Item.ID = CType(StoredProcInsert.IDFieldValue, Int32)
    Item.TimeStamp = StoredProcInsert.TimeStampFieldValue

  End Sub

  Public Sub UpdItem(ByRef Item As ArticoloCodiceCassa)

    TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Normal, TPCommon.Log.LoggerType.DB, String.Format("Update Codice Cassa: '{0}'", Item.Codice), Nothing, Nothing)

    '----------------------------------------------------------------
    'PARAMETRI Stored Procedure (uspUpdArtCodCassa)
    '----------------------------------------------------------------
    '@IDArtCodCassa int,
    '@IDArt int,
    '@Codice varchar(14),
    '@CodTipo tinyint,
    '@CodStato tinyint,
    '@Descrizione varchar(max),
    '@NumPezzi smallint,
    '@Prezzo decimal(18,4),
    '@ScontoVal decimal(18,4),
    '@ScontoPerc decimal(18,4),
    '@IDLayoutEtichettaStandard int,
    '@IDLayoutEtichettaOfferta int,
    '@NumEtichetteStandard tinyint,
    '@NumEtichetteOfferta tinyint,
    '@NumEtichetteStampare tinyint,
    '@IDRaccoltaFid int,
    '@IDCategoriaTessFid int,
    '@CostoPunti int,
    '@FLEtichettaScaffale bit,
    '@FLEtichettaProdotto bit,

    '@OriginalTimeStampCol timestamp,
    '@TimeStampCol timestamp OUTPUT
    '----------------------------------------------------------------

    Dim StoredProcUpdate As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspUpdArtCodCassa", "@" & TableField_TimeStampCol, Nothing)
    ' The 22 names here pair by position with the 22 values below, ending with the original
    ' timestamp and the output slot.
    StoredProcUpdate.ParametersName = New String() {"@" & TableField_ID,
                                                    "@" & TableField_IDArt,
                                                    "@" & TableField_Codice,
                                                    "@" & TableField_CodTipo,
                                                    "@" & TableField_CodStato,
                                                    "@" & TableField_Descrizione,
                                                    "@" & TableField_NumPezzi,
                                                    "@" & TableField_Prezzo,
                                                    "@" & TableField_ScontoVal,
                                                    "@" & TableField_ScontoPerc,
                                                    "@" & TableField_IDLayoutEtichettaStandard,
                                                    "@" & TableField_IDLayoutEtichettaOfferta,
                                                    "@" & TableField_NumEtichetteStandard,
                                                    "@" & TableField_NumEtichetteOfferta,
                                                    "@" & TableField_NumEtichetteStampare,
                                                    "@" & TableField_IDRaccoltaFid,
                                                    TableField_IDCategoriaTessFid,
                                                    "@" & TableField_CostoPunti,
                                                    "@" & TableField_FLEtichettaScaffale,
                                                    "@" & TableField_FLEtichettaProdotto,
                                                    "@OriginalTimeStampCol",
                                                    "@" & TableField_TimeStampCol}

    StoredProcUpdate.ParametersValue = New Object() {Item.ID,
                                                     Item.IDArt,
                                                     Item.Codice,
                                                     Item.CodTipo,
                                                     Item.CodStato,
                                                     Item.Descrizione,
                                                     Item.NumPezzi,
                                                     Item.Prezzo,
                                                     Item.ScontoVal,
                                                     Item.ScontoPerc,
                                                     Item.IDLayoutEtichettaStandard,
                                                     Item.IDLayoutEtichettaOfferta,
                                                     Item.NumEtichetteStandard,
                                                     Item.NumEtichetteOfferta,
                                                     Item.NumEtichetteStampare,
                                                     Item.IDRaccoltaFid,
                                                     Item.IDCategoriaTessFid,
                                                     Item.CostoPunti,
                                                     Item.EtichettaScaffale,
                                                     Item.EtichettaProdotto,
                                                     Item.TimeStamp,
                                                     Nothing}


    Dim DBmSQLServer As New TPCommonDB.MSSqlServer

    DBmSQLServer.ExecStoredProcedure(StoredProcUpdate, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.None, 360)

    ' Only the timestamp changes in Item, because the constructor named no ID output.
    Item.TimeStamp = StoredProcUpdate.TimeStampFieldValue

  End Sub

  ''' <summary>
  ''' Deletes by ID, sending the item's last known timestamp with it. Item is passed ByRef, but none
  ''' of its fields change.
  ''' </summary>
  Public Sub DelItem(ByRef Item As ArticoloCodiceCassa)

    '----------------------------------------------------------------
    'PARAMETRI Stored Procedure (uspDelArtCodCassa)
    '----------------------------------------------------------------
    '@IDArtCodCassa,
    '@TimeStampCol
    '----------------------------------------------------------------

    Dim StoredProcDelete As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspDelArtCodCassa", Nothing, Nothing)
    StoredProcDelete.ParametersName = New String() {"@" & TableField_ID,
                                                    "@" & TableField_TimeStampCol}
    StoredProcDelete.ParametersValue = New Object() {Item.ID,
                                                     Item.TimeStamp}

    Dim DBmSQLServer As New TPCommonDB.MSSqlServer

    DBmSQLServer.ExecStoredProcedure(StoredProcDelete, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.None, 360)

  End Sub

  ''' <summary>
  ''' Counts rows of the base table: all of them when Filter is blank, otherwise those matching the
  ''' raw SQL condition.
  ''' </summary>
  Public Function Count(Optional ByVal Filter As String = Nothing) As Integer

    Dim SQLQuery As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)
    Dim Result As Integer = 0

    If Not String.IsNullOrWhiteSpace(Filter) Then
      SQLQuery &= String.Concat(" WHERE ", Filter)
    End If

    Dim DBmSQLServer As New TPCommonDB.MSSqlServer

    Result = CType(DBmSQLServer.ExecuteScalar(SQLQuery, _DBConn), Int32)

    Return Result

  End Function

#End Region

#Region "Metodi ViewModel"

  ''' <summary>
  ''' Returns the article code of the first view row carrying this till code, or an empty string
  ''' when no row comes back. Nothing is treated as an empty code. Unlike in GetItemID, the code is
  ''' not trimmed, so surrounding spaces take part in the match.
  ''' </summary>
  Public Function GetItemCodArt(ByVal Codice As String) As String

    Dim Result As String = String.Empty

    Dim DBMSSql As New TPCommonDB.MSSqlServer
    Dim sqlQuery As String = String.Format("SELECT TOP 1 CodArt FROM viewArticolo_CodiciCassa WHERE Codice = '{0}'", If(Codice, String.Empty).Replace("'", "''"))
    Dim res As Object = DBMSSql.ExecuteScalar(sqlQuery, _DBConn)

    If res IsNot Nothing Then
      Result = res.ToString
    End If

    Return Result

  End Function

  ''' <summary>
  ''' Article ID for a code. It returns -1 for Nothing or an empty string, or when no row is found.
  ''' A whitespace-only code is still queried.
  ''' </summary>
  Public Function GetItemIDArt(ByVal Codice As String) As Int32

    Dim Result As Int32 = -1

    If String.IsNullOrEmpty(Codice) Then Return Result

    Dim DBMSSql As New TPCommonDB.MSSqlServer
    Dim sqlQuery As String = String.Format("SELECT TOP 1 IDArt FROM Articolo_CodiciCassa WHERE Codice = '{0}'", Codice.Replace("'", "''"))
    Dim res As Object = DBMSSql.ExecuteScalar(sqlQuery, _DBConn)

    If res IsNot Nothing Then
      Result = CType(res, Int32)
    End If

    Return Result

  End Function

  ''' <summary>
  ''' Same as the overload above, but keyed on the till-code ID. It returns -1 when no row is found.
  ''' </summary>
  Public Function GetItemIDArt(ByVal IDArtCodCassa As Int32) As Int32

    Dim Result As Int32 = -1

    Dim DBMSSql As New TPCommonDB.MSSqlServer
    Dim sqlQuery As String = String.Format("SELECT TOP 1 IDArt FROM Articolo_CodiciCassa WHERE IDArtCodCassa = {0}", IDArtCodCassa)
    Dim res As Object = DBMSSql.ExecuteScalar(sqlQuery, _DBConn)

    If res IsNot Nothing Then
      Result = CType(res, Int32)
    End If

    Return Result

  End Function

  ''' <summary>
  ''' Validates a record by kind and returns the first rule broken, or OK. A blank code always
  ''' fails. SCONOSCIUTO and ALFANUM codes pass with any non-blank text. Every other kind,
  ''' PREMIO_FIDELITY included, must first pass IsNumeric. EAN_BILANCIA_QTA shares the EAN_BILANCIA
  ''' rules. Item is ByRef but never changed.
  ''' </summary>
  Public Function CheckItem(ByRef Item As ArticoloCodiceCassa) As CheckItemResult

    If String.IsNullOrWhiteSpace(Item.Codice) Then Return CheckItemResult.CodiceObbligatorio

    If Not Item.CodTipo = Tipo.SCONOSCIUTO Then

      If Not Item.CodTipo = Tipo.ALFANUM Then

        If Not IsNumeric(Item.Codice) Then Return CheckItemResult.CodiceNonNumerico

        Select Case Item.CodTipo

          Case Tipo.EAN_UPC


            ' The accepted lengths are 8, 12 and 13, the same set GetTipoArtCodiceCassa maps to
            ' EAN_UPC.
            If Array.IndexOf({13, 12, 8}, Item.Codice.Length).Equals(-1) Then Return CheckItemResult.EAN_UPC_LunghezzaCodiceErrata

            ' The check digit is computed over every character but the last, and the code must end
            ' with the returned digit. For a 13-digit code, for example, the first 12 digits go to
            ' ComputeEANCheckDigit.
            Dim CheckDigit As String = TPCommon.BarCode.ComputeEANCheckDigit(Item.Codice.Substring(0, Item.Codice.Length - 1))

            If Not Item.Codice.EndsWith(CheckDigit) Then Return CheckItemResult.EAN_UPC_CheckDigitErrato

          Case Tipo.EAN_CARTONE

            ' Cartons have their own 14-digit length and their own check-digit helper, but they
            ' report through the EAN_UPC result values.
            If Item.Codice.Length <> 14 Then Return CheckItemResult.EAN_UPC_LunghezzaCodiceErrata

            Dim CheckDigit As String = TPCommon.BarCode.ComputeEANCartoneCheckDigit(Item.Codice.Substring(0, Item.Codice.Length - 1))

            If Not Item.Codice.EndsWith(CheckDigit) Then Return CheckItemResult.EAN_UPC_CheckDigitErrato

          Case Tipo.EAN_BILANCIA, Tipo.EAN_BILANCIA_QTA

            ' The leading-2 test runs before the length test, so a 9-digit code starting with 1
            ' reports the initial digit rather than the length.
            If Not Item.Codice.StartsWith("2") Then Return CheckItemResult.EAN_BILANCIA_CifraInizialeErrata

            If Not Item.Codice.Length.Equals(6) AndAlso Not Item.Codice.Length.Equals(7) Then Return CheckItemResult.EAN_BILANCIA_LunghezzaCodiceErrata

          Case Tipo.PLU_BREVE

            ' Only an upper bound applies, so any numeric code of 1 to 6 characters passes.
            If Item.Codice.Length > 6 Then Return CheckItemResult.PLU_BREVE_LunghezzaCodiceErrata

          Case Tipo.PREMIO_FIDELITY

            ' Fidelity prizes need a nonzero point cost and both fidelity IDs set. -1 is the
            ' SetDefault value, so a record whose fidelity fields were never filled fails here.
            If Item.CostoPunti.Equals(0) Then Return CheckItemResult.CostoPuntiErrato

            If Item.IDRaccoltaFid.Equals(-1) Then Return CheckItemResult.RaccoltaFidelityErrata

            If Item.IDCategoriaTessFid.Equals(-1) Then Return CheckItemResult.CategoriaFidelityErrata

        End Select

      End If


    End If

    Return CheckItemResult.OK

  End Function

  ''' <summary>
  ''' Calls uspResetCodStatoArticoloCodiceCassa with only the code ID. No timestamp is sent and none
  ''' is read back, so an item held in memory keeps its old TimeStamp and CodStato afterwards.
  ''' </summary>
  Public Sub ResetCodStato(ByVal IDArtCodCassa As Int32)

    Dim StoreProc As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspResetCodStatoArticoloCodiceCassa", Nothing, Nothing)

    StoreProc.ParametersName = {"@IDArtCodCassa"}
    StoreProc.ParametersValue = {IDArtCodCassa}

    Dim DBParams As New TPCommonDB.MSSqlServer()

    DBParams.ExecStoredProcedure(StoreProc, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.None, 360)

  End Sub

  ''' <summary>
  ''' Creates and inserts a new EAN_UPC code for the article, one past the highest existing EAN_UPC
  ''' code with the same prefix and length. Prefisso must be non-blank and numeric, and Lunghezza
  ''' must be 8 or 13. Otherwise ArgumentException is thrown before any query runs.
  ''' </summary>
  Public Sub AutoGenEAN(IDArt As Int32, ByVal Prefisso As String, ByVal Lunghezza As Byte)

    If String.IsNullOrWhiteSpace(Prefisso) OrElse Not IsNumeric(Prefisso) Then
      Throw New ArgumentException("Parametro non valorizzato correttamente.", "Prefisso")
    End If

    If Not Lunghezza.Equals(CByte(8)) AndAlso Not Lunghezza.Equals(CByte(13)) Then
      Throw New ArgumentException("La lunghezza del codice deve essere 8 o 13", "Lunghezza")
    End If

    ' MAX compares text, but the LEN condition limits candidates to codes of one length. For
    ' digit-only codes of equal length, the highest text is also the highest number.
    Dim SQLQuery As String = "SELECT MAX(Codice) FROM {0} WHERE Codice LIKE '{1}%' AND LEN(Codice) = {2} AND CodTipo = {3}"

    SQLQuery = String.Format(SQLQuery, TableName, Prefisso, Lunghezza, Tipo.EAN_UPC.ToString("D"))

    Dim SQLServer As New TPCommonDB.MSSqlServer
    Dim ValoreEAN As String = String.Empty

    Dim Res As Object = SQLServer.ExecuteScalar(SQLQuery, _DBConn)

    If Res Is Nothing OrElse IsDBNull(Res) Then

      ' With no existing code, the body is the prefix, then zeros, then 1, leaving one place for
      ' the check digit. Prefix 80 at length 13 pads 1 to 13 - 2 - 1 = 10 characters, giving
      ' 800000000001, and the check digit brings it to 13.
      ValoreEAN = Prefisso & "1".PadLeft(Lunghezza - Prefisso.Length - 1, "0"c)

    Else

      ' The stored maximum already ends with its check digit, so that digit is stripped before
      ' incrementing and a fresh one is appended below. For example, 8000000000017 becomes
      ' 800000000002 plus its newly computed digit.
      ValoreEAN = Res.ToString

      'Rimuovo l'ultimo carattere dell'EAN che è il check digit
      ValoreEAN = ValoreEAN.Remove(ValoreEAN.Length - 1, 1)

      'Incremento l'EAN
      ValoreEAN = (Long.Parse(ValoreEAN) + 1).ToString

    End If

    'Calcolo il check digit
    ValoreEAN &= TPCommon.BarCode.ComputeEANCheckDigit(ValoreEAN)

    ' The new record keeps its SetDefault values apart from article, code, kind and status.
    ' AddItem fills in the ID and timestamp of CodArt, but the method returns nothing, so callers
    ' must look the code up if they need it.
    Dim CodArt As New ArticoloCodiceCassa
    CodArt.SetDefault()

    CodArt.IDArt = IDArt
    CodArt.Codice = ValoreEAN
    CodArt.CodTipo = Tipo.EAN_UPC
    CodArt.CodStato = Stato.Nuovo

    AddItem(CodArt)


  End Sub

  ''' <summary>
  ''' Generation happens entirely inside uspGeneraCodicePLUBreve. Nothing is read back here, neither
  ''' the ID nor the code.
  ''' </summary>
  Public Sub AutoGenPLUBreve(IDArt As Int32)

    Dim StoredProcArt As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspGeneraCodicePLUBreve", Nothing, Nothing)

    StoredProcArt.ParametersName = {"@IDArt"}
    StoredProcArt.ParametersValue = {IDArt}

    Dim DBmSQLServer As New TPCommonDB.MSSqlServer

    DBmSQLServer.ExecStoredProcedure(StoredProcArt, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.None, 360)

  End Sub

  ''' <summary>
  ''' Returns the article's most recently inserted code among the listed kinds, ordered by
  ''' DataInserimento, or -1 when there is none. SCONOSCIUTO, PLU_BREVE and PREMIO_FIDELITY codes
  ''' are never returned.
  ''' </summary>
  Public Function GetLastItemID(ByVal IDArt As Int32) As Int32

    Dim Result As Int32 = -1

    ' Each kind is converted to its numeric text, and the list is joined into the IN clause as
    ' 1,3,6,5,4.
    Dim CodTipo() As String = {Tipo.EAN_UPC.ToString("D"),
                               Tipo.EAN_BILANCIA.ToString("D"),
                               Tipo.EAN_BILANCIA_QTA.ToString("D"),
                               Tipo.EAN_CARTONE.ToString("D"),
                               Tipo.ALFANUM.ToString("D")}

    Dim SQLQuery As String = String.Format("SELECT TOP 1 IDArtCodCassa FROM Articolo_CodiciCassa WHERE IDArt = {0} AND CodTipo IN ({1}) ORDER BY DataInserimento DESC", IDArt, String.Join(",", CodTipo))

    Dim DBmSQLServer As New TPCommonDB.MSSqlServer
    Dim Res As Object = DBmSQLServer.ExecuteScalar(SQLQuery, _DBConn)

    If Res IsNot Nothing AndAlso Not IsDBNull(Res) Then

      Result = CType(Res, Int32)

    End If

    Return Result

  End Function

#End Region

#Region "Metodi DataTable"

  ''' <summary>
  ''' Copies a record into a grid row and fills the two description columns from lookup tables. Kind
  ''' and status are written as numeric text, e.g. EAN_UPC as "1". Both lookup tables must hold a
  ''' row whose Codice equals each kind, and each status other than Nessuno, that appears here,
  ''' because the first match is taken at index 0. DescrArt, NumEtichetteStampare, DataUltimaVendita
  ''' and TimeStamp are not copied.
  ''' </summary>
  Public Sub Item2DataRow(ByVal Item As ArticoloCodiceCassa,
                          ByRef ItemRow As DataRow,
                          ByRef TipiCodiceCassa As DataTable,
                          ByRef StatoCodiciCassa As DataTable)

    ItemRow(TableField_ID) = Item.ID
    ItemRow(TableField_IDArt) = Item.IDArt
    ItemRow(TableField_Codice) = Item.Codice
    ItemRow(TableField_CodTipo) = Item.CodTipo.ToString("D")
    ItemRow(TableField_CodStato) = Item.CodStato.ToString("D")
    ItemRow(TableField_Descrizione) = Item.Descrizione
    ItemRow(TableField_NumPezzi) = Item.NumPezzi
    ItemRow(TableField_Prezzo) = Item.Prezzo
    ItemRow(TableField_ScontoVal) = Item.ScontoVal
    ItemRow(TableField_ScontoPerc) = Item.ScontoPerc
    ItemRow(TableField_IDLayoutEtichettaStandard) = Item.IDLayoutEtichettaStandard
    ItemRow(TableField_IDLayoutEtichettaOfferta) = Item.IDLayoutEtichettaOfferta
    ItemRow(TableField_NumEtichetteStandard) = Item.NumEtichetteStandard
    ItemRow(TableField_NumEtichetteOfferta) = Item.NumEtichetteOfferta
    ItemRow(TableField_IDRaccoltaFid) = Item.IDRaccoltaFid
    ItemRow(TableField_IDCategoriaTessFid) = Item.IDCategoriaTessFid
    ItemRow(TableField_CostoPunti) = Item.CostoPunti
    ItemRow(TableField_FLEtichettaScaffale) = Item.EtichettaScaffale
    ItemRow(TableField_FLEtichettaProdotto) = Item.EtichettaProdotto

    Dim Filter As String
    ' The filter reads, for example, Codice = 1. It is a DataTable.Select expression on the lookup
    ' table's own Codice column, not on the till code.
    Filter = String.Concat(TableField_Codice, " = ", Item.CodTipo.ToString("D"))
    ItemRow(TableField_DescrTipo) = TipiCodiceCassa.Select(Filter)(0).Item(TableField_Descrizione).ToString

    ' Nessuno gets an empty description without any lookup, so the status table needs no row for
    ' it.
    If Item.CodStato = Stato.Nessuno Then
      ItemRow(TableField_DescrStato) = String.Empty
    Else
      Filter = String.Concat(TableField_Codice, " = ", Item.CodStato.ToString("D"))
      ItemRow(TableField_DescrStato) = StatoCodiciCassa.Select(Filter)(0).Item(TableField_Descrizione).ToString
    End If

  End Sub

  ''' <summary>
  ''' Builds a record from a grid row, the reverse of Item2DataRow plus DescrArt. Columns are cast
  ''' directly, so DataUltimaVendita is the only one allowed to be DBNull. NumEtichetteStampare
  ''' keeps its SetDefault value, and TimeStamp stays Nothing.
  ''' </summary>
  Public Function DataRow2Item(ByVal ItemRow As DataRow) As ArticoloCodiceCassa

    Dim Result As ArticoloCodiceCassa = Nothing

    Result.SetDefault()

    Result.ID = CType(ItemRow(TableField_ID), Int32)
    Result.IDArt = CType(ItemRow(TableField_IDArt), Int32)
    Result.Codice = ItemRow(TableField_Codice).ToString
    Result.CodTipo = CType(ItemRow(TableField_CodTipo), Tipo)
    Result.CodStato = CType(ItemRow(TableField_CodStato), Stato)
    Result.Descrizione = ItemRow(TableField_Descrizione).ToString

    Result.DescrArt = ItemRow(TableField_DescrArt).ToString

    Result.NumPezzi = CType(ItemRow(TableField_NumPezzi), Int16)
    Result.Prezzo = CType(ItemRow(TableField_Prezzo), Decimal)
    Result.ScontoVal = CType(ItemRow(TableField_ScontoVal), Decimal)
    Result.ScontoPerc = CType(ItemRow(TableField_ScontoPerc), Decimal)
    Result.IDLayoutEtichettaStandard = CType(ItemRow(TableField_IDLayoutEtichettaStandard), Int32)
    Result.IDLayoutEtichettaOfferta = CType(ItemRow(TableField_IDLayoutEtichettaOfferta), Int32)
    Result.NumEtichetteStandard = CType(ItemRow(TableField_NumEtichetteStandard), Byte)
    Result.NumEtichetteOfferta = CType(ItemRow(TableField_NumEtichetteOfferta), Byte)

    Result.IDRaccoltaFid = CType(ItemRow(TableField_IDRaccoltaFid), Int32)
    Result.IDCategoriaTessFid = CType(ItemRow(TableField_IDCategoriaTessFid), Int32)
    Result.CostoPunti = CType(ItemRow(TableField_CostoPunti), Int32)

    Result.EtichettaScaffale = CType(ItemRow(TableField_FLEtichettaScaffale), Boolean)
    Result.EtichettaProdotto = CType(ItemRow(TableField_FLEtichettaProdotto), Boolean)

    ' A missing date maps to the SetDefault date, so the result matches a fresh record.
    If IsDBNull(ItemRow(TableField_DataUltimaVendita)) Then
      Result.DataUltimaVendita = New Date(1900, 1, 1)
    Else
      Result.DataUltimaVendita = CType(ItemRow(TableField_DataUltimaVendita), Date)
    End If


    Return Result

  End Function

#End Region

#Region "New - Dispose"

  ''' <summary>
  ''' Opens the connection at once with the given parameters, in the same way InitDBConn does.
  ''' </summary>
  Public Sub New(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)

    Dim DBMSSql As New TPCommonDB.MSSqlServer

    _DBConn = DBMSSql.OpenDBConn(DBParams, 400, 120)

  End Sub

  ''' <summary>
  ''' Leaves the instance without a connection, so InitDBConn must be called before any query.
  ''' </summary>
  Public Sub New()

    _DBConn = Nothing

  End Sub

#Region " IDisposable Support "
  ''' <summary>
  ''' Set by the first Dispose, so later calls do nothing.
  ''' </summary>
  Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then

        ' The connection is closed, released and cleared only when disposing is True. A call with
        ' False just marks the instance as disposed.
        If _DBConn IsNot Nothing Then
          _DBConn.Close()
          _DBConn.Dispose()
          _DBConn = Nothing
        End If

      End If

    End If
    Me.disposedValue = True
  End Sub

  'Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
  Public Sub Dispose() Implements IDisposable.Dispose

    Dispose(True)
    GC.SuppressFinalize(Me)

  End Sub
#End Region


#End Region

End Class
