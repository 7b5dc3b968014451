' Reads and writes offer detail rows through one SqlConnection held by the class. The connection
' is opened by the parameterised constructor or by InitDBConn, and Dispose releases it. Single
' rows travel as the OffertaDettaglio structure: GetItem and DataRow2Item fill it from the view or
' from a DataRow, Item2DataRow copies it back into a DataRow, and AddItem, UpdItem and DelItem
' pass it to stored procedures. Inserts write the new ID and timestamp back into the caller's
' structure, and updates and deletes send the stored timestamp to the procedure, so the structure
' passed to them needs the timestamp from its latest load or save. The list, ID and count queries
' build SQL text by appending the caller's filter and sort clauses.
Imports ZenraVia
Imports System.Data.SqlClient
Imports TPCommonDB
Imports TPCommonDB.MSSqlServer
Imports TPCommon

Public Class OfferteDettaglio
    Implements IDisposable

    ''' <summary>
    ''' Every database method in the class runs on this connection. It stays Nothing after the
    ''' parameterless constructor until InitDBConn is called, so any query before then has no
    ''' connection to run on.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    ''' <summary>
    ''' AddItem, UpdItem and DelItem work on the table through stored procedures. GetItemIDs and
    ''' Count query the table directly, so their filters must name table columns.
    ''' </summary>
    Public Const TableName As String = "OffertaDettaglio"
    ''' <summary>
    ''' GetItem, ItemList and ItemListVariazioniOfferte read from the view. GetItem also reads
    ''' Codice and Descrizione, so the view must expose those columns alongside the table's.
    ''' </summary>
    Public Const ViewName As String = "viewOffertaDettaglio"
    Public Const TableField_ID As String = "IDOffertaDettaglio"
    Public Const TableField_IDOffertaTestata As String = "IDOffertaTestata"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_CodStato As String = "CodStato"
    Public Const TableField_CodTipoEntitaAnag As String = "CodTipoEntitaAnag"
    Public Const TableField_IDEntitaAnag As String = "IDEntitaAnag"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_DataInizio As String = "DataInizio"
    Public Const TableField_DataFine As String = "DataFine"
    Public Const TableField_PrezzoVend As String = "PrezzoVend"
    Public Const TableField_CodTipoValAtt As String = "CodTipoValAtt"
    Public Const TableField_ValAtt As String = "ValAtt"
    Public Const TableField_ValAttStep As String = "ValAttStep"
    Public Const TableField_ValRicompensa As String = "ValRicompensa"
    Public Const TableField_SogliaSubtotale = "SogliaSubtotale"
    Public Const TableField_SogliaAtt = "SogliaAtt"
    Public Const TableField_CodOffertaCassa As String = "CodOffertaCassa"
    Public Const TableField_CodiceMIX As String = "CodiceMIX"
    Public Const TableField_ValAtt2 As String = "ValAtt2"
    Public Const TableField_ValRicompensa2 As String = "ValRicompensa2"
    Public Const TableField_ValAtt3 As String = "ValAtt3"
    Public Const TableField_ValRicompensa3 As String = "ValRicompensa3"
    Public Const TableField_ValAtt4 As String = "ValAtt4"
    Public Const TableField_ValRicompensa4 As String = "ValRicompensa4"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_IDArtCodCassa As String = "IDArtCodCassa"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_IDGruppoArt As String = "IDGruppoArt"
    Public Const TableField_IDRepartoCassa As String = "IDRepartoCassa"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_CodArtForn As String = "CodArtForn"
    Public Const TableField_CodiceCassa As String = "CodiceCassa"
    Public Const TableField_DescrTipo As String = "DescrTipo"
    Public Const TableField_DescrStato As String = "DescrStato"
    Public Const TableField_DescrEntitaAnag As String = "DescrEntitaAnag"
    Public Const TableField_DescrTipoValAtt As String = "DescrTipoValAtt"

    ''' <summary>
    ''' Column captions. Captions built with ControlChars.NewLine split a header over two lines, for
    ''' example "Valore" and "Attivazione".
    ''' </summary>
    Public Const CaptionField_DataInizio As String = "Inizio"
    Public Const CaptionField_DataFine As String = "Fine"
    Public Const CaptionField_PrezzoVend As String = "Prezzo" + ControlChars.NewLine + "Vend. Off."
    Public Const CaptionField_ValAtt As String = "Valore" + ControlChars.NewLine + "Attivazione"
    Public Const CaptionField_ValAttStep As String = "Valore" + ControlChars.NewLine + "Ripetizione"
    Public Const CaptionField_ValRicompensa As String = "Valore" + ControlChars.NewLine + "Ricompensa"
    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_CodArtForn As String = "Codice" + ControlChars.NewLine + "Art. Forn."
    Public Const CaptionField_CodiceCassa As String = "Codice Cassa"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_DescrTipo As String = "Tipo"
    Public Const CaptionField_CodiceMix As String = "Mix"
    Public Const CaptionField_DescrStato As String = "Stato"
    Public Const CaptionField_DescrEntitaAnag As String = "Entità" + ControlChars.NewLine + "Anagrafica"
    Public Const CaptionField_DescrTipoVallAtt As String = "Tipo" + ControlChars.NewLine + "Attivazione"
    Public Const CaptionField_SogliaSubtotale As String = "Soglia" + ControlChars.NewLine + "Subtotale"
    Public Const CaptionField_SogliaAttivazione As String = "Soglia" + ControlChars.NewLine + "Attivazione"

    ''' <summary>
    ''' The in-memory form of one detail row. Because it is a value type, methods that must change
    ''' the caller's copy (AddItem, UpdItem) take it ByRef.
    ''' </summary>
    Public Structure OffertaDettaglio
        Dim ID As Long
        Dim IDOffertaTestata As Long
        Dim CodTipo As Tipo
        Dim CodStato As CodStato
        Dim CodTipoEntitaAnag As CodTipoEntitaAnag
        Dim IDEntitaAnag As Integer
        Dim DataInizio As Date
        Dim DataFine As Date
        Dim PrezzoVend As Decimal
        Dim CodTipoValAtt As CodTipoValoreAttivazione
        Dim ValAtt As Decimal
        Dim ValAttStep As Decimal
        Dim SogliaAtt As Decimal
        Dim SogliaSubtotale As Decimal
        Dim ValRicompensa As Decimal
        Dim CodOffertaCasse As Short
        Dim CodiceMIX As Integer
        Dim ValAtt2 As Decimal
        Dim ValRicompensa2 As Decimal
        Dim ValAtt3 As Decimal
        Dim ValRicompensa3 As Decimal
        Dim ValAtt4 As Decimal
        Dim ValRicompensa4 As Decimal
        Dim Nota As String
        Dim TimeStamp As Object
        Dim Codice As String
        Dim Descrizione As String

        ''' <summary>
        ''' The -1 values in ID, IDOffertaTestata, IDEntitaAnag and CodOffertaCasse mark fields not
        ''' yet set. CheckItem treats IDEntitaAnag = -1 as missing. SogliaAtt and SogliaSubtotale
        ''' are not set here, so they keep the structure's prior value, which is 0 right after the
        ''' Nothing assignment that GetItem and DataRow2Item make before calling this.
        ''' </summary>
        Public Sub SetDefault()
            Me.ID = -1
            Me.IDOffertaTestata = -1
            Me.CodTipo = OfferteDettaglio.Tipo.TaglioPrezzo
            Me.CodStato = OfferteDettaglio.CodStato.Nuovo
            Me.CodTipoEntitaAnag = OfferteDettaglio.CodTipoEntitaAnag.Articolo
            Me.IDEntitaAnag = -1
            Me.DataInizio = #1/1/1900#
            Me.DataFine = #1/1/1900#
            Me.PrezzoVend = 0
            Me.CodTipoValAtt = OfferteDettaglio.CodTipoValoreAttivazione.QuantitaArticolo
            Me.ValAtt = 1
            Me.ValAttStep = 1
            Me.ValRicompensa = 0
            Me.CodOffertaCasse = -1
            Me.CodiceMIX = 0
            Me.Nota = String.Empty
            Me.TimeStamp = Nothing
            Me.ValAtt2 = 0
            Me.ValRicompensa2 = 0
            Me.ValAtt3 = 0
            Me.ValRicompensa3 = 0
            Me.ValAtt4 = 0
            Me.ValRicompensa4 = 0
            Me.Codice = String.Empty
            Me.Descrizione = String.Empty
        End Sub
    End Structure

    ''' <summary>
    ''' Stored and logged as the numeric value via ToString("D"); for example, MixMatch is sent as
    ''' "4". Nessuno = -1 is not a row type but a filter value, as its comment says.
    ''' </summary>
    Public Enum Tipo As Short
        Nessuno = -1                        'TUTTI I TIPI DI OFFERTA (FILTRO X I REPORT)
        TaglioPrezzo = 1                    'Clienti finali
        ScontoValore = 2                    'Clienti finali
        ScontoPercentuale = 3               'Clienti finali
        MixMatch = 4                        'Clienti finali
        ErogazioneBollini = 5               'Clienti finali
        ScontoValoreSubTotale = 6           'Clienti finali
        ScontoPercentualeSubTotale = 7      'Clienti finali
        ErogazioneBolliniSubTotale = 8      'Clienti finali
        Coupon = 9                          'Clienti finali
        ScontoPercentualeSetArticoli = 10   'Clienti finali
        ScontoValoreSetArticoli = 11        'Clienti finali

        Supplemeto = 90                     'Vers. 1.6.x
    End Enum

    Public Enum CodTipoValoreAttivazione As Integer
        QuantitaArticolo = 1
        ValoreArticolo = 2
        QuantitaSubTotale = 3
        ValoreSubTotale = 4
    End Enum

    Public Enum CodTipoEntitaAnag As Byte
        Nessuno = 0
        CodiceCassa = 1
        Articolo = 2
        GruppoArticoli = 3
        RepartoCassa = 4
    End Enum

    Public Enum CodStato As Integer
        Nessuno = 0
        Variato = 1
        DaCancellare = 2
        Cancellato = 3
        Nuovo = 4
        VarNonApplicata = 98
        VarApplicata = 99
    End Enum

    ''' <summary>
    ''' The results CheckItem returns, in the order it tests them.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK = 0
        ValRicompensaZero = 1
        IDEntitaAnagObbligatorio = 2
        EntitaGiaPresenteOfferta = 3
    End Enum

    ''' <summary>
    ''' Opens the shared connection with the same arguments as the parameterised constructor. Call
    ''' it after New() and before any query.
    ''' </summary>
    Public Sub InitDBConn(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)
        Dim MSSql As New MSSqlServer
        _DBConn = MSSql.OpenDBConn(DBParams, 400, 120)
    End Sub

    ''' <summary>
    ''' Finds a detail row by its header ID, entity kind and entity ID. The enum goes into the SQL
    ''' as its number; for example, GruppoArticoli becomes 3. It returns -1 when the lookup yields
    ''' Nothing. When several rows match, the first value the scalar query returns is used.
    ''' </summary>
    Public Function GetItemID(ByVal IDOffertaTestata As Long, ByVal CodTipoEntitaAnag As CodTipoEntitaAnag, ByVal IDEntitaAnag As Integer) As Long
        GetItemID = -1

        Dim SQLQuery As String = String.Format("SELECT IDOffertaDettaglio FROM {0} WHERE IDOffertaTestata = {1} AND CodTipoEntitaAnag = {2} AND IDEntitaAnag = {3}", TableName, IDOffertaTestata, CodTipoEntitaAnag.ToString("D"), IDEntitaAnag)
        Dim MSSql As New MSSqlServer
        Dim ID As Object = MSSql.ExecuteScalar(SQLQuery, _DBConn)
        If ID IsNot Nothing Then GetItemID = CLng(ID)
    End Function

    ''' <summary>
    ''' Returns a structure filled from the view row with that ID. When no row is found, the
    ''' structure keeps the SetDefault values, so a caller can test ID = -1.
    ''' </summary>
    Public Function GetItem(ByVal IDOffertaDettaglio As Long) As OffertaDettaglio
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDOffertaDettaglio = {1}", ViewName, IDOffertaDettaglio)
        Dim MSSql As New MSSqlServer()
        Dim DRItem As SqlClient.SqlDataReader = MSSql.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)
        ' Assigning Nothing zeroes every field first, so fields SetDefault leaves alone start at 0
        ' rather than at leftover values.
        GetItem = Nothing
        GetItem.SetDefault()
        If DRItem.Read Then
            ' These direct assignments convert from Object implicitly, so each of these columns
            ' must be non-null. A DBNull here cannot convert to a number or date.
            GetItem.ID = DRItem.Item(TableField_ID)
            GetItem.IDOffertaTestata = DRItem.Item(TableField_IDOffertaTestata)
            GetItem.CodTipo = DRItem.Item(TableField_CodTipo)
            GetItem.CodStato = DRItem.Item(TableField_CodStato)
            GetItem.CodTipoEntitaAnag = DRItem.Item(TableField_CodTipoEntitaAnag)
            GetItem.IDEntitaAnag = DRItem.Item(TableField_IDEntitaAnag)
            GetItem.DataInizio = DRItem.Item(TableField_DataInizio)
            GetItem.DataFine = DRItem.Item(TableField_DataFine)
            GetItem.PrezzoVend = DRItem.Item(TableField_PrezzoVend)
            GetItem.CodTipoValAtt = DRItem.Item(TableField_CodTipoValAtt)
            GetItem.ValAtt = DRItem.Item(TableField_ValAtt)
            GetItem.ValAttStep = DRItem.Item(TableField_ValAttStep)
            GetItem.SogliaAtt = DRItem.Item(TableField_SogliaAtt)
            GetItem.SogliaSubtotale = DRItem.Item(TableField_SogliaSubtotale)
            GetItem.ValRicompensa = DRItem.Item(TableField_ValRicompensa)
            GetItem.CodOffertaCasse = DRItem.Item(TableField_CodOffertaCassa)
            GetItem.CodiceMIX = DRItem.Item(TableField_CodiceMIX)
            GetItem.ValAtt2 = DRItem.Item(TableField_ValAtt2)
            GetItem.ValRicompensa2 = DRItem.Item(TableField_ValRicompensa2)
            GetItem.ValAtt3 = DRItem.Item(TableField_ValAtt3)
            GetItem.ValRicompensa3 = DRItem.Item(TableField_ValRicompensa3)
            GetItem.ValAtt4 = DRItem.Item(TableField_ValAtt4)
            GetItem.ValRicompensa4 = DRItem.Item(TableField_ValRicompensa4)
            ' ToString turns a DBNull into an empty string, so Nota, Codice and Descrizione
            ' tolerate nulls. Only Nota is trimmed here, while DataRow2Item trims all three.
            GetItem.Nota = DRItem.Item(TableField_Nota).ToString.Trim
            GetItem.TimeStamp = DRItem.Item(TableField_TimeStampCol)
            GetItem.Codice = DRItem.Item(TableField_Codice).ToString
            GetItem.Descrizione = DRItem.Item(TableField_Descrizione).ToString
        End If
        DRItem.Close()
    End Function

    Public Sub AddItem(ByRef Item As OffertaDettaglio)
        ' The log line shows the header ID, the type number, the entity-kind number and the entity
        ' ID; {1:D} and {2:D} print the enums as integers.
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.LogInfo, TPCommon.Log.LoggerType.LogToDB, String.Format("Insert Offerta Dettaglio: '{0} - {1:D} - {2:D} - {3}'", Item.IDOffertaTestata, Item.CodTipo, Item.CodTipoEntitaAnag, Item.IDEntitaAnag), Nothing, Nothing)
        ' The two names after the procedure name correspond to the values read back afterwards
        ' through TimeStampFieldValue and IDFieldValue.
        Dim SPProp As New StoredProcedureProperty("uspInsOffertaDettaglio", "@TimeStampCol", "@IDOffertaDettaglio")
        ' Names and values are matched by position, 25 each. A parameter added to one array must
        ' go to the same index in the other.
        SPProp.ParametersName = {"@IDOffertaTestata", "@CodTipo", "@CodStato", "@CodTipoEntitaAnag", "@IDEntitaAnag", "@Descrizione", "@DataInizio",
                                 "@DataFine", "@PrezzoVend", "@CodTipoValAtt", "@ValAtt", "@ValAttStep", "@SogliaAtt", "@SogliaSubtotale", "@ValRicompensa",
                                 "@CodiceMIX", "@ValAtt2", "@ValRicompensa2", "@ValAtt3", "@ValRicompensa3", "@ValAtt4", "@ValRicompensa4", "@Nota",
                                 "@TimeStampCol", "@IDOffertaDettaglio"}
        ' CodOffertaCasse is not among these values, so this call does not write it. The final
        ' Nothing and -1 are placeholders for the timestamp and ID that come back.
        SPProp.ParametersValue = {Item.IDOffertaTestata, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.CodTipoEntitaAnag.ToString("D"), Item.IDEntitaAnag, Item.Descrizione, Item.DataInizio,
                                  Item.DataFine, Item.PrezzoVend, Item.CodTipoValAtt.ToString("D"), Item.ValAtt, Item.ValAttStep, Item.SogliaAtt, Item.SogliaSubtotale, Item.ValRicompensa,
                                  Item.CodiceMIX, Item.ValAtt2, Item.ValRicompensa2, Item.ValAtt3, Item.ValRicompensa3, Item.ValAtt4, Item.ValRicompensa4, Item.Nota,
                                  Nothing, -1}
        Dim MSSql As New MSSqlServer()
        MSSql.ExecStoredProcedure(SPProp, _DBConn, ReturnValueType.None, 360)
        ' CInt limits the returned ID to the Integer range before it is widened into the Long
        ' field. Because Item is ByRef, the caller's structure receives the ID and timestamp.
        Item.ID = CInt(SPProp.IDFieldValue)
        Item.TimeStamp = SPProp.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As OffertaDettaglio)
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.LogInfo, TPCommon.Log.LoggerType.LogToDB, String.Format("Update Offerta Dettaglio: '{0} - {1:D} - {2:D} - {3}'", Item.IDOffertaTestata, Item.CodTipo, Item.CodTipoEntitaAnag, Item.IDEntitaAnag), Nothing, Nothing)
        ' Only the timestamp comes back from this procedure; the ID is already known and is sent
        ' as the first parameter.
        Dim SPProp As New StoredProcedureProperty("uspUpdOffertaDettaglio", "@TimeStampCol", Nothing)
        SPProp.ParametersName = {"@IDOffertaDettaglio", "@IDOffertaTestata", "@CodTipo", "@CodStato", "@CodTipoEntitaAnag", "@IDEntitaAnag", "@Descrizione", "@DataInizio",
                                 "@DataFine", "@PrezzoVend", "@CodTipoValAtt", "@ValAtt", "@ValAttStep", "@SogliaAtt", "@SogliaSubtotale", "@ValRicompensa",
                                 "@CodiceMIX", "@ValAtt2", "@ValRicompensa2", "@ValAtt3", "@ValRicompensa3", "@ValAtt4", "@ValRicompensa4", "@Nota", "@OriginalTimeStampCol",
                                 "@TimeStampCol"}
        ' Item.TimeStamp is sent as @OriginalTimeStampCol, so it must be the value from the last
        ' load or save of this row. The closing Nothing fills the @TimeStampCol slot that is read
        ' back.
        SPProp.ParametersValue = {Item.ID, Item.IDOffertaTestata, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.CodTipoEntitaAnag.ToString("D"), Item.IDEntitaAnag, Item.Descrizione, Item.DataInizio,
                                  Item.DataFine, Item.PrezzoVend, Item.CodTipoValAtt.ToString("D"), Item.ValAtt, Item.ValAttStep, Item.SogliaAtt, Item.SogliaSubtotale, Item.ValRicompensa,
                                  Item.CodiceMIX, Item.ValAtt2, Item.ValRicompensa2, Item.ValAtt3, Item.ValRicompensa3, Item.ValAtt4, Item.ValRicompensa4, Item.Nota, Item.TimeStamp,
                                  Nothing}
        Dim MSSql As New MSSqlServer()
        MSSql.ExecStoredProcedure(SPProp, _DBConn, ReturnValueType.None, 360)
        ' Storing the new timestamp lets a following UpdItem or DelItem send a current original
        ' value without reloading the row.
        Item.TimeStamp = SPProp.TimeStampFieldValue
    End Sub

    Public Sub DelItem(ByRef Item As OffertaDettaglio)
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.LogInfo, TPCommon.Log.LoggerType.LogToDB, String.Format("Delete Offerta Dettaglio: '{0} - {1:D} - {2:D} - {3}'", Item.IDOffertaTestata, Item.CodTipo, Item.CodTipoEntitaAnag, Item.IDEntitaAnag), Nothing, Nothing)
        ' Only the ID and the last known timestamp are needed. Nothing is read back, so Item is
        ' left unchanged.
        Dim SPProp As New StoredProcedureProperty("uspDelOffertaDettaglio", Nothing, Nothing)
        SPProp.ParametersName = {"@IDOffertaDettaglio", "@TimeStampCol"}
        SPProp.ParametersValue = {Item.ID, Item.TimeStamp}
        Dim MSSql As New MSSqlServer()
        MSSql.ExecStoredProcedure(SPProp, _DBConn, ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Builds the query against the view. With no fields it selects *; with Fields
    ''' {"Codice","DataInizio"} it becomes "SELECT Codice,DataInizio FROM viewOffertaDettaglio".
    ''' Filter and Sort are appended verbatim after WHERE and ORDER BY, so they must be valid SQL
    ''' against the view.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQLQuery As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQLQuery = String.Format(SQLQuery, "*", ViewName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), ViewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQLQuery &= " ORDER BY " & Sort
        Dim MSSql As New MSSqlServer()
        ' The three column names passed here are the same triple that GetItemID uses to locate a
        ' single row.
        Return MSSql.GetDataTable(SQLQuery, _DBConn, {TableField_IDOffertaTestata, TableField_CodTipoEntitaAnag, TableField_IDEntitaAnag}, 360)
    End Function

    Public Function ItemListVariazioniOfferte() As DataTable
        ' The filter applies to the header's CodStato, not the detail row's, so every detail row
        ' of a matching header is returned whatever its own state.
        Dim SQLQuery As String = "SELECT * FROM viewOffertaDettaglio WHERE IDOffertaTestata IN (SELECT IDOffertaTestata FROM OffertaTestata WHERE CodStato in (1,2,3,4))" 'E' CodStato=Variato, DaCancellare, Cancellato, Nuovo
        Dim MSSql As New MSSqlServer()
        Return MSSql.GetDataTable(SQLQuery, _DBConn, {TableField_IDOffertaTestata, TableField_CodTipoEntitaAnag, TableField_IDEntitaAnag}, 360)
    End Function

    ''' <summary>
    ''' Returns the IDs of the table rows matching Filter, in Sort order. With no rows, the result
    ''' is an empty array, not Nothing.
    ''' </summary>
    Public Function GetItemIDs(Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As Long()
        Dim SQLQuery As String = String.Format("SELECT {0} FROM {1}", TableField_ID, TableName)
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQLQuery &= " ORDER BY " & Sort
        Dim IDs() As Long = {}
        Dim MSSql As New MSSqlServer()
        Dim MyRecordset As SqlClient.SqlDataReader = MSSql.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)
        While MyRecordset.Read
            ' The array grows by one for each row read. It starts empty with upper bound -1, so
            ' the first row resizes it to index 0 and stores the ID there.
            ReDim Preserve IDs(IDs.GetUpperBound(0) + 1)
            IDs(IDs.GetUpperBound(0)) = CLng(MyRecordset.Item(TableField_ID))
        End While
        MyRecordset.Close()
        GetItemIDs = IDs
    End Function

    ''' <summary>
    ''' Runs the reset procedure for one detail row by ID. Unlike the add, update and delete
    ''' methods, it writes no log entry.
    ''' </summary>
    Public Sub ResetCodStato(ByVal IDOffertaDettaglio As Long)
        Dim SPProp As New StoredProcedureProperty("uspResetCodStatoOffertaDettaglio", Nothing, Nothing)
        SPProp.ParametersName = {"@IDOffertaDettaglio"}
        SPProp.ParametersValue = {IDOffertaDettaglio}
        Dim MSSql As New MSSqlServer()
        MSSql.ExecStoredProcedure(SPProp, _DBConn, ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Checks only the fields in memory and does not query the database. The first failing rule
    ''' wins, so an item with ValRicompensa = 0 and IDEntitaAnag = -1 returns ValRicompensaZero.
    ''' </summary>
    Public Function CheckItem(ByRef Item As OffertaDettaglio) As CheckItemResult
        ' Campi "ValRicompensa" e "IDEntitaAnag" obbligatori
        If Item.ValRicompensa = 0 Then
            CheckItem = CheckItemResult.ValRicompensaZero
        ElseIf Item.CodTipo <> Tipo.ErogazioneBolliniSubTotale AndAlso Item.IDEntitaAnag.Equals(-1) Then
            CheckItem = CheckItemResult.IDEntitaAnagObbligatorio
        Else
            CheckItem = CheckItemResult.OK
        End If
    End Function

    ''' <summary>
    ''' Counts rows of the table, not the view, so Filter must use table column names. The scalar
    ''' result is converted with CInt.
    ''' </summary>
    Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
        Dim SQLQuery As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)
        If Not String.IsNullOrWhiteSpace(Filter) Then
            SQLQuery &= " WHERE " & Filter
        End If
        Dim MSSql As New MSSqlServer
        Return CInt(MSSql.ExecuteScalar(SQLQuery, _DBConn))
    End Function

    ''' <summary>
    ''' Writes every field into an existing row whose table has all these columns, including the
    ''' view-only Codice. Enums are stored as numeric strings and rely on the column type to convert
    ''' them.
    ''' </summary>
    Public Sub Item2DataRow(ByVal Item As OffertaDettaglio, ByRef ItemRow As DataRow)
        ItemRow(TableField_ID) = Item.ID
        ItemRow(TableField_Codice) = Item.Codice
        ItemRow(TableField_IDOffertaTestata) = Item.IDOffertaTestata
        ItemRow(TableField_CodTipo) = Item.CodTipo.ToString("D")
        ItemRow(TableField_CodStato) = Item.CodStato.ToString("D")
        ItemRow(TableField_CodTipoEntitaAnag) = Item.CodTipoEntitaAnag.ToString("D")
        ItemRow(TableField_IDEntitaAnag) = Item.IDEntitaAnag
        ItemRow(TableField_Descrizione) = Item.Descrizione
        ItemRow(TableField_DataInizio) = Item.DataInizio
        ItemRow(TableField_DataFine) = Item.DataFine
        ItemRow(TableField_PrezzoVend) = Item.PrezzoVend
        ItemRow(TableField_CodTipoValAtt) = Item.CodTipoValAtt.ToString("D")
        ItemRow(TableField_ValAtt) = Item.ValAtt
        ItemRow(TableField_ValAttStep) = Item.ValAttStep
        ItemRow(TableField_SogliaAtt) = Item.SogliaAtt
        ItemRow(TableField_SogliaSubtotale) = Item.SogliaSubtotale
        ItemRow(TableField_ValRicompensa) = Item.ValRicompensa
        ItemRow(TableField_CodOffertaCassa) = Item.CodOffertaCasse
        ItemRow(TableField_CodiceMIX) = Item.CodiceMIX
        ItemRow(TableField_ValAtt2) = Item.ValAtt2
        ItemRow(TableField_ValRicompensa2) = Item.ValRicompensa2
        ItemRow(TableField_ValAtt3) = Item.ValAtt3
        ItemRow(TableField_ValRicompensa3) = Item.ValRicompensa3
        ItemRow(TableField_ValAtt4) = Item.ValAtt4
        ItemRow(TableField_ValRicompensa4) = Item.ValRicompensa4
        ItemRow(TableField_Nota) = Item.Nota.Trim
        ItemRow(TableField_TimeStampCol) = Item.TimeStamp
    End Sub

    ''' <summary>
    ''' The inverse of Item2DataRow. The row must contain every listed column, and the columns
    ''' assigned directly must not be DBNull. Text columns go through ToString and Trim, so a null
    ''' becomes an empty string.
    ''' </summary>
    Public Function DataRow2Item(ByVal ItemRow As DataRow) As OffertaDettaglio
        DataRow2Item = Nothing
        DataRow2Item.SetDefault()
        DataRow2Item.ID = ItemRow.Item(TableField_ID)
        DataRow2Item.IDOffertaTestata = ItemRow.Item(TableField_IDOffertaTestata)
        DataRow2Item.CodTipo = ItemRow.Item(TableField_CodTipo)
        DataRow2Item.CodStato = ItemRow.Item(TableField_CodStato)
        DataRow2Item.CodTipoEntitaAnag = ItemRow.Item(TableField_CodTipoEntitaAnag)
        DataRow2Item.IDEntitaAnag = ItemRow.Item(TableField_IDEntitaAnag)
        DataRow2Item.DataInizio = ItemRow.Item(TableField_DataInizio)
        DataRow2Item.DataFine = ItemRow.Item(TableField_DataFine)
        DataRow2Item.PrezzoVend = ItemRow.Item(TableField_PrezzoVend)
        DataRow2Item.CodTipoValAtt = ItemRow.Item(TableField_CodTipoValAtt)
        DataRow2Item.ValAtt = ItemRow.Item(TableField_ValAtt)
        DataRow2Item.ValAttStep = ItemRow.Item(TableField_ValAttStep)
        DataRow2Item.SogliaAtt = ItemRow.Item(TableField_SogliaAtt)
        DataRow2Item.SogliaSubtotale = ItemRow.Item(TableField_SogliaSubtotale)
        DataRow2Item.ValRicompensa = ItemRow.Item(TableField_ValRicompensa)
        DataRow2Item.CodOffertaCasse = ItemRow.Item(TableField_CodOffertaCassa)
        DataRow2Item.CodiceMIX = ItemRow.Item(TableField_CodiceMIX)
        DataRow2Item.ValAtt2 = ItemRow.Item(TableField_ValAtt2)
        DataRow2Item.ValRicompensa2 = ItemRow.Item(TableField_ValRicompensa2)
        DataRow2Item.ValAtt3 = ItemRow.Item(TableField_ValAtt3)
        DataRow2Item.ValRicompensa3 = ItemRow.Item(TableField_ValRicompensa3)
        DataRow2Item.ValAtt4 = ItemRow.Item(TableField_ValAtt4)
        DataRow2Item.ValRicompensa4 = ItemRow.Item(TableField_ValRicompensa4)
        DataRow2Item.Nota = ItemRow.Item(TableField_Nota).ToString.Trim
        DataRow2Item.TimeStamp = ItemRow.Item(TableField_TimeStampCol)
        DataRow2Item.Codice = ItemRow.Item(TableField_Codice).ToString().Trim()
        DataRow2Item.Descrizione = ItemRow.Item(TableField_Descrizione).ToString().Trim()
    End Function

#Region "Init Operations"

    ''' <summary>
    ''' Leaves the connection unset; InitDBConn must be called before any database method.
    ''' </summary>
    Public Sub New()
        _DBConn = Nothing
    End Sub

    ''' <summary>
    ''' Opens the connection right away with the same arguments as InitDBConn.
    ''' </summary>
    Public Sub New(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)
        Dim MSSql As New MSSqlServer()
        _DBConn = MSSql.OpenDBConn(DBParams, 400, 120)
    End Sub

#End Region

#Region "Close Operations"

    ''' <summary>
    ''' Set on the first Dispose call, so later calls skip the cleanup.
    ''' </summary>
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    If _DBConn IsNot Nothing Then
                        _DBConn.Close()
                        _DBConn.Dispose()
                        _DBConn = Nothing
                    End If
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Runs the cleanup with disposing True and then tells the garbage collector not to call a
    ''' finalizer for this object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
