' Stores and reads article lots. Each lot is an article's lot code tied to a source document type
' and document ID, with dates, a scale code and a storage flag. Writes go through three stored
' procedures and reads go through a view, all over one SqlConnection opened in the constructor and
' closed by Dispose. The TimeStamp that GetItem or AddItem puts into a Lotto is sent back by
' UpdItem and DelItem, and UpdItem stores the new one it receives. So an item should be re-read or
' carried forward between writes. GetItemID looks a lot up by code, and for goods transfers it can
' fall back to searching the transfer document rows.
Imports TPCommonDB
Imports System.Data.SqlClient
Imports System.Data
Imports System.Math

Public Class ArticoloStoricoLotti
    Implements IDisposable

#Region " Class Variables"
    ''' <summary>
    ''' Shared by every query and stored-procedure call; Dispose closes it and sets it to Nothing.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing 'La connessione al DB
#End Region

#Region " Fields & DataTypes"

    Public Const TableName As String = "Articolo_StoricoLotti"
    Public Const ViewName As String = "viewArticolo_StoricoLotti"

    ''' <summary>
    ''' Column names used as reader keys in GetItem and as the key column name passed to
    ''' GetDataTable in ItemList.
    ''' </summary>
    Public Const TableField_ID As String = "IDLotto"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_CodTipoDoc As String = "CodTipoDoc"
    Public Const TableField_IDDoc As String = "IDDoc"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_DataScadenza As String = "DataScadenza"
    Public Const TableField_CodBilancia As String = "CodBilancia"
    Public Const TableField_FLConservazioneATM As String = "FLConservazioneATM"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    '------------------------------------------------------------------------------------------------
    'ATTENZIONE: i seguenti fields sono soltanto da leggere (READ ONLY) e valorizzati con il GetItem
    '------------------------------------------------------------------------------------------------
    Public Const TableField_CodArt As String = "CodArt"
    Public Const TableField_DescrArt As String = "DescrArt"
    Public Const TableField_DescrTipo As String = "DescrTipo"
    Public Const TableField_Descrizione As String = "Descrizione"

    Public Const TableField_InfoDocAcq As String = "InfoDocAcq"
    Public Const TableField_DocCodPV As String = "DocCodPV"
    Public Const TableField_DocCodPV2 As String = "DocCodPV2"
    Public Const TableField_DocCodForn As String = "DocCodForn"
    Public Const TableField_DocCodTipoDocAcq As String = "DocCodTipoDocAcq"
    Public Const TableField_DocCodRepartoProd As String = "DocCodRepartoProd"
    Public Const TableField_DocCodMagazzinoProd As String = "DocCodMagazzinoProd"
    Public Const TableField_DocCodOperatoreProd As String = "DocCodOperatoreProd"
    Public Const TableField_DocData As String = "DocData"
    Public Const TableField_DocNumero As String = "DocNumero"

    ''' <summary>
    ''' QtaEntrata and QtaUscita come from the view. QtaGiacenza is not read from the database but
    ''' added by ItemList as a computed column.
    ''' </summary>
    Public Const TableField_QtaEntrata As String = "QtaEntrata"
    Public Const TableField_QtaUscita As String = "QtaUscita"
    Public Const TableField_QtaGiacenza As String = "QtaGiacenza"

    Public Const CaptionField_CodArt As String = "Cod. Art."
    Public Const CaptionField_DescrArt As String = "Descr. Art."
    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_FLConservazioneATM As String = "A.T.M."
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_DataScadenza As String = "Data Scadenza"
    Public Const CaptionField_CodBilancia As String = "Cod. Bilancia"
    Public Const CaptionField_DescrTipo As String = "Tipo"

    Public Const CaptionField_InfoDocAcq As String = "Info. Doc. Acq."

    Public Const CaptionField_QtaEntrata As String = "Q.tà Entrata"
    Public Const CaptionField_QtaUscita As String = "Q.tà Uscita"
    Public Const CaptionField_QtaGiacenza As String = "Q.tà Giacenza"

    ''' <summary>
    ''' Sent to the database as its number through ToString("D"); for example, TipoDoc.Vendita
    ''' becomes "4".
    ''' </summary>
    Public Enum TipoDoc As Short
        Acquisto = 1
        TrasfMerci = 2
        Produzione = 3
        Vendita = 4
    End Enum

    ''' <summary>
    ''' CodTipo is passed to the stored procedures as the enum value itself.
    ''' </summary>
    Public Enum Tipo As Short
        Altro = 0
        Carne = 1
        Pesce = 2
    End Enum

    ''' <summary>
    ''' Fields from ID to TimeStamp are written by AddItem and UpdItem. The fields below TimeStamp
    ''' are only filled by GetItem and are never sent to the database.
    ''' </summary>
    Public Structure Lotto
        Public ID As Long
        Public IDArt As Integer
        Public CodTipoDoc As TipoDoc
        Public IDDoc As Long
        Public Codice As String
        Public CodTipo As Tipo
        Public Data As Date
        Public DataScadenza As Date
        Public CodBilancia As String
        Public ConservazioneATM As Boolean
        Public Nota As String
        Public TimeStamp As Object

        ' [SOLTANTO LA LETTURA]
        ' Valorizzabile con il GetItem
        Public CodArt As String
        Public DocCodPV As String
        Public DocCodPV2 As String
        Public DocCodForn As String
        Public DocCodTipoDocAcq As Short
        Public DocCodRepartoProd As String
        Public DocCodMagazzinoProd As String
        Public DocCodOperatoreProd As String
        Public DocData As Date
        Public DocNumero As String

        ''' <summary>
        ''' Uses -1 IDs and a 1900-01-01 date to mark unset values, and resets CodTipoDoc to
        ''' Acquisto. CodTipo is not touched, so on a reused instance it keeps its previous value.
        ''' </summary>
        Public Sub SetDefault()

            ID = -1
            IDArt = -1
            CodTipoDoc = TipoDoc.Acquisto
            IDDoc = -1
            Codice = String.Empty
            Data = #01/01/1900#
            DataScadenza = #01/01/1900#
            CodBilancia = String.Empty
            ConservazioneATM = False
            Nota = String.Empty
            TimeStamp = Nothing

            ' [SOLTANTO LA LETTURA]
            ' Valorizzabile con il GetItem
            CodArt = String.Empty
            DocCodPV = String.Empty
            DocCodPV2 = String.Empty
            DocCodForn = String.Empty
            ' -1 marks that no acquisition document type was read.
            DocCodTipoDocAcq = -1
            DocCodRepartoProd = String.Empty
            DocCodMagazzinoProd = String.Empty
            DocCodOperatoreProd = String.Empty
            DocData = #01/01/1900#
            DocNumero = String.Empty

        End Sub
    End Structure

#End Region

#Region " Metodi Pubblici della Classe"

    ''' <summary>
    ''' Runs ItemList with only the ID column and the given filter, then grows the array one slot
    ''' per row. It starts empty with an upper bound of -1, so three rows take the bound to 0, 1 and
    ''' then 2. No rows give an empty array, and a blank filter returns every lot ID.
    ''' </summary>
    Public Function GetItemIDs(ByVal Filter As String) As Long()
        Dim rItem() As Long = {}
        Dim DT_Lotti As DataTable = ItemList(New String() {TableField_ID}, Filter)
        For iRow As Integer = 0 To DT_Lotti.Rows.Count - 1
            ReDim Preserve rItem(rItem.GetUpperBound(0) + 1)
            rItem(rItem.GetUpperBound(0)) = DT_Lotti.Rows(iRow).Item(TableField_ID)
        Next
        Return rItem
    End Function

    ''' <summary>
    ''' Returns the ID of a lot with this code for the article, or -1 if there is none. Nothing is
    ''' treated as an empty code, and single quotes are doubled, so O'K becomes 'O''K'. This queries
    ''' the table directly, not the view, and TOP 1 has no ORDER BY, so the server picks among
    ''' several matches.
    ''' </summary>
    Public Function GetItemID(ByVal Codice As String, ByVal IDArt As Integer) As Long
        Dim MSSql As New MSSqlServer
        Dim rItemID As Long = -1
        '
        Dim SQL As String = String.Format("SELECT TOP 1 IDLotto FROM Articolo_StoricoLotti WHERE IDArt = {0} AND Codice = '{1}'", IDArt, If(Codice, String.Empty).Replace("'", "''"))
        '
        Dim Obj As Object = MSSql.ExecuteScalar(SQL, _DBConn)
        ' Both Nothing and DBNull from ExecuteScalar are taken as no match and leave -1.
        If Not Obj Is Nothing AndAlso Not IsDBNull(Obj) Then rItemID = CType(Obj, Long)
        '
        Return rItemID
    End Function

    ''' <summary>
    ''' Restituisce l'ID del Lotto univocamente individuato dalla chiave IDArt, CodTipoDoc, IDDoc e Codice.
    ''' </summary>
    Public Function GetItemID(ByVal Codice As String, ByVal IDArt As Integer, ByVal CodTipoDoc As TipoDoc, ByVal IDDoc As Long) As Long
        ' A blank code returns -1 without querying the database.
        Dim rItemID As Long = -1
        If String.IsNullOrWhiteSpace(Codice) Then Return rItemID
        '
        Dim MSSql As New MSSqlServer
        ' CodTipoDoc goes in as its number; for example, TrasfMerci becomes 2.
        Dim SQL As String = String.Format("SELECT TOP 1 IDLotto FROM Articolo_StoricoLotti WHERE IDArt = {0} AND Codice = '{1}' AND CodTipoDoc = {2} AND IDDoc = {3}",
                                          IDArt, Codice.Replace("'", "''"), CodTipoDoc.ToString("D"), IDDoc)
        Dim Obj As Object = MSSql.ExecuteScalar(SQL, _DBConn)
        If Obj Is Nothing OrElse IsDBNull(Obj) Then
            ' Se non trova il lotto con il CodTipoDoc/IDDoc, allora prova a cercarlo 
            ' senza il CodTipoDoc/IDDoc (poichè il Lotto può aver cambiato CodTipoDoc/IDDoc)
            ' Soltanto per la Trasf. Merce
            If CodTipoDoc = TipoDoc.TrasfMerci Then
                ' The fallback treats IDDoc as the transfer header ID and matches the article and
                ' lot code in that document's rows, taking the IDLotto they reference.
                SQL = "SELECT TOP 1 IDLotto FROM viewDocTrasfMerciRighe WHERE IDDocTrasfMerciTestata = {0} AND IDArt = {1} AND Lotto = '{2}'"
                Obj = MSSql.ExecuteScalar(String.Format(SQL, IDDoc, IDArt, Codice.Replace("'", "''")), _DBConn)
                If Not Obj Is Nothing AndAlso Not IsDBNull(Obj) Then rItemID = CType(Obj, Long)
            End If
        Else
            ' Lotto trovato con il CodTipoDoc/IDDoc
            rItemID = CType(Obj, Long)
        End If
        '
        Return rItemID
    End Function

    ''' <summary>
    ''' The last two names tell the procedure wrapper which parameters carry the timestamp and the
    ''' new ID. Their initial values, Nothing and -1, are replaced by what the procedure returns.
    ''' These are then copied into Item, which is ByRef so the caller's variable gets the new ID and
    ''' TimeStamp.
    ''' </summary>
    Public Sub AddItem(ByRef Item As Lotto)

        Dim SP As New MSSqlServer.StoredProcedureProperty("uspInsLottoArt", "@TimeStampCol", "@IDLotto")

        SP.ParametersName = {"@IDArt", "@CodTipoDoc", "@IDDoc", "@Codice", "@CodTipo", "@Data", "@DataScadenza", "@CodBilancia", "@FLConservazioneATM",
                             "@Nota", "@TimeStampCol", "@IDLotto"}

        ' Values are matched to ParametersName by position, so both arrays must stay in the same
        ' order.
        SP.ParametersValue = {Item.IDArt, Item.CodTipoDoc.ToString("D"), Item.IDDoc, Item.Codice, Item.CodTipo, Item.Data, Item.DataScadenza, Item.CodBilancia,
                              Item.ConservazioneATM, Item.Nota, Nothing, -1}

        Dim NumRowsEffected As Integer = New MSSqlServer().ExecStoredProcedure(SP, _DBConn)

        Item.ID = SP.IDFieldValue

        Item.TimeStamp = SP.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As Lotto)

        Dim SP As New MSSqlServer.StoredProcedureProperty("uspUpdLottoArt", "@TimeStampCol", Nothing)

        SP.ParametersName = {"@IDLotto", "@IDArt", "@CodTipoDoc", "@IDDoc", "@Codice", "@CodTipo", "@Data", "@DataScadenza", "@CodBilancia", "@FLConservazioneATM",
                             "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}

        SP.ParametersValue = {Item.ID, Item.IDArt, Item.CodTipoDoc.ToString("D"), Item.IDDoc, Item.Codice, Item.CodTipo, Item.Data, Item.DataScadenza, Item.CodBilancia,
                              Item.ConservazioneATM, Item.Nota, Item.TimeStamp, Nothing}

        Dim NumRowsEffected As Integer = New MSSqlServer().ExecStoredProcedure(SP, _DBConn)

        Item.TimeStamp = SP.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Sends the ID together with the TimeStamp the item was last read or written with. Item is not
    ''' changed afterwards, so it keeps its ID after deletion.
    ''' </summary>
    Public Sub DelItem(ByRef Item As Lotto)

        Dim SP As New MSSqlServer.StoredProcedureProperty("uspDelLottoArt")

        SP.ParametersName = {"@IDLotto", "@TimeStampCol"}

        SP.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim NumRowsEffected As Integer = New MSSqlServer().ExecStoredProcedure(SP, _DBConn)

    End Sub

    ''' <summary>
    ''' Returns the defaulted Lotto with ID = -1 when no row matches. The text fields are trimmed
    ''' and pass through ToString, so DBNull there becomes an empty string. Columns assigned
    ''' directly, such as Data, DataScadenza, DocData and DocCodTipoDocAcq, throw on DBNull.
    ''' </summary>
    Public Function GetItem(ByVal IDLotto As Long) As Lotto

        Dim SQL As String = String.Format("SELECT * FROM {0} WHERE IDLotto = {1}", ViewName, IDLotto)

        Dim dr As SqlDataReader = New MSSqlServer().ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)

        Dim rItem As New Lotto

        rItem.SetDefault()

        ' Using closes the reader even if a column conversion throws.
        Using dr
            If dr.Read Then
                rItem.ID = dr.Item(TableField_ID)
                rItem.IDArt = dr.Item(TableField_IDArt)
                rItem.CodTipoDoc = dr.Item(TableField_CodTipoDoc)
                rItem.IDDoc = dr.Item(TableField_IDDoc)
                rItem.Codice = dr.Item("Codice").ToString.Trim
                rItem.CodTipo = dr.Item(TableField_CodTipo)
                rItem.Data = dr.Item("Data")
                rItem.DataScadenza = dr.Item(TableField_DataScadenza)
                rItem.CodBilancia = dr.Item(TableField_CodBilancia).ToString.Trim
                rItem.ConservazioneATM = dr.Item(TableField_FLConservazioneATM)
                rItem.Nota = dr.Item(TableField_Nota).ToString.Trim
                rItem.TimeStamp = dr.Item(TableField_TimeStampCol)

                ' ATTENZIONE: [SOLTANTO LA LETTURA]
                rItem.CodArt = dr.Item(TableField_CodArt).ToString
                rItem.DocCodPV = dr.Item(TableField_DocCodPV).ToString
                rItem.DocCodPV2 = dr.Item(TableField_DocCodPV2).ToString
                rItem.DocCodForn = dr.Item(TableField_DocCodForn).ToString
                rItem.DocCodTipoDocAcq = dr.Item(TableField_DocCodTipoDocAcq)
                rItem.DocCodRepartoProd = dr.Item(TableField_DocCodRepartoProd).ToString
                rItem.DocCodMagazzinoProd = dr.Item(TableField_DocCodMagazzinoProd).ToString
                rItem.DocCodOperatoreProd = dr.Item(TableField_DocCodOperatoreProd).ToString
                rItem.DocData = dr.Item(TableField_DocData)
                rItem.DocNumero = dr.Item(TableField_DocNumero).ToString
            End If

            dr.Close()
        End Using

        Return rItem

    End Function

    ''' <summary>
    ''' Builds SELECT with optional columns, a raw Filter and a raw Sort, as in GetItemIDs. When
    ''' both quantity columns are present it adds QtaGiacenza. For example, Fields
    ''' {"IDLotto","QtaEntrata","QtaUscita"} with Entrata 10 and Uscita 3 gives QtaGiacenza 7. If
    ''' Fields leaves out either column, no QtaGiacenza column is added.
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

        Dim DT As DataTable = New MSSqlServer().GetDataTable(SQL, _DBConn, TableField_ID, 360)
        '
        ' Imposto la colonna della Giacenza, visto che nella viewArticoli_StoricoLotti esistono
        ' le colonne QtaEntrata e QtaUscita che sono AGGREGATI del Magazzino Articoli (viewArticoli_MagMov)
        ' ma mantengo il data model della ReportDataTable ... anche se, un giorno, questa colonna sarebbe meglio 
        ' togliere e lasciare il calcolo della Giacenza solo nelle viste (o riformulare la ReportDataTable)
        If DT.Columns.Contains(TableField_QtaEntrata) AndAlso DT.Columns.Contains(TableField_QtaUscita) Then
            ' An expression column computed by the DataTable itself, so it follows any later edits
            ' to QtaEntrata or QtaUscita and cannot be assigned directly.
            DT.Columns.Add(New DataColumn(TableField_QtaGiacenza, GetType(Decimal), String.Format("[{0}] - [{1}]", TableField_QtaEntrata, TableField_QtaUscita)))
        End If

        Return DT

    End Function

#End Region

#Region " Metodi e Funzioni private della Classe"

    ''' <summary>
    ''' Opens the connection used by every method; an instance cannot query without this succeeding.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)

        'Apre la connessione e la mantiene aperta
        Dim oSQL As New MSSqlServer
        _DBConn = oSQL.OpenDBConn(DBParams, 400, 120)

    End Sub

    ' IDisposable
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
