' Reads and writes offer header records: single items and grid lists come from viewOffertaTestata,
' counts and code checks from the OffertaTestata table, and inserts, updates and deletes go only
' through stored procedures. Each instance opens one SqlConnection in its constructor, keeps it in
' _DBConn for every call, and closes it in Dispose, so the object must be disposed once its calls
' are done. An item travels as the OffertaTestata structure. GetItem fills it from the view,
' CheckItem tests it, and AddItem and UpdItem write the new ID and row version back into the
' caller's copy through ByRef. UpdItem and DelItem pass the held TimeStamp back to the database,
' so it must be the value last returned by GetItem, AddItem or UpdItem.
Option Strict On
Option Explicit On

Imports TPCommon
Imports TPCommonDB

Public Class OfferteTestata
  Implements IDisposable

  ''' <summary>
  ''' Carries one offer header between the database and callers. Being a value type, it is copied on
  ''' assignment, which is why AddItem, UpdItem and DelItem take it ByRef, so the caller's own copy
  ''' receives the ID and TimeStamp they read back.
  ''' </summary>
  Public Structure OffertaTestata
    Dim ID As Long
    Dim IDClusterPrezzi As Integer
    ''' <summary>
    ''' Held as an array here but stored as one pipe-delimited string: GetItem splits the column on
    ''' "|" and AddItem and UpdItem join it back, so {"3","7"} is written as "3|7".
    ''' </summary>
    Dim IDPVAttivazione() As String
    Dim Codice As String
    Dim CodStato As Stato
    Dim Descrizione As String
    Dim IDCategoriaTessFid As Integer
    Dim IDRaccoltaFid As Integer
    Dim DataInizio As Date
    Dim DataFine As Date
    Dim CodGGAttivazione As GiorniSettimana
    Dim IDTipoOfferta As Integer
    Dim IDPromo As Integer
    Dim Nota As String
    ''' <summary>
    ''' Row version read from the TimeStampCol column and sent back on update and delete; Nothing
    ''' for an item that has not been stored yet.
    ''' </summary>
    Dim TimeStamp As Object

    ' Set a default Item property values
    Public Sub SetDefault()
      ' -1 marks an ID as unset: CheckUniqueItemCod treats ID -1 as a new item, and CheckItem
      ' treats -1 in the two fidelity fields as "none chosen".
      ID = -1
      IDClusterPrezzi = -1
      ' ReDim to -1 gives an empty array rather than Nothing, so CheckItem's Length test and
      ' String.Join in AddItem and UpdItem work on a default item; the join yields an empty
      ' string.
      ReDim IDPVAttivazione(-1)
      Codice = String.Empty
      CodStato = Stato.NonAttiva
      Descrizione = String.Empty
      IDCategoriaTessFid = -1
      IDRaccoltaFid = -1
      ' New Date is Date.MinValue, so a default item passes CheckItem's period test, because equal
      ' dates are not rejected.
      DataInizio = New Date
      DataFine = New Date
      ' All seven day bits set, 1+2+4+8+16+32+64 = 127, so a new offer is active every day until
      ' the caller narrows it.
      CodGGAttivazione = GiorniSettimana.Lunedi Or GiorniSettimana.Martedi Or GiorniSettimana.Mercoledi Or _
                         GiorniSettimana.Giovedi Or GiorniSettimana.Venerdi Or GiorniSettimana.Sabato Or _
                         GiorniSettimana.Domenica
      IDTipoOfferta = -1
      IDPromo = -1
      Nota = String.Empty
      TimeStamp = Nothing
    End Sub

  End Structure

#Region "Constants"

  ''' <summary>
  ''' Writes, counts and code lookups use the table, while GetItem and ItemList read the view, which
  ''' supplies the extra description and code columns listed below.
  ''' </summary>
  Public Const TableName As String = "OffertaTestata"
  Public Const ViewName As String = "viewOffertaTestata"

  Public Const TableField_ID As String = "IDOffertaTestata"
  Public Const TableField_IDClusterPrezzi As String = "IDClusterPrezzi"
  Public Const TableField_IDPVAttivazione As String = "IDPVAttivazione"
  Public Const TableField_Codice As String = "Codice"
  Public Const TableField_CodStato As String = "CodStato"
  Public Const TableField_Descrizione As String = "Descrizione"
  Public Const TableField_IDCategoriaTessFid As String = "IDCategoriaTessFid"
  Public Const TableField_IDRaccoltaFid As String = "IDRaccoltaFid"
  Public Const TableField_DataInizio As String = "DataInizio"
  Public Const TableField_DataFine As String = "DataFine"
  Public Const TableField_CodGGAttivazione As String = "CodGGAttivazione"
  Public Const TableField_IDTipoOfferta As String = "IDTipoOfferta"
  Public Const TableField_IDPromo As String = "IDPromo"
  Public Const TableField_Nota As String = "Nota"
  Public Const TableField_TimeStampCol As String = "TimeStampCol"
  ''' <summary>
  ''' These names have no member in the structure; they are column names a caller can pass to
  ''' ItemList's Fields.
  ''' </summary>
  Public Const TableField_DescrStato As String = "DescrStato"
  Public Const TableField_DescrClusterPrezzi As String = "DescrClusterPrezzi"
  Public Const TableField_DescrRaccoltaFid As String = "DescrRaccoltaFid"
  Public Const TableField_DescrCategoriaTessFid As String = "DescrCategoriaTessFid"
  Public Const TableField_CodRaccoltaFid As String = "CodRaccoltaFid"
  Public Const TableField_CodCategoriaTessFid As String = "CodCategoriaTessFid"
  Public Const TableField_CodTipoOfferta As String = "CodTipoOfferta"
  Public Const TableField_CodPromozione As String = "CodPromozione"

  ''' <summary>
  ''' Column header texts for a grid built from ItemList; the category caption contains a line break
  ''' so the header shows on two lines.
  ''' </summary>
  Public Const CaptionField_Codice As String = "Codice"
  Public Const CaptionField_Descrizione As String = "Descrizione"
  Public Const CaptionField_DescrStato As String = "Stato"
  Public Const CaptionField_DescrClusterPrezzi As String = "Cluster"
  Public Const CaptionField_DescrRaccoltaFid As String = "Raccolta Fid."
  Public Const CaptionField_DescrCategoriaTessFid As String = "Categoria" & ControlChars.NewLine & "Tessere"
  Public Const CaptionField_DataInizio As String = "Inizio"
  Public Const CaptionField_DataFine As String = "Fine"
  Public Const CaptionField_Nota As String = "Nota"

#End Region

#Region "Enumeratori"

  ''' <summary>
  ''' Flags lets days be combined with Or, and Byte is enough because all seven bits together make
  ''' 127. For example, Lunedi Or Venerdi = 17, which AddItem and UpdItem send as the text "17"
  ''' through ToString("D").
  ''' </summary>
  <Flags()> _
  Public Enum GiorniSettimana As Byte
    None = 0
    Lunedi = 1
    Martedi = 2
    Mercoledi = 4
    Giovedi = 8
    Venerdi = 16
    Sabato = 32
    Domenica = 64
  End Enum

  ''' <summary>
  ''' Stored as its numeric code: ToString("D") sends Attiva as "2", and GetItem casts the stored
  ''' number back. NonApplicata sits apart at 98, away from the other five values.
  ''' </summary>
  Public Enum Stato
    NonAttiva = 0
    DaAttivare = 1
    Attiva = 2
    AttivaVariata = 3
    DaDisattivare = 4
    NonApplicata = 98
  End Enum

  ''' <summary>
  ''' CheckItem returns one of these, and only the first rule that fails, in the order its tests
  ''' run.
  ''' </summary>
  Public Enum CheckItemResult
    OK
    CodiceObbligatorio
    CodiceNonUnivoco
    DescrizioneObbligatoria
    PeriodoOffertaNonValido
    PuntiVenditaAttivazioneObbligatoro
    GiorniAttivazioneObbligatorio
    RaccoltaFidNecessaria
    CategoriaTessFidNecessaria
  End Enum

#End Region

#Region "Private variables and functions"

  ''' <summary>
  ''' The one connection every method runs its commands on; set in New and released and set to
  ''' Nothing in Dispose.
  ''' </summary>
  Private _DBConn As SqlClient.SqlConnection = Nothing

  ''' <summary>
  ''' Returns True when no other row of the table has this code. Codice is trimmed and each quote
  ''' doubled before it goes into the SQL text, so O'Neil becomes 'O''Neil'.
  ''' </summary>
  Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Long) As Boolean
    Dim strCmd As String

    ' ID -1 means the item is not stored yet, so every row counts. Otherwise the item's own row is
    ' excluded, so saving an item with its unchanged code does not report a duplicate.
    If ItemID.Equals(-1) Then
      strCmd = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", TableName, Codice.Trim.Replace("'", "''"))
    Else
      strCmd = String.Format("SELECT COUNT(*) FROM {0} WHERE IDOffertaTestata <> {1} AND Codice = '{2}'", _
                             TableName, ItemID, Codice.Trim.Replace("'", "''"))
    End If

    ' The scalar is the COUNT(*) result, so zero matches means the code is free.
    Return CType(New MSSqlServer().ExecuteScalar(strCmd, _DBConn), Integer) = 0
  End Function

#End Region

#Region "Public functions"

  ' Get Item ID from Code
  Public Function GetItemID(ByVal Codice As String) As Long
    ' Stays -1 when the lookup gives no value, which is also the "unset" ID used elsewhere in this
    ' class.
    Dim retCode As Long = -1
    Dim strCmd As String = String.Format("SELECT IDOffertaTestata FROM {0} WHERE Codice = '{1}'", TableName, Codice.Trim.Replace("'", "''"))

    Dim objResult As Object = New MSSqlServer().ExecuteScalar(strCmd, _DBConn)
    ' If the helper returns Nothing for a code that matches no row, -1 is returned.
    If objResult IsNot Nothing Then
      retCode = CType(objResult, Long)
    End If

    Return retCode
  End Function

  ' Get all the Item IDs
  Public Function GetItemIDs(Optional ByVal Filter As String = Nothing, _
                             Optional ByVal Sort As String = Nothing) As Long()

    ' Filter and Sort are appended as raw SQL text, so they must be valid WHERE and ORDER BY
    ' fragments over the table's columns.
    Dim strCmd As String = String.Format("SELECT {0} FROM {1}", TableField_ID, TableName)
    If Not String.IsNullOrWhiteSpace(Filter) Then strCmd &= " WHERE " & Filter
    If Not String.IsNullOrWhiteSpace(Sort) Then strCmd &= " ORDER BY " & Sort

    ' Starts empty, so a query with no rows returns a zero-length array rather than Nothing.
    Dim IDs() As Long = {}
    Dim drResult As SqlClient.SqlDataReader = New MSSqlServer().ExecuteReader(strCmd, _DBConn, CommandBehavior.SingleResult, 360)
    Do While drResult.Read
      ' The array grows by one element per row, so each ReDim Preserve copies everything read so
      ' far.
      ReDim Preserve IDs(IDs.GetUpperBound(0) + 1)
      IDs(IDs.GetUpperBound(0)) = CType(drResult.Item(TableField_ID), Long)
    Loop
    ' The reader is closed before returning because the next command on the shared _DBConn needs
    ' it released.
    drResult.Close()

    Return IDs
  End Function

  ' Structure results values:
  '        ID                              Long
  '        IDClusterPrezzi                 Integer
  '        IDPVAttivazione                 String
  '        Codice                          String
  '        CodStato                        Stato
  '        Descrizione                     String
  '        IDCategoriaTessFid              Integer
  '        IDRaccoltaFid                   Integer
  '        DataInizio                      Date
  '        DataFine                        Date
  '        CodGGAttivazione                GiorniSettimana
  '        IDTipoOfferta                   Integer
  '        IDPromo                         Integer
  '        Nota                            String
  '        TimeStamp                       Object (Byte())
  Public Function GetItem(ByVal IDOffertaTestata As Long) As OffertaTestata
    ' Reads from the view, which carries the same columns as the table plus the descriptive ones.
    Dim strCmd As String = String.Format("SELECT * FROM {0} WHERE IDOffertaTestata = {1}", ViewName, IDOffertaTestata)
    Dim drResult As SqlClient.SqlDataReader = New MSSqlServer().ExecuteReader(strCmd, _DBConn, CommandBehavior.SingleResult, 360)

    Dim retItem As New OffertaTestata
    ' Defaults are set first, so when no row matches, the returned item still has ID -1 and
    ' callers can test for that.
    retItem.SetDefault()
    If drResult.Read Then
      retItem.ID = CType(drResult.Item(TableField_ID), Long)
      retItem.IDClusterPrezzi = CType(drResult.Item(TableField_IDClusterPrezzi), Integer)
      ' An empty column splits into a one-element array holding "", not an empty array.
      retItem.IDPVAttivazione = drResult.Item(TableField_IDPVAttivazione).ToString.Split("|"c)
      retItem.Codice = drResult.Item(TableField_Codice).ToString
      ' Any stored number converts, even one without a named Stato value.
      retItem.CodStato = CType(drResult.Item(TableField_CodStato), Stato)
      retItem.Descrizione = drResult.Item(TableField_Descrizione).ToString
      retItem.IDCategoriaTessFid = CType(drResult.Item(TableField_IDCategoriaTessFid), Integer)
      retItem.IDRaccoltaFid = CType(drResult.Item(TableField_IDRaccoltaFid), Integer)
      retItem.DataInizio = CType(drResult.Item(TableField_DataInizio), Date)
      retItem.DataFine = CType(drResult.Item(TableField_DataFine), Date)
      retItem.CodGGAttivazione = CType(drResult.Item(TableField_CodGGAttivazione), GiorniSettimana)
      retItem.IDTipoOfferta = CType(drResult.Item(TableField_IDTipoOfferta), Integer)
      retItem.IDPromo = CType(drResult.Item(TableField_IDPromo), Integer)
      retItem.Nota = drResult.Item(TableField_Nota).ToString
      ' Kept as the raw column value so UpdItem and DelItem can send it back unchanged.
      retItem.TimeStamp = drResult.Item(TableField_TimeStampCol)
    End If
    drResult.Close()

    Return retItem
  End Function

  Public Sub AddItem(ByRef Item As OffertaTestata)
    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.AnagT, String.Format("Insert Offerta Testata: '{0}'", Item.Codice), Nothing, Nothing)

    ' The two names after the procedure name are the parameters whose values are read back after
    ' the call, through TimeStampFieldValue and IDFieldValue.
    Dim prmItem As New MSSqlServer.StoredProcedureProperty("uspInsOffertaTestata", _
                                                           "@" & TableField_TimeStampCol, _
                                                           "@" & TableField_ID)

    ' Names and values are paired by position, so both arrays must keep the same order and length.
    prmItem.ParametersName = New String() {"@" & TableField_IDClusterPrezzi, _
                                           "@" & TableField_IDPVAttivazione, _
                                           "@" & TableField_Codice, _
                                           "@" & TableField_CodStato, _
                                           "@" & TableField_Descrizione, _
                                           "@" & TableField_IDCategoriaTessFid, _
                                           "@" & TableField_IDRaccoltaFid, _
                                           "@" & TableField_DataInizio, _
                                           "@" & TableField_DataFine, _
                                           "@" & TableField_CodGGAttivazione, _
                                           "@" & TableField_IDTipoOfferta, _
                                           "@" & TableField_IDPromo, _
                                           "@" & TableField_Nota, _
                                           "@" & TableField_TimeStampCol, _
                                           "@" & TableField_ID}

    ' The last two values are only initial values for the timestamp and ID the procedure hands
    ' back.
    prmItem.ParametersValue = New Object() {Item.IDClusterPrezzi, _
                                            String.Join("|", Item.IDPVAttivazione), _
                                            Item.Codice, _
                                            Item.CodStato.ToString("D"), _
                                            Item.Descrizione, _
                                            Item.IDCategoriaTessFid, _
                                            Item.IDRaccoltaFid, _
                                            Item.DataInizio, _
                                            Item.DataFine, _
                                            Item.CodGGAttivazione.ToString("D"), _
                                            Item.IDTipoOfferta, _
                                            Item.IDPromo, _
                                            Item.Nota, _
                                            Nothing, _
                                            -1}

    ' Call Stored Procedure
    Call New MSSqlServer().ExecStoredProcedure(prmItem, _DBConn, MSSqlServer.ReturnValueType.None, 360)

    ' The caller's item now carries the new database ID and row version, ready for a following
    ' UpdItem or DelItem.
    Item.ID = CInt(prmItem.IDFieldValue)
    Item.TimeStamp = prmItem.TimeStampFieldValue
  End Sub

  Public Sub UpdItem(ByRef Item As OffertaTestata)
    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.AnagT, String.Format("Update Offerta Testata: '{0}'", Item.Codice), Nothing, Nothing)

    ' Only the timestamp is read back; the ID goes in as an ordinary input.
    Dim prmItem As New MSSqlServer.StoredProcedureProperty("uspUpdOffertaTestata", _
                                                           "@" & TableField_TimeStampCol, _
                                                           Nothing)

    ' Here the ID comes first, unlike in AddItem, so this list and the values below must be
    ' changed together.
    prmItem.ParametersName = New String() {"@" & TableField_ID, _
                                           "@" & TableField_IDClusterPrezzi, _
                                           "@" & TableField_IDPVAttivazione, _
                                           "@" & TableField_Codice, _
                                           "@" & TableField_CodStato, _
                                           "@" & TableField_Descrizione, _
                                           "@" & TableField_IDCategoriaTessFid, _
                                           "@" & TableField_IDRaccoltaFid, _
                                           "@" & TableField_DataInizio, _
                                           "@" & TableField_DataFine, _
                                           "@" & TableField_CodGGAttivazione, _
                                           "@" & TableField_IDTipoOfferta, _
                                           "@" & TableField_IDPromo, _
                                           "@" & TableField_Nota, _
                                           "@Original" & TableField_TimeStampCol, _
                                           "@" & TableField_TimeStampCol}

    ' The held TimeStamp goes in as @OriginalTimeStampCol, and Nothing stands in the slot whose
    ' new value is read back.
    prmItem.ParametersValue = New Object() {Item.ID, _
                                            Item.IDClusterPrezzi, _
                                            String.Join("|", Item.IDPVAttivazione), _
                                            Item.Codice, _
                                            Item.CodStato.ToString("D"), _
                                            Item.Descrizione, _
                                            Item.IDCategoriaTessFid, _
                                            Item.IDRaccoltaFid, _
                                            Item.DataInizio, _
                                            Item.DataFine, _
                                            Item.CodGGAttivazione.ToString("D"), _
                                            Item.IDTipoOfferta, _
                                            Item.IDPromo, _
                                            Item.Nota, _
                                            Item.TimeStamp, _
                                            Nothing}

    ' Call Stored Procedure
    Call New MSSqlServer().ExecStoredProcedure(prmItem, _DBConn, MSSqlServer.ReturnValueType.None, 360)

    ' Storing the new row version lets another UpdItem or DelItem on the same copy send the
    ' current value.
    Item.TimeStamp = prmItem.TimeStampFieldValue
  End Sub

  Public Sub DelItem(ByRef Item As OffertaTestata)
    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.AnagT, String.Format("Delete Offerta Testata: '{0}'", Item.Codice), Nothing, Nothing)

    ' Both read-back names are Nothing, so nothing is copied back into the item after the delete.
    Dim prmItem As New MSSqlServer.StoredProcedureProperty("uspDelOffertaTestata", Nothing, Nothing)

    prmItem.ParametersName = New String() {"@" & TableField_ID, _
                                           "@" & TableField_TimeStampCol}

    ' The row version goes along with the ID, so it must be the last one read or written for this
    ' item.
    prmItem.ParametersValue = New Object() {Item.ID, _
                                            Item.TimeStamp}

    ' Call Stored Procedure
    Call New MSSqlServer().ExecStoredProcedure(prmItem, _DBConn, MSSqlServer.ReturnValueType.None, 360)
  End Sub

  ' Get DataTable Item list for Grid View
  Public Function ItemList(Optional ByVal Fields() As String = Nothing, _
                           Optional ByVal Filter As String = Nothing, _
                           Optional ByVal Sort As String = Nothing) As DataTable

    ' The two slots are filled below with the column list and the view name.
    Dim strCmd As String = "SELECT {0} FROM {1}"
    ' Nothing or an empty array selects every column of the view.
    If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
      strCmd = String.Format(strCmd, "*", ViewName)
    Else
      ' For example, {"Codice","Descrizione"} gives "SELECT Codice,Descrizione FROM
      ' viewOffertaTestata".
      strCmd = String.Format(strCmd, String.Join(",", Fields), ViewName)
    End If
    ' Filter and Sort are raw SQL text, as in GetItemIDs, but here they apply to the view's
    ' columns.
    If Not String.IsNullOrWhiteSpace(Filter) Then strCmd &= " WHERE " & Filter
    If Not String.IsNullOrWhiteSpace(Sort) Then strCmd &= " ORDER BY " & Sort

    Return New MSSqlServer().GetDataTable(strCmd, _DBConn, TableField_ID, 360)
  End Function

  ' Check Item before Add/Update
  Public Function CheckItem(ByRef Item As OffertaTestata, ByVal CodRequired As Boolean) As CheckItemResult
    ' Codice Required
    If CodRequired AndAlso String.IsNullOrWhiteSpace(Item.Codice) Then Return CheckItemResult.CodiceObbligatorio

    ' Codice unique
    If Not String.IsNullOrWhiteSpace(Item.Codice) AndAlso Not CheckUniqueItemCod(Item.Codice, Item.ID) Then Return CheckItemResult.CodiceNonUnivoco

    ' Descrizione Required
    If String.IsNullOrWhiteSpace(Item.Descrizione) Then Return CheckItemResult.DescrizioneObbligatoria

    ' Periodo offerta
    If Item.DataFine < Item.DataInizio Then Return CheckItemResult.PeriodoOffertaNonValido

    ' Punti Vendita attivazione Required
    If Item.IDPVAttivazione.Length.Equals(0) Then Return CheckItemResult.PuntiVenditaAttivazioneObbligatoro

    ' Giorni attivazione Required
    If Item.CodGGAttivazione = 0 Then Return CheckItemResult.GiorniAttivazioneObbligatorio

    ' Raccolta Fid necessaria
    If Not Item.IDRaccoltaFid.Equals(-1) AndAlso Item.IDCategoriaTessFid.Equals(-1) Then Return CheckItemResult.CategoriaTessFidNecessaria
    ' Together with the check above, the two fidelity IDs must be both set or both -1. For
    ' example, IDRaccoltaFid 5 with IDCategoriaTessFid -1 returns CategoriaTessFidNecessaria.
    If Item.IDRaccoltaFid.Equals(-1) AndAlso Not Item.IDCategoriaTessFid.Equals(-1) Then Return CheckItemResult.RaccoltaFidNecessaria

    ' Reached only when every test above passes. The code-uniqueness test reads the database, so
    ' this method also needs the open connection.
    Return CheckItemResult.OK
  End Function

  ' Get Items Count
  Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
    ' Counts rows of the table, not the view, so Filter may use only the table's columns.
    Dim strCmd As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)

    If Not String.IsNullOrWhiteSpace(Filter) Then strCmd &= " WHERE " & Filter

    ' The COUNT(*) scalar is cast straight to Integer.
    Return CType(New MSSqlServer().ExecuteScalar(strCmd, _DBConn), Integer)
  End Function


  Public Function GetItemCode(ByVal IDOffertaTestata As Long) As String
    ' The table name is written out here rather than taken from TableName, so renaming the table
    ' needs both changed.
    Dim commandCode As String = String.Format("SELECT TOP 1 Codice FROM OffertaTestata WHERE IDOffertaTestata = {0}", _
                                              IDOffertaTestata)

    ' Convert.ToString turns Nothing or DBNull into an empty string, so if the helper gives either
    ' for an unknown ID, the result is "" rather than an exception.
    Return Convert.ToString(New MSSqlServer().ExecuteScalar(commandCode, _DBConn)).Trim
  End Function

  ''' <summary>
  ''' Imposta data stampa anticipata etichette articoli promozionali collegati alla offerta passata
  ''' </summary>
  ''' <param name="IDOffertaTestata">ID offerta per la quale impostare la data stampa etichette anticipata</param>
  Public Sub SetDataStampaAnticipataEtichette(ByVal IDOffertaTestata As Long)
    ' The time comes from this machine's clock, with seconds dropped. The yyyyMMdd HH:mm text, with
    ' a colon whatever the culture's time separator, is a form SQL Server reads the same way
    ' whatever the session's date settings.
    Dim sqlCmd As String = String.Format("UPDATE OffertaTestata SET DataStampaAnticipataEtichette = '{0:yyyyMMdd HH\:mm}' WHERE IDOffertaTestata = {1}", _
                                         Now, _
                                         IDOffertaTestata)

    ' This command uses a 30-second timeout, while every other command here uses 360. An ID that
    ' matches no row makes the UPDATE change nothing.
    Call New MSSqlServer().ExecuteNonQuery(sqlCmd, _DBConn, 30)
    ' Logged after the update, so an update that throws is not logged.
    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.AnagT, "Memorizzata data stampa anticipata etichette offerta ID: " & IDOffertaTestata, Nothing, Nothing)
  End Sub

#End Region

#Region "New and Dispose"

  Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
    Dim l_DBConn As New MSSqlServer
    ' The connection is opened here, so if OpenDBConn throws, the constructor fails and there is
    ' no instance to dispose.
    _DBConn = l_DBConn.OpenDBConn(DBParams, 400, 120)

  End Sub

  ' IDisposable
  Private disposedValue As Boolean ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' disposedValue makes a second Dispose call do nothing.
    If Not Me.disposedValue Then
      If disposing Then
        ' The connection is closed and disposed whatever its state, a broken one included.
        If _DBConn IsNot Nothing Then
          _DBConn.Close()
          _DBConn.Dispose()
          _DBConn = Nothing
        End If
      End If
    End If
    ' The flag is set even when disposing is False, so the connection is only released on an
    ' explicit Dispose.
    Me.disposedValue = True
  End Sub

  ' Visual Basic adds this code to implement the Dispose method
  ' correctly so you should not change it.
  Public Sub Dispose() Implements System.IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    ' Tells the garbage collector to skip finalization, since the connection is already released.
    GC.SuppressFinalize(Me)
  End Sub

#End Region

End Class
