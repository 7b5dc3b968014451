Imports System.Data.SqlClient
Imports TPCommonDB

''' <summary>
''' Articolo Distinta Base Vendita
''' </summary>
Public Class ArticoloDistinaBaseVendita
    Implements IDisposable

#Region " Dichiarazioni per la gestione del database "

    ''' <summary>
    ''' Connessione al database da utilizzare sempre per tutte le query del database
    ''' </summary>
    ''' <remarks></remarks>
    Private _DBConn As SqlConnection = Nothing

#End Region

#Region " Dichiarazioni per la gestione di ARTICOLO_DISTINTABASE "

    ''' <summary>
    ''' Nome della tabella della distinta base di vendita
    ''' </summary>
    Public Const TableName As String = "Articolo_DistintaBaseVend"
    ''' <summary>
    ''' Reads and lists query this view. Inserts, updates and deletes go through stored
    ''' procedures instead.
    ''' </summary>
    Public Const ViewName As String = "viewArticolo_DistintaBaseVend"

    ''' <summary>
    ''' Classe che definisce un componente della Distinta Base
    ''' </summary>
    Public Structure Componente
        ''' <summary>
        ''' ID della tabella Distinta base di vendita
        ''' </summary>
        ''' <remarks></remarks>
        Dim ID As Long

        ''' <summary>
        ''' ID della tabella Articolo
        ''' </summary>
        Dim IDArt As Integer

        ''' <summary>
        ''' ID dell'articolo componente 
        ''' </summary>
        Dim IDArtComponente As Integer

        ''' <summary>
        ''' Numero di riga del componente
        ''' </summary>
        Dim NumRiga As Integer

        ''' <summary>
        ''' Id della tabella UnitaMisura
        ''' </summary>
        Dim IDUnitaMisura As Integer

        ''' <summary>
        ''' Quantita di componenti necessari
        ''' </summary>
        Dim Quantita As Decimal

        ''' <summary>
        ''' note del componente della distinta base
        ''' </summary>
        Dim Nota As String

        ''' <summary>
        ''' TimeStamp del componente della distinta baase
        ''' </summary>
        Dim TimeStamp As Object

        ''' <summary>
        ''' Codice Articolo
        ''' </summary>
        Dim Codice As String

        ''' <summary>
        ''' Descrizione Articolo
        ''' </summary>
        Dim Descrizione As String

        '''<summary>
        '''Sigla Unità di Misura
        '''</summary>
        Dim SiglaUM As String

        ''' <summary>
        ''' Inizializzazione della struttura 
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub SetDefault()
            ' An ID of -1 marks a component not read from or saved to the database. GetItem
            ' leaves it at -1 when no row matches, and AddItem replaces it with the assigned
            ' key.
            Me.ID = -1
            Me.IDArt = -1
            Me.IDArtComponente = -1
            Me.NumRiga = -1
            Me.IDUnitaMisura = -1
            Me.Quantita = 0
            Me.Nota = String.Empty
            Me.TimeStamp = Nothing
            Me.Codice = String.Empty
            Me.Descrizione = String.Empty
            Me.SiglaUM = String.Empty
        End Sub
    End Structure

#End Region

#Region " Dichiarazione dei nomi delle colonne "

    ''' <summary>
    ''' Colonne della tabella [Articolo_DistintaBaseVend],
    ''' queste costanti identificano il nome della colonna all'interno della tabella, 
    ''' e possono essere utilizzate sia per costruire le query di interrogazione, sia
    ''' per esaminare i risultati di una query dalla collezione  Fields(...)
    ''' </summary>
    ''' <remarks></remarks>
    Public Const TableField_ID As String = "IDArtDistintaBaseVend"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_IDArtComponente As String = "IDArtComponente"
    Public Const TableField_NumRiga As String = "NumRiga"
    Public Const TableField_IDUnitaMisura As String = "IDUnitaMisura"
    Public Const TableField_Quantita As String = "Quantita"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_CodArt As String = "CodArt"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_SiglaUM As String = "SiglaUM"
    Public Const TableField_CodStatoArt As String = "CodStatoArt"

    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_Quantita As String = "Q.tà"
    Public Const CaptionField_SiglaUM As String = "U.M."


#End Region

#Region " Metodi per la gestione della Distinta Base "

    ''' <summary>
    ''' Ottiene l'ID del componente della distinta base sulla base del suo numero di riga
    ''' </summary>
    ''' <param name="NumRiga">Numero di riga</param>
    ''' <returns></returns>
    Public Function GetItemID(ByVal NumRiga As Integer) As Long

        ' The filter is on NumRiga alone and TOP 1 has no ORDER BY, so when several rows share
        ' the same row number, which ID comes back is not fixed.
        Dim CMD As String = String.Format("SELECT TOP 1 IDArtDistintaBaseVend FROM Articolo_DistintaBaseVend WHERE NumRiga = {0}", NumRiga)
        Dim IDField As Object = New MSSqlServer().ExecuteScalar(CMD, _DBConn)
        ' A Nothing scalar becomes -1, the same unassigned-ID value used by SetDefault.
        Return If(IDField Is Nothing, -1, CType(IDField, Long))

    End Function

    ''' <summary>
    ''' Ottiene le propritè principali del compontne identificato dall'ID fornito
    ''' </summary>
    ''' <param name="IDArtDistintaBase">ID del componente da leggere</param>
    ''' <returns>Struttura della posizione</returns>
    Public Function GetItem(ByVal IDArtDistintaBase As Long) As Componente

        ' Query di selezione
        Dim CMD As String = String.Format("SELECT * FROM {0} WHERE IDArtDistintaBaseVend = {1}", ViewName, IDArtDistintaBase)

        ' Allocazione della classe
        Dim SDR As SqlDataReader = New MSSqlServer().ExecuteReader(CMD, _DBConn, CommandBehavior.SingleResult, 360)
        Dim Item As New Componente
        ' The defaults stay in place when no row matches, so a caller recognises a missing
        ' component by ID = -1.
        Item.SetDefault()

        ' Provo a leggere la prima posizione
        If SDR.Read Then
            ' Only table columns are copied. Codice, Descrizione and SiglaUM keep their empty
            ' defaults on the returned item.
            Item.ID = CLng(SDR(TableField_ID))
            Item.IDArt = CInt(SDR(TableField_IDArt))
            Item.IDArtComponente = CInt(SDR(TableField_IDArtComponente))
            Item.NumRiga = CInt(SDR(TableField_NumRiga))
            Item.IDUnitaMisura = CInt(SDR(TableField_IDUnitaMisura))
            Item.Quantita = CDec(SDR(TableField_Quantita))
            ' ToString turns a DBNull note into an empty string before trimming.
            Item.Nota = SDR(TableField_Nota).ToString.Trim
            ' The timestamp is kept as a raw object so it can be passed back unchanged to
            ' UpdItem or DelItem.
            Item.TimeStamp = SDR(TableField_TimeStampCol)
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
    Public Sub AddItem(ByRef Item As Componente)

        ' The second and third arguments name the output parameters whose values are read back
        ' after execution as TimeStampFieldValue and IDFieldValue.
        Dim insSPP As New MSSqlServer.StoredProcedureProperty("uspInsDiBaVend", "@" + TableField_TimeStampCol, "@" + TableField_ID)
        insSPP.ParametersName = New String() {"@IDArt", "@IDArtComponente", "@NumRiga", "@IDUnitaMisura", "@Quantita", "@Nota", "@" + TableField_TimeStampCol, "@" + TableField_ID}
        ' Values pair with ParametersName by position. Nothing and -1L only fill the two
        ' output parameters.
        insSPP.ParametersValue = New Object() {Item.IDArt, Item.IDArtComponente, Item.NumRiga, Item.IDUnitaMisura, Item.Quantita, Item.Nota, Nothing, -1L}

        Call New MSSqlServer().ExecStoredProcedure(insSPP, _DBConn, Nothing, 360)
        ' The new key and timestamp are written back into the ByRef item, so the same item can
        ' be updated or deleted next without being read again.
        Item.ID = CInt(insSPP.IDFieldValue)
        Item.TimeStamp = insSPP.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Aggiorna un elemento della distinta base.
    ''' </summary>
    ''' <param name="Item">Elemento da aggiornare e alla uscita con il timestamp corretto</param>
    ''' <remarks></remarks>
    Public Sub UpdItem(ByRef Item As Componente)

        ' An update returns only a new timestamp, so no ID output parameter is named.
        Dim updSPP As New MSSqlServer.StoredProcedureProperty("uspUpdDiBaVend", "@" + TableField_TimeStampCol, Nothing)
        updSPP.ParametersName = New String() {"@" + TableField_ID, "@IDArt", "@" + TableField_IDArtComponente, "@" + TableField_NumRiga, "@" + TableField_IDUnitaMisura, "@" + TableField_Quantita, "@" + TableField_Nota, "@OriginalTimeStampCol", "@TimeStampCol"}
        ' Item.TimeStamp goes in as @OriginalTimeStampCol, so the item must carry the
        ' timestamp from its last read, add or update.
        updSPP.ParametersValue = New Object() {Item.ID, Item.IDArt, Item.IDArtComponente, Item.NumRiga, Item.IDUnitaMisura, Item.Quantita, Item.Nota, Item.TimeStamp, Nothing}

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
    Public Sub DelItem(ByRef Item As Componente)

        ' Deletion has no output parameters. The ID and the last known timestamp are the only
        ' inputs.
        Dim delSPP As New MSSqlServer.StoredProcedureProperty("uspDelDiBaVend", Nothing, Nothing)
        delSPP.ParametersName = New String() {"@" + TableField_ID, "@" + TableField_TimeStampCol}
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
        ' Filter and Sort are inserted as raw SQL after WHERE and ORDER BY, so they must be
        ' valid expressions over the view's columns. Blank or whitespace-only values are
        ' ignored.
        If Not String.IsNullOrWhiteSpace(Filter) Then CMD &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then CMD &= " ORDER BY " & Sort

        ' Ritorno della datatable
        Return New MSSqlServer().GetDataTable(CMD, _DBConn, TableField_ID, 360)
    End Function

    ''' <summary>
    ''' Converte una classe di dati dell'articolo in una riga della tabella
    ''' </summary>
    ''' <param name="Item"></param>
    ''' <param name="ItemRow"></param>
    ''' <remarks></remarks>
    Public Shared Sub Item2DataRow(ByVal Item As Componente, ByRef ItemRow As DataRow)
        ' The target row must already contain every column assigned here, including Codice,
        ' Descrizione and SiglaUM.
        ItemRow(TableField_ID) = Item.ID

        ItemRow(TableField_IDArt) = Item.IDArt
        ItemRow(TableField_IDArtComponente) = Item.IDArtComponente
        ItemRow(TableField_NumRiga) = Item.NumRiga
        ItemRow(TableField_IDUnitaMisura) = Item.IDUnitaMisura
        ItemRow(TableField_Quantita) = Item.Quantita
        ItemRow(TableField_Nota) = Item.Nota
        ' The timestamp is not carried into the row, and DataRow2Item does not read it either,
        ' so an item rebuilt from a row has TimeStamp = Nothing.
        ItemRow(TableField_TimeStampCol) = DBNull.Value
        ItemRow("Codice") = Item.Codice
        ItemRow("Descrizione") = Item.Descrizione
        ItemRow(TableField_SiglaUM) = Item.SiglaUM
    End Sub

    ''' <summary>
    ''' Converte una riga di dati in un articolo
    ''' </summary>
    ''' <param name="ItemRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow) As Componente
        Dim Item As Componente
        ' SetDefault gives a value to the fields not read from the row, such as TimeStamp.
        Item.SetDefault()
        ' The ID, NumRiga, unit and Quantita cells must be non-null, because CLng, CInt and
        ' CDec throw on DBNull.
        Item.ID = CLng(ItemRow(TableField_ID))
        Item.IDArt = CInt(ItemRow(TableField_IDArt))
        Item.IDArtComponente = CInt(ItemRow(TableField_IDArtComponente))
        Item.NumRiga = CInt(ItemRow(TableField_NumRiga))
        Item.IDUnitaMisura = CInt(ItemRow(TableField_IDUnitaMisura))
        Item.Quantita = CDec(ItemRow(TableField_Quantita))
        Item.Nota = ItemRow(TableField_Nota).ToString.Trim
        Item.Codice = ItemRow("Codice").ToString.Trim
        Item.Descrizione = ItemRow("Descrizione").ToString.Trim
        Item.SiglaUM = ItemRow(TableField_SiglaUM).ToString.Trim
        Return Item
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

#Region " IDisposable Support "

    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The connection is closed and released whatever its state. disposedValue is set in
        ' every case, so later calls do nothing.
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
