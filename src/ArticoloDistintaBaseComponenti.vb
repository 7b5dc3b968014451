Imports System.Data.SqlClient
Imports TPCommonDB

''' <summary>
''' Articolo Distinta Base Componenti
''' </summary>
Public Class ArticoloDistintaBaseComponenti
    Implements IDisposable

#Region " Dichiarazioni per la gestione del database "

    ''' <summary>
    ''' Connessione al database da utilizzare sempre per tutte le query del database
    ''' </summary>
    ''' <remarks></remarks>
    Private _DBConn As SqlConnection = Nothing

    ''' <summary>
    ''' Apre la connessione al database sulla base dei parametri di accesso.
    ''' </summary>
    ''' <param name="DBParams"></param>
    Public Sub InitDBConn(ByVal DBParams As MSSqlServer.DBParameters)

        ' Si connete al database 
        Dim DB As New MSSqlServer()
        ' This pairs with the parameterless constructor. Until it runs, no query method has a
        ' connection to use.
        _DBConn = DB.OpenDBConn(DBParams, 400, 120)

    End Sub
#End Region

#Region " Dichiarazioni per la gestione di ARTICOLO_DISTINTABASE "

    ''' <summary>
    ''' Nome della tabella Componenti della distinta base
    ''' </summary>
    Public Const TableName As String = "Articolo_DistintaBase_Componenti"
    ''' <summary>
    ''' GetItem, ItemList and ItemListSchema query this view, while GetItemIDs, GetItemTimeStamp
    ''' and Count query TableName. Filters must therefore use the column names of the matching
    ''' source.
    ''' </summary>
    Public Const ViewName As String = "viewArticolo_DistintaBase_Componenti"


    ''' <summary>
    ''' Classe che definisce un componente della Distinta Base
    ''' </summary>
    Public Structure ArticoloDistintaBaseComponente
        ''' <summary>
        ''' ID della tabella
        ''' </summary>
        ''' <remarks></remarks>
        Dim ID As Long

        ''' <summary>
        ''' ID della tabella Articolo della distinta base
        ''' </summary>
        Dim IDArtDistintaBase As Integer

        ''' <summary>
        ''' ID della tabella Componenti_DistintaBase della distinta base
        ''' </summary>
        Dim IDCompDistintaBase As Integer

        ''' <summary>
        ''' Numero di riga del componente
        ''' </summary>
        Dim NumRiga As Integer

        ''' <summary>
        ''' Id della tabella UnitaMisura
        ''' </summary>
        Dim IDUnitaMisura As Integer

        ''' <summary>
        ''' Quantita del componente
        ''' </summary>
        Dim Quantita As Decimal

        ''' <summary>
        ''' Costo
        ''' </summary>
        Dim Costo As Decimal

        ''' <summary>
        ''' FLFisso: indica se il componente è fisso oppure modificabile
        ''' </summary>
        Dim Fisso As Boolean

        ''' <summary>
        ''' note del componente della distinta base
        ''' </summary>
        Dim Nota As String

        ''' <summary>
        ''' TimeStamp del componente della distinta baase
        ''' </summary>
        Dim TimeStamp As Object

        ''' <summary>
        ''' Descrizione
        ''' </summary>
        Dim Descrizione As String

        ''' <summary>
        ''' Tipo: Articolo o voce di costo
        ''' </summary>
        Dim CodTipo As ComponentiDistintaBase.Tipo

        ''' <summary>
        ''' Descrizione del Tipo: Articolo o voce di costo
        ''' </summary>
        Dim DescrTipo As String

        ''' <summary>
        ''' Percentuale di scarto
        ''' </summary>
        Dim PercScarto As Decimal

        ''' <summary>
        '''ID dell'Unità di misura di riferimento
        ''' </summary>
        Dim IDUnitaMisuraRif As Integer

        ''' <summary>
        ''' Inizializzazione della struttura 
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub SetDefault()
            ' -1 marks unassigned IDs. CheckItem treats IDCompDistintaBase = -1 as no
            ' component chosen. A new component defaults to type Articolo.
            Me.ID = -1
            Me.IDArtDistintaBase = -1
            Me.IDCompDistintaBase = -1
            Me.NumRiga = -1
            Me.IDUnitaMisura = -1
            Me.Quantita = 0
            Me.Costo = 0
            Me.Fisso = False
            Me.TimeStamp = Nothing
            Me.Descrizione = String.Empty
            Me.CodTipo = ComponentiDistintaBase.Tipo.Articolo
            Me.DescrTipo = String.Empty
            Me.PercScarto = 0
            Me.IDUnitaMisuraRif = -1
        End Sub
    End Structure

    ''' <summary>
    ''' Risultato della funzione di verifica la validità dell'elemento 
    ''' </summary>
    Public Enum CheckItemResult As Integer
        ''' <summary>
        ''' CheckItem returns only the first failing check, in the order these values are
        ''' tested.
        ''' </summary>
        OK = 0
        IDComponenteDistintaBaseErrato = 1
        QuantitaObbligatoria = 2
    End Enum

#End Region

#Region " Dichiarazione dei nomi delle colonne "
    ''' <summary>
    ''' Colonne della tabella [Articolo_DistintaBase_Componenti],
    ''' queste costanti identificano il nome della colonna all'interno della tabella, 
    ''' e possono essere utilizzate sia per costruire le query di interrogazione, sia
    ''' per esaminare i risultati di una query dalla collezione  Fields(...)
    ''' </summary>
    ''' <remarks></remarks>
    Public Const TableField_ID As String = "IDArtDistinaBaseComp"
    Public Const TableField_IDArtDistintaBase As String = "IDArtDistintaBase"
    Public Const TableField_IDCompDistintaBase As String = "IDCompDistintaBase"
    Public Const TableField_NumRiga As String = "NumRiga"
    Public Const TableField_IDUnitaMisura As String = "IDUnitaMisura"
    Public Const TableField_Quantita As String = "Quantita"
    Public Const TableField_Costo As String = "Costo"
    Public Const TableField_FLFisso As String = "FLFisso"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    ''' <summary>
    ''' From SiglaUM down, these columns are read from the view only. The insert and update
    ''' procedures take none of them.
    ''' </summary>
    Public Const TableField_SiglaUM As String = "SiglaUM"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_PercScarto As String = "PercScarto"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_DescrTipo As String = "DescrTipo"
    Public Const TableField_IDUnitaMisuraRif As String = "IDUnitaMisuraRif"

#End Region

#Region " Metodi per la gestione della Distinta Base "

    ''' <summary>
    ''' Ottiene l'elenco degli ID dei componenti della distinta base sulla base
    ''' del filtro e dell'ordinamento specificati.
    ''' </summary>
    ''' <param name="Filter">Filtro (vuoto = nessun filtro)</param>
    ''' <param name="Sort">Criterio di ordinamento (vuoto = nessun ordinamento)</param>
    ''' <returns></returns>
    Public Function GetItemIDs(Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As Long()

        ' Preparazione della query
        Dim CMD As String = String.Format("SELECT {0} FROM {1}", TableField_ID, TableName)
        ' Filter and Sort are appended as raw SQL against the table's columns. Blank or
        ' whitespace-only values are ignored.
        If Not String.IsNullOrWhiteSpace(Filter) Then CMD &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then CMD &= " ORDER BY " & Sort

        ' Eseguo la query 
        Dim IDs() As Long = {}
        Dim SDR = New MSSqlServer().ExecuteReader(CMD, _DBConn, CommandBehavior.SingleResult, 360)
        Do While SDR.Read
            ' IDs starts empty with upper bound -1, so each ReDim adds one slot and the new ID
            ' goes into it. After three rows the bounds are 0 to 2. No rows gives an empty
            ' array, not Nothing.
            ReDim Preserve IDs(IDs.GetUpperBound(0) + 1)
            IDs(IDs.GetUpperBound(0)) = CInt(SDR(TableField_ID))
        Loop
        SDR.Close()
        Return IDs

    End Function

    ''' <summary>
    ''' Ottiene il TimeStamp di un documento dato il suo ID
    ''' </summary>
    ''' <param name="IDArtDistinaBaseComp">ID del documento di cui occorre determinare il timestamp</param>
    ''' <returns>Timestamp o nothing se il documento non viene trovato od il suo valore vale Nothing</returns>
    Public Function GetItemTimeStamp(ByVal IDArtDistinaBaseComp As Long) As Object

        ' Costruzione della query
        Dim CMD As String = String.Format("SELECT TOP 1 TimeStampCol FROM {0} WHERE IDArtDistinaBaseComp = {1}", TableName, IDArtDistinaBaseComp)

        ' Ritorna il TimeStamp
        Return New MSSqlServer().ExecuteScalar(CMD, _DBConn)

    End Function

    ''' <summary>
    ''' Ottiene le propritè principali del compontne identificato dall'ID fornito
    ''' </summary>
    ''' <param name="IDArtDistinaBaseComp">ID del componente da leggere</param>
    ''' <returns>Struttura del documento</returns>
    Public Function GetItem(ByVal IDArtDistinaBaseComp As Long) As ArticoloDistintaBaseComponente

        ' Query di selezione
        Dim CMD As String = String.Format("SELECT * FROM {0} WHERE IDArtDistinaBaseComp = {1}", ViewName, IDArtDistinaBaseComp)

        ' Allocazione della classe
        Dim SDR As SqlDataReader = New MSSqlServer().ExecuteReader(CMD, _DBConn, CommandBehavior.SingleResult, 360)
        Dim Item As New ArticoloDistintaBaseComponente
        ' The defaults stay in place when no row matches, so a missing component comes back
        ' with ID = -1.
        Item.SetDefault()

        ' Provo a leggere la prima posizione
        If SDR.Read Then
            ' Every non-text column read below must be non-null in the view, since the
            ' conversions throw on DBNull.
            Item.ID = CLng(SDR(TableField_ID))
            Item.IDArtDistintaBase = CInt(SDR(TableField_IDArtDistintaBase))
            Item.IDCompDistintaBase = CInt(SDR(TableField_IDCompDistintaBase))
            Item.NumRiga = CInt(SDR(TableField_NumRiga))
            Item.IDUnitaMisura = CInt(SDR(TableField_IDUnitaMisura))
            Item.Quantita = CDec(SDR(TableField_Quantita))
            Item.Costo = CDec(SDR(TableField_Costo))
            Item.Fisso = CBool(SDR(TableField_FLFisso))
            ' Only Nota is trimmed. Descrizione and DescrTipo are kept exactly as the view
            ' returns them.
            Item.Nota = SDR(TableField_Nota).ToString.Trim
            Item.TimeStamp = SDR(TableField_TimeStampCol)
            Item.Descrizione = SDR(TableField_Descrizione).ToString
            Item.CodTipo = CType(SDR(TableField_CodTipo), ComponentiDistintaBase.Tipo)
            Item.DescrTipo = SDR(TableField_DescrTipo).ToString
            Item.PercScarto = CDec(SDR(TableField_PercScarto))
            Item.IDUnitaMisuraRif = CInt(SDR(TableField_IDUnitaMisuraRif))
        End If

        ' Chiudo il datareader
        SDR.Close()
        Return Item

    End Function

    ''' <summary>
    ''' Aggiunge un elemento della distinta base.
    ''' </summary>
    ''' <param name="Item">Elemento da aggiungere che viene restituito inizializzato con il numero del codice assegnato</param>
    ''' <remarks></remarks>
    Public Sub AddItem(ByRef Item As ArticoloDistintaBaseComponente)

        ' The last two arguments name the output parameters read back after execution as
        ' TimeStampFieldValue and IDFieldValue.
        Dim insSPP As New MSSqlServer.StoredProcedureProperty("uspInsArtDistintaBaseComp", "@" + TableField_TimeStampCol, "@IDArtDistintaBaseComp")
        insSPP.ParametersName = New String() {"@IDArtDistintaBase", "@IDCompDistintaBase", "@NumRiga", "@IDUnitaMisura", "@Quantita", "@Costo", "@FLFisso", "@Nota", "@" + TableField_TimeStampCol, "@IDArtDistintaBaseComp"}
        ' Values pair with ParametersName by position. Nothing and -1 only fill the timestamp
        ' and ID output parameters.
        insSPP.ParametersValue = New Object() {Item.IDArtDistintaBase, Item.IDCompDistintaBase, Item.NumRiga, Item.IDUnitaMisura, Item.Quantita, Item.Costo, Item.Fisso, Item.Nota, Nothing, -1}

        Call New MSSqlServer().ExecStoredProcedure(insSPP, _DBConn, Nothing, 360)
        ' The new key and timestamp go back into the ByRef item, so it can be updated or
        ' deleted next without being read again.
        Item.ID = CInt(insSPP.IDFieldValue)
        Item.TimeStamp = insSPP.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Aggiorna un elemento della distinta base.
    ''' </summary>
    ''' <param name="Item">Elemento da aggiornare e alla uscita con il timestamp corretto</param>
    ''' <remarks></remarks>
    Public Sub UpdItem(ByRef Item As ArticoloDistintaBaseComponente)

        ' An update returns only a new timestamp, so no ID output parameter is named.
        Dim updSPP As New MSSqlServer.StoredProcedureProperty("uspUpdArtDistintaBaseComp", "@" + TableField_TimeStampCol, Nothing)

        updSPP.ParametersName = New String() {"@IDArtDistintaBaseComp", "@IDArtDistintaBase", "@IDCompDistintaBase", "@NumRiga", "@IDUnitaMisura", "@Quantita", "@Costo", "@FLFisso", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        ' Item.TimeStamp is sent as @OriginalTimeStampCol, so the item must carry the
        ' timestamp from its last read, add or update.
        updSPP.ParametersValue = New Object() {Item.ID, Item.IDArtDistintaBase, Item.IDCompDistintaBase, Item.NumRiga, Item.IDUnitaMisura, Item.Quantita, Item.Costo, Item.Fisso, Item.Nota, Item.TimeStamp, Nothing}

        Call New MSSqlServer().ExecStoredProcedure(updSPP, _DBConn, Nothing, 360)
        ' Refreshing the timestamp lets a further update or delete on the same item pass the
        ' current value.
        Item.TimeStamp = updSPP.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Elimina un elemento della distinta base.
    ''' </summary>
    ''' <param name="Item">Elemento da eliminare</param>
    ''' <remarks></remarks>
    Public Sub DelItem(ByRef Item As ArticoloDistintaBaseComponente)

        Dim delSPP As New MSSqlServer.StoredProcedureProperty("uspDelArtDistintaBaseComp", Nothing, Nothing)
        delSPP.ParametersName = New String() {"@IDArtDistintaBaseComp", "@TimeStampCol"}
        ' The ID and the last known timestamp are the only inputs, and nothing is read back.
        delSPP.ParametersValue = New Object() {Item.ID, Item.TimeStamp}

        Call New MSSqlServer().ExecStoredProcedure(delSPP, _DBConn, Nothing, 360)
    End Sub

    ''' <summary>
    ''' Restituisce l'elenco degli elementi della treeview.
    ''' </summary>
    ''' <param name="Fields">Campi della tabella da caricare (tutti = nothing).</param>
    ''' <param name="Filter">Filtro sui documenti.</param>
    ''' <param name="Sort">Ordinamento</param>
    ''' <remarks></remarks>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable

        ' Formazione della query
        Dim CMD As String = "SELECT {0} FROM {1}"
        ' A Nothing or empty field list selects every column of the view.
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            CMD = String.Format(CMD, "*", ViewName)
        Else
            CMD = String.Format(CMD, String.Join(",", Fields), ViewName)
        End If
        ' Filter and Sort are inserted as raw SQL against the view's columns. Blank or
        ' whitespace-only values are ignored.
        If Not String.IsNullOrWhiteSpace(Filter) Then CMD &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then CMD &= " ORDER BY " & Sort

        ' Ritorno della datatable
        Return New MSSqlServer().GetDataTable(CMD, _DBConn, ArticoloDistintaBaseComponenti.TableField_ID, 360)
    End Function

    ''' <summary>
    ''' Costruisce uno schema vuoto della datatable utilizzata per il DataGrid
    ''' </summary>
    ''' <returns></returns>
    Public Function ItemListSchema() As DataTable
        ' The schema comes from the same view as ItemList, so its columns match an ItemList
        ' call with no field list.
        Return New MSSqlServer().GetTableSchema(ViewName, _DBConn, Nothing)
    End Function

    ''' <summary>
    ''' Verifica se l'elemento dichiarato è valido
    ''' </summary>
    ''' <param name="Item">Dati da analizzare</param>
    ''' <returns>Errore di campo obbligatorio</returns>
    ''' <remarks></remarks>
    Public Function CheckItem(ByRef Item As ArticoloDistintaBaseComponente) As CheckItemResult

        ' Verifica che sia stato valorizzato il codice dell'articolo componente
        If Item.IDCompDistintaBase = -1 Then Return CheckItemResult.IDComponenteDistintaBaseErrato

        ' Verifica che sia stato valorizzata la quantita del componente
        If Item.Quantita = 0 Then Return CheckItemResult.QuantitaObbligatoria

        ' Because the checks run in order, an item with neither component nor quantity reports
        ' IDComponenteDistintaBaseErrato. Only a quantity of exactly 0 is rejected.
        Return CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Converte una classe di dati dell'articolo in una riga della tabella
    ''' </summary>
    ''' <param name="Item"></param>
    ''' <param name="ItemRow"></param>
    ''' <remarks></remarks>
    Public Sub Item2DataRow(ByVal Item As ArticoloDistintaBaseComponente, ByRef ItemRow As DataRow, ByRef UnitaMisura As DataTable)
        ' The target row must already hold every column assigned here, including SiglaUM.
        ItemRow(TableField_ID) = Item.ID
        ItemRow(TableField_IDArtDistintaBase) = Item.IDArtDistintaBase
        ItemRow(TableField_IDCompDistintaBase) = Item.IDCompDistintaBase
        ItemRow(TableField_NumRiga) = Item.NumRiga
        ItemRow(TableField_IDUnitaMisura) = Item.IDUnitaMisura
        ItemRow(TableField_Quantita) = Item.Quantita
        ItemRow(TableField_Costo) = Item.Costo
        ItemRow(TableField_FLFisso) = Item.Fisso
        ItemRow(TableField_Nota) = Item.Nota
        ' The timestamp is not carried into the row, and DataRow2Item does not read it, so a
        ' rebuilt item has TimeStamp = Nothing.
        ItemRow(TableField_TimeStampCol) = DBNull.Value
        ItemRow(TableField_Descrizione) = Item.Descrizione
        ItemRow(TableField_CodTipo) = Item.CodTipo
        ItemRow(TableField_DescrTipo) = Item.DescrTipo
        ItemRow(TableField_PercScarto) = Item.PercScarto
        ' When no unit is chosen (-1), the SiglaUM cell also gets -1 and the unit table is not
        ' consulted.
        If Item.IDUnitaMisura.Equals(-1) Then
            ItemRow(TableField_SiglaUM) = -1
        Else
            ' Rows.Find searches by primary key, so UnitaMisura needs a key on the unit ID and
            ' a Sigla column, and the unit must be present in it.
            ItemRow(TableField_SiglaUM) = UnitaMisura.Rows.Find(Item.IDUnitaMisura).Item("Sigla").ToString
        End If

    End Sub

    ''' <summary>
    ''' Converte una riga di dati in un articolo
    ''' </summary>
    ''' <param name="ItemRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DataRow2Item(ByVal ItemRow As DataRow) As ArticoloDistintaBaseComponente
        Dim Item As ArticoloDistintaBaseComponente
        Item.SetDefault()
        ' Only table columns are read back. Descrizione, CodTipo, DescrTipo, PercScarto,
        ' IDUnitaMisuraRif and TimeStamp keep their SetDefault values. The ID, unit, quantity,
        ' cost and flag cells must be non-null.
        Item.ID = CLng(ItemRow(TableField_ID))
        Item.IDArtDistintaBase = CInt(ItemRow(TableField_IDArtDistintaBase))
        Item.IDCompDistintaBase = CInt(ItemRow(TableField_IDCompDistintaBase))
        Item.NumRiga = CInt(ItemRow(TableField_NumRiga))
        Item.IDUnitaMisura = CInt(ItemRow(TableField_IDUnitaMisura))
        Item.Quantita = CDec(ItemRow(TableField_Quantita))
        Item.Costo = CDec(ItemRow(TableField_Costo))
        Item.Fisso = CBool(ItemRow(TableField_FLFisso))
        Item.Nota = ItemRow(TableField_Nota).ToString.Trim
        Return Item
    End Function
#End Region

#Region " Metodi per l'accesso semplificato "

    ''' <summary>
    ''' Ottiene il numero delle posizioni presenti nell'archivio dati
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Count(Optional Filter As String = Nothing) As Integer
        ' The count runs against the table, not the view, so Filter must use table column
        ' names. A blank Filter counts every row.
        Dim CMD As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)
        If Not String.IsNullOrWhiteSpace(Filter) Then CMD &= " WHERE " & Filter

        Return CInt(New MSSqlServer().ExecuteScalar(CMD, _DBConn))
    End Function

#End Region


    ''' <summary>
    ''' The connection opened here is shared by every method of the instance until Dispose.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)

        ' Si connete al database 
        Dim DB As New MSSqlServer()
        _DBConn = DB.OpenDBConn(DBParams, 400, 120)

    End Sub

    ''' <summary>
    ''' No connection is opened here. InitDBConn must be called before any query method.
    ''' </summary>
    Public Sub New()

        _DBConn = Nothing


    End Sub
#Region " IDisposable Support "

    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' A connection that was never opened, or is already closed, is skipped. disposedValue
        ' is set regardless, so a second Dispose does nothing.
        If Not Me.disposedValue Then
            If disposing Then

                ' Chiude le connessioni col database
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
