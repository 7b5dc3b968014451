' Reads and writes scale-code rows for articles in SQL Server, one record per code and scale
' counter, through one connection that the constructor or InitDBConn opens and every method then
' shares. Rows come back from a view into the ArticoloCodiceBilancia structure or a DataTable, and
' go out through insert, update and delete stored procedures. Each save passes the row's timestamp
' in and reads the new one back, so an item must keep the timestamp from its last read or save.
' Item2DataRow and DataRow2Item move the same fields between the structure and a grid row, and
' fill display columns from lookup tables the caller supplies.
Imports System.Data.SqlClient
Imports TPCommon

Public Class ArticoloCodiciBilancia
    Implements IDisposable

#Region "Enum"
    ''' <summary>
    ''' Numeric values are what reach the database and DataRows, because every write turns them into
    ''' decimal strings with ToString("D").
    ''' </summary>
    Enum TipoArtCodBilancia
        VenditaPeso = 1
        VenditaCorpo = 2
    End Enum

    ''' <summary>
    ''' Written as numbers, so VenditaPeso becomes "1" and Variato becomes "1" too. Item2DataRow
    ''' looks up a description for every value except Nessuno (0), which gets an empty string.
    ''' </summary>
    Enum CodStato
        Nessuno = 0
        Variato = 1
        DaCancellare = 2
        Cancellato = 3
        [Nuovo] = 4
        VarNonApplicata = 98
        VarApplicata = 99
    End Enum
#End Region

#Region "Structure"
    ''' <summary>
    ''' One row of the table as a value type, so it is copied on assignment; methods that must hand
    ''' back a new ID or timestamp take it ByRef. A structure created with New holds 0 in its
    ''' numbers and Nothing in its strings, which is why callers run SetDefault first.
    ''' </summary>
    Structure ArticoloCodiceBilancia
        Dim ID As Integer
        Dim IDArt As Integer
        Dim IDArtCodCassa As Integer
        Dim CodStato As CodStato
        Dim IDBancoBilancia As Integer
        Dim CodTipo As TipoArtCodBilancia
        Dim Codice As String
        Dim CodTasto As Short
        Dim Descrizione As String
        Dim Prezzo As Decimal
        Dim ScontoVal As Decimal
        Dim GGConservazione As Short
        Dim CodLayout As Short
        Dim Tara As Decimal
        Dim Etichetta1 As String
        Dim Etichetta2 As String
        Dim Etichetta3 As String
        Dim Etichetta4 As String
        Dim Etichetta5 As String
        Dim Etichetta6 As String
        Dim Etichetta7 As String
        Dim Etichetta8 As String
        Dim Etichetta9 As String
        Dim Etichetta10 As String
        Dim FLTracciabilita As Boolean
        Dim Varieta As String
        Dim Origine As String
        Dim Categoria As String
        Dim Calibro As String
        Dim Nota As String
        ''' <summary>
        ''' Row-version value from TimeStampCol. GetItem, AddItem and UpdItem fill it, and
        ''' DataRow2Item leaves it Nothing, while UpdItem and DelItem send it back to their
        ''' procedures.
        ''' </summary>
        Dim TimeStamp As Object

        ''' <summary>
        ''' Marks an unsaved record: every ID becomes -1, the value CheckItem treats as "no scale
        ''' counter" and the value GetItemID and GetItemIDArt return on no match. Strings become
        ''' empty instead of Nothing.
        ''' </summary>
        Public Sub SetDefault()
            Me.ID = -1
            Me.IDArt = -1
            Me.IDArtCodCassa = -1
            Me.CodStato = CodStato.Nessuno
            Me.IDBancoBilancia = -1
            Me.CodTipo = TipoArtCodBilancia.VenditaPeso
            Me.Codice = String.Empty
            Me.CodTasto = 0
            Me.Descrizione = String.Empty
            Me.Prezzo = 0
            Me.ScontoVal = 0
            Me.GGConservazione = 0
            Me.CodLayout = 0
            Me.Tara = 0
            Me.Etichetta1 = String.Empty
            Me.Etichetta2 = String.Empty
            Me.Etichetta3 = String.Empty
            Me.Etichetta4 = String.Empty
            Me.Etichetta5 = String.Empty
            Me.Etichetta6 = String.Empty
            Me.Etichetta7 = String.Empty
            Me.Etichetta8 = String.Empty
            Me.Etichetta9 = String.Empty
            Me.Etichetta10 = String.Empty
            Me.FLTracciabilita = False
            Me.Varieta = String.Empty
            Me.Origine = String.Empty
            Me.Categoria = String.Empty
            Me.Calibro = String.Empty
            Me.Nota = String.Empty
            Me.TimeStamp = Nothing
        End Sub
    End Structure
#End Region

#Region "Fields"
    ''' <summary>
    ''' Direct reads and counts by code use the table, and full reads, lists and Count use the view.
    ''' A Filter passed to GetItemIDs can only name table columns, while filters for ItemList and
    ''' Count can use view columns.
    ''' </summary>
    Public Const TableName As String = "Articolo_CodiciBilancia"
    Public Const ViewName As String = "viewArticolo_CodiciBilancia"

    Public Const TableField_ID As String = "IDArtCodBilancia"
    Public Const TableField_IDArt As String = "IDart"
    Public Const TableField_IDArtCodCassa As String = "IDArtCodCassa"
    Public Const TableField_CodStato As String = "CodStato"
    Public Const TableField_IDBancoBilancia As String = "IDBancoBilancia"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_CodTasto As String = "CodTasto"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_Prezzo As String = "Prezzo"
    Public Const TableField_ScontoVal As String = "ScontoVal"
    Public Const TableField_GGConservazione As String = "GGConservazione"
    Public Const TableField_CodLayout As String = "CodLayout"
    Public Const TableField_Tara As String = "Tara"
    Public Const TableField_Etichetta1 As String = "Etichetta1"
    Public Const TableField_Etichetta2 As String = "Etichetta2"
    Public Const TableField_Etichetta3 As String = "Etichetta3"
    Public Const TableField_Etichetta4 As String = "Etichetta4"
    Public Const TableField_Etichetta5 As String = "Etichetta5"
    Public Const TableField_Etichetta6 As String = "Etichetta6"
    Public Const TableField_Etichetta7 As String = "Etichetta7"
    Public Const TableField_Etichetta8 As String = "Etichetta8"
    Public Const TableField_Etichetta9 As String = "Etichetta9"
    Public Const TableField_Etichetta10 As String = "Etichetta10"
    Public Const TableField_FLTracciabilita As String = "FLTracciabilita"
    Public Const TableField_Varieta As String = "Varieta"
    Public Const TableField_Origine As String = "Origine"
    Public Const TableField_Categoria As String = "Categoria"
    Public Const TableField_Calibro As String = "Calibro"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    ''' <summary>
    ''' Columns that exist only in the view. Item2DataRow fills DescrStato, DescrTipo and
    ''' DescrBancoBilancia on a grid row itself, so a new row shows them before it is saved and read
    ''' back.
    ''' </summary>
    Public Const TableField_DescrStato As String = "DescrStato"
    Public Const TableField_DescrTipo As String = "DescrTipo"
    Public Const TableField_DescrBancoBilancia As String = "DescrBancoBilancia"

    Public Const TableField_CodStatoArt As String = "CodStatoArt"
    Public Const TableField_NumBancoBilancia As String = "NumBancoBilancia"
    Public Const TableField_ArtCodiceCassa As String = "ArtCodiceCassa"

    Public Const TableField_CodArt As String = "CodArt"

#End Region

    ''' <summary>
    ''' True only when no row has this code on this scale counter. Quotes are doubled first, so O'1
    ''' is queried as 'O''1'. When checking an item that is already saved, its own row counts too,
    ''' so the result is False.
    ''' </summary>
    Public Function CheckUniqueItemCod(ByVal Codice As String, ByVal IDBancoBilancia As Integer) As Boolean
        CheckUniqueItemCod = False

        Dim sqlQuery As String = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}' AND IDBancoBilancia = {2}", TableName, Replace(Codice, "'", "''"), IDBancoBilancia)
        ' The helper object carries no state; every query runs on the shared _DBConn, which must
        ' already be open.
        Dim SQLServer As New TPCommonDB.MSSqlServer
        If CInt(SQLServer.ExecuteScalar(sqlQuery, _DBConn)).Equals(0) Then CheckUniqueItemCod = True
    End Function

    ''' <summary>
    ''' Opens the shared connection for an instance built with the parameterless constructor, with
    ''' the same arguments the other constructor uses. Call it before any other method.
    ''' </summary>
    Public Sub InitDBConn(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)
        Dim SQLServer As New TPCommonDB.MSSqlServer
        _DBConn = SQLServer.OpenDBConn(DBParams, 400, 120)
    End Sub

    ''' <summary>
    ''' Code and scale counter together pick one row, the same pair CheckUniqueItemCod tests and
    ''' ItemList passes as its key columns. When the scalar call gives back Nothing, the result
    ''' stays -1.
    ''' </summary>
    Public Function GetItemID(ByVal Codice As String, ByVal IDBancoBilancia As Integer) As Integer
        GetItemID = -1

        Dim SQLServer As New TPCommonDB.MSSqlServer
        Dim sqlQuery As String = String.Format("SELECT {0} FROM {1} WHERE Codice = '{2}' AND IDBancoBilancia = {3}", TableField_ID, TableName, Replace(Codice, "'", "''"), IDBancoBilancia)
        Dim Obj As Object = SQLServer.ExecuteScalar(sqlQuery, _DBConn)
        If Obj IsNot Nothing Then GetItemID = CInt(Obj)

    End Function

    ''' <summary>
    ''' Filter and Sort are appended as raw SQL text after WHERE and ORDER BY, against the table
    ''' rather than the view. Blank or whitespace-only values add nothing.
    ''' </summary>
    Public Function GetItemIDs(Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As Integer()
        'Ritorna la lista ID

        Dim sSQL As String = String.Format("SELECT {0} FROM {1}", TableField_ID, TableName)
        If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then sSQL &= " ORDER BY " & Sort
        ' Starts as an empty array with upper bound -1, so zero rows return an empty array and
        ' never Nothing.
        GetItemIDs = {}

        Dim SQLServer As New TPCommonDB.MSSqlServer

        Dim DBReader As SqlDataReader = SQLServer.ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)
        While DBReader.Read
            ' Grows the array by one for each row. On the first row the upper bound goes from -1
            ' to 0 and the ID is stored at index 0; after three rows the length is 3.
            ReDim Preserve GetItemIDs(GetItemIDs.GetUpperBound(0) + 1)
            GetItemIDs.SetValue(CInt(DBReader(TableField_ID)), GetItemIDs.GetUpperBound(0))
        End While
        DBReader.Close()

    End Function

    ''' <summary>
    ''' Chains the two lookups. An unknown code gives ID -1, so the second query asks for ID -1, and
    ''' when no row has that ID the caller gets the SetDefault record.
    ''' </summary>
    Public Function GetItem(ByVal Codice As String, ByVal IDBancoBilancia As Integer) As ArticoloCodiceBilancia
        GetItem = GetItem(GetItemID(Codice, IDBancoBilancia))
    End Function

    ''' <summary>
    ''' Reads every column from the view by name. Starting from SetDefault means a missing row
    ''' returns ID -1 and empty strings rather than raising an error, so callers test ID to tell
    ''' whether the row was found.
    ''' </summary>
    Public Function GetItem(ByVal IDArtCodBilancia As Integer) As ArticoloCodiceBilancia
        'Ritorna le info del iArticoloCodiceBilancia

        Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE IDArtCodBilancia = {1}", ViewName, IDArtCodBilancia)

        Dim SQLServer As New TPCommonDB.MSSqlServer
        Dim DBReader As SqlDataReader = SQLServer.ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)
        GetItem = New ArticoloCodiceBilancia
        GetItem.SetDefault()
        Using DBReader
            If DBReader.Read Then
                With GetItem
                    .ID = CInt(DBReader(TableField_ID))
                    .IDArt = CInt(DBReader(TableField_IDArt))
                    .IDArtCodCassa = CInt(DBReader(TableField_IDArtCodCassa))
                    ' The integer read is assigned straight to the enum field, so a database value
                    ' with no matching enum member is kept as a bare number.
                    .CodStato = CInt(DBReader(TableField_CodStato))
                    .IDBancoBilancia = CInt(DBReader(TableField_IDBancoBilancia))
                    .CodTipo = CInt(DBReader(TableField_CodTipo))
                    .Codice = DBReader(TableField_Codice).ToString
                    .CodTasto = CShort(DBReader(TableField_CodTasto))
                    .Descrizione = DBReader(TableField_Descrizione).ToString
                    .Prezzo = CDec(DBReader(TableField_Prezzo))
                    .ScontoVal = CDec(DBReader(TableField_ScontoVal))
                    .GGConservazione = CShort(DBReader(TableField_GGConservazione))
                    .CodLayout = CShort(DBReader(TableField_CodLayout))
                    .Tara = CDec(DBReader(TableField_Tara))
                    .Etichetta1 = DBReader(TableField_Etichetta1).ToString
                    .Etichetta2 = DBReader(TableField_Etichetta2).ToString
                    .Etichetta3 = DBReader(TableField_Etichetta3).ToString
                    .Etichetta4 = DBReader(TableField_Etichetta4).ToString
                    .Etichetta5 = DBReader(TableField_Etichetta5).ToString
                    .Etichetta6 = DBReader(TableField_Etichetta6).ToString
                    .Etichetta7 = DBReader(TableField_Etichetta7).ToString
                    .Etichetta8 = DBReader(TableField_Etichetta8).ToString
                    .Etichetta9 = DBReader(TableField_Etichetta9).ToString
                    .Etichetta10 = DBReader(TableField_Etichetta10).ToString
                    .FLTracciabilita = CBool(DBReader(TableField_FLTracciabilita))
                    .Varieta = DBReader(TableField_Varieta).ToString
                    .Origine = DBReader(TableField_Origine).ToString
                    .Categoria = DBReader(TableField_Categoria).ToString
                    .Calibro = DBReader(TableField_Calibro).ToString
                    .Nota = DBReader(TableField_Nota).ToString
                    ' The raw object is kept unconverted so it can be sent back unchanged to the
                    ' update and delete procedures.
                    .TimeStamp = DBReader(TableField_TimeStampCol)
                End With

            End If
            DBReader.Close()
        End Using
    End Function

    ''' <summary>
    ''' Inserts the record and writes the new ID and timestamp back into the caller's variable,
    ''' which is why Item is ByRef. A log line records the scale counter and code before the call.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArticoloCodiceBilancia)
        'Aggiunge ArticoloCodiceBilancia
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Logger, String.Format("Insert Codice Bilancia: '{0} - {1}'", Item.IDBancoBilancia, Item.Codice), Nothing, Nothing)

        ' The constructor names the timestamp and ID parameters; after execution their values come
        ' back in TimeStampFieldValue and IDFieldValue.
        Dim sp As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspInsArtCodBilancia", "@" & TableField_TimeStampCol, "@" & TableField_ID)
        ' Names and values are matched by position, so a new column must go into both arrays at
        ' the same index. Each array has 31 entries, with the timestamp and ID last.
        sp.ParametersName = {"@IDArt", "@" & TableField_IDArtCodCassa, "@" & TableField_CodStato, "@" & TableField_IDBancoBilancia, "@" & TableField_CodTipo, "@" & TableField_Codice, "@" & _
                             TableField_CodTasto, "@" & TableField_Descrizione, "@" & TableField_Prezzo, "@" & TableField_ScontoVal, "@" & TableField_GGConservazione, "@" & _
                             TableField_CodLayout, "@" & TableField_Tara, "@" & TableField_Etichetta1, "@" & TableField_Etichetta2, "@" & TableField_Etichetta3, "@" & _
                             TableField_Etichetta4, "@" & TableField_Etichetta5, "@" & TableField_Etichetta6, "@" & TableField_Etichetta7, "@" & TableField_Etichetta8, "@" & _
                             TableField_Etichetta9, "@" & TableField_Etichetta10, "@" & TableField_FLTracciabilita, "@" & TableField_Varieta, "@" & TableField_Origine, "@" & TableField_Categoria, _
                             "@" & TableField_Calibro, "@" & TableField_Nota, "@" & TableField_TimeStampCol, "@" & TableField_ID}
        ' The final Nothing and -1 fill the timestamp and ID slots, whose values are read back
        ' after execution. Enums go in as decimal strings through ToString("D").
        sp.ParametersValue = {Item.IDArt, Item.IDArtCodCassa, Item.CodStato.ToString("D"), Item.IDBancoBilancia, Item.CodTipo.ToString("D"), Item.Codice, Item.CodTasto, Item.Descrizione, Item.Prezzo, Item.ScontoVal, Item.GGConservazione, Item.CodLayout, _
                              Item.Tara, Item.Etichetta1, Item.Etichetta2, Item.Etichetta3, Item.Etichetta4, Item.Etichetta5, Item.Etichetta6, Item.Etichetta7, Item.Etichetta8, Item.Etichetta9, Item.Etichetta10, Item.FLTracciabilita, Item.Varieta, _
                              Item.Origine, Item.Categoria, Item.Calibro, Item.Nota, Nothing, -1}

        Dim SQLServer As New TPCommonDB.MSSqlServer
        SQLServer.ExecStoredProcedure(sp, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.None, 360)
        Item.ID = CInt(sp.IDFieldValue)
        Item.TimeStamp = sp.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As ArticoloCodiceBilancia)
        'Aggiorna ArticoloCodiceBilancia

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Logger, String.Format("Update Codice Bilancia: '{0}' Banco ID: '{1}'", Item.Codice, Item.IDBancoBilancia), Nothing, Nothing)

        ' Only a timestamp parameter is named here, because the ID already exists and is sent as
        ' an input.
        Dim sp As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspUpdArtCodBilancia", "@" & TableField_TimeStampCol, Nothing)
        sp.ParametersName = {"@" & TableField_ID, "@IDArt", "@" & TableField_IDArtCodCassa, "@" & TableField_CodStato, "@" & TableField_IDBancoBilancia, "@" & TableField_CodTipo, "@" & TableField_Codice, "@" & _
                             TableField_CodTasto, "@" & TableField_Descrizione, "@" & TableField_Prezzo, "@" & TableField_ScontoVal, "@" & TableField_GGConservazione, "@" & _
                             TableField_CodLayout, "@" & TableField_Tara, "@" & TableField_Etichetta1, "@" & TableField_Etichetta2, "@" & TableField_Etichetta3, "@" & _
                             TableField_Etichetta4, "@" & TableField_Etichetta5, "@" & TableField_Etichetta6, "@" & TableField_Etichetta7, "@" & TableField_Etichetta8, "@" & _
                             TableField_Etichetta9, "@" & TableField_Etichetta10, "@" & TableField_FLTracciabilita, "@" & TableField_Varieta, "@" & TableField_Origine, "@" & TableField_Categoria, _
                             "@" & TableField_Calibro, "@" & TableField_Nota, "@OriginalTimeStampCol", "@" & TableField_TimeStampCol}
        ' Same positional pairing as the names above: ID first, then the fields, then the old
        ' timestamp and Nothing for the new one.
        sp.ParametersValue = {Item.ID, Item.IDArt, Item.IDArtCodCassa, Item.CodStato.ToString("D"), Item.IDBancoBilancia, Item.CodTipo.ToString("D"), Item.Codice, Item.CodTasto, Item.Descrizione, Item.Prezzo, Item.ScontoVal, Item.GGConservazione, Item.CodLayout, _
                              Item.Tara, Item.Etichetta1, Item.Etichetta2, Item.Etichetta3, Item.Etichetta4, Item.Etichetta5, Item.Etichetta6, Item.Etichetta7, Item.Etichetta8, Item.Etichetta9, Item.Etichetta10, Item.FLTracciabilita, Item.Varieta, Item.Origine, _
                              Item.Categoria, Item.Calibro, Item.Nota, Item.TimeStamp, Nothing}

        Dim SQLServer As New TPCommonDB.MSSqlServer
        SQLServer.ExecStoredProcedure(sp, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.None, 360)
        Item.TimeStamp = sp.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Deletes by ID, sending the item's timestamp along. An item built by DataRow2Item has Nothing
    ''' there, so it must be read again with GetItem before it can be passed here.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ArticoloCodiceBilancia)
        'Elimina ArticoloCodiceBilancia

        Dim sp As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspDelArtCodBilancia", Nothing, Nothing)
        sp.ParametersName = {"@" & TableField_ID, "@" & TableField_TimeStampCol}
        sp.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim SQLServer As New TPCommonDB.MSSqlServer
        SQLServer.ExecStoredProcedure(sp, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Builds the query in the order SELECT, WHERE, ORDER BY. For example Fields
    ''' {"Codice","Prezzo"}, Filter "CodStato = 1" and Sort "Codice" give "SELECT Codice,Prezzo FROM
    ''' viewArticolo_CodiciBilancia WHERE CodStato = 1 ORDER BY Codice".
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        'Ritorna la lista di ArticoloCodiceBilancia coerente con i filtri

        Dim sSQL As String = "SELECT {0} FROM {1}"
        ' Nothing and an empty array both select every view column.
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            sSQL = String.Format(sSQL, "*", ViewName)
        Else
            sSQL = String.Format(sSQL, String.Join(",", Fields), ViewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then sSQL &= " ORDER BY " & Sort

        ' Codice and IDBancoBilancia are handed over as the table's key columns, the pair that
        ' identifies one row elsewhere in this class.
        Return (New TPCommonDB.MSSqlServer).GetDataTable(sSQL, _DBConn, {TableField_Codice, TableField_IDBancoBilancia}, 360)

    End Function

    ''' <summary>
    ''' Returns the view's column layout without its rows, for example to prepare a grid that
    ''' Item2DataRow will fill.
    ''' </summary>
    Public Function ItemListSchema() As DataTable
        'Ritorna lo schema di ArticoloCodiceBilancia

        Return (New TPCommonDB.MSSqlServer).GetTableSchema(ViewName, _DBConn, Nothing)
    End Function

    ''' <summary>
    ''' Leaves the status change to the stored procedure. Only the ID is sent and no timestamp is
    ''' checked here, so an item held in memory keeps its old CodStato and TimeStamp until it is
    ''' read again.
    ''' </summary>
    Public Sub ResetCodStato(ByVal IDArtCodBilancia As Integer)
        'Resetta codice stato

        Dim sp As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspResetCodStatoArticoloCodiceBilancia", Nothing, Nothing)
        sp.ParametersName = {"@IDArtCodBilancia"}
        sp.ParametersValue = {IDArtCodBilancia}

        Dim SQLServer As New TPCommonDB.MSSqlServer
        SQLServer.ExecStoredProcedure(sp, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Joins each detail line of the given header whose CodTipoEntitaAnag is 2 through viewArticolo
    ''' to all scale codes of that article. A line whose article has three codes therefore yields
    ''' three rows.
    ''' </summary>
    Public Function ItemListOfferta(ByVal IDOffertaTestata As Long) As DataTable
        'Ritorna la lista di Codici Bilancia di un offerta

        Dim sSQL As String = "SELECT OffertaDettaglio.IDOffertaDettaglio, viewArticolo_CodiciBilancia.* " & _
                             "FROM OffertaDettaglio " & _
                             "INNER JOIN viewArticolo ON viewArticolo.IDArt = OffertaDettaglio.IDEntitaAnag " & _
                             "INNER JOIN viewArticolo_CodiciBilancia ON viewArticolo_CodiciBilancia.IDArt = viewArticolo.IDArt " & _
                             "WHERE(IDOffertaTestata = {0} And CodTipoEntitaAnag = 2)"

        ' The header ID is a Long formatted into the text, so only a number can enter the query
        ' here.
        sSQL = String.Format(sSQL, IDOffertaTestata)

        ' Detail ID plus scale-code ID is the key, because one detail line repeats once for each
        ' of its article's codes.
        Return (New TPCommonDB.MSSqlServer).GetDataTable(sSQL, _DBConn, {"IDOffertaDettaglio", TableField_ID}, 360)
    End Function

    ''' <summary>
    ''' Returns every row of a view dedicated to changes from running offers, with the same
    ''' two-column key as ItemListOfferta.
    ''' </summary>
    Public Function ItemListVariazioniOfferte() As DataTable
        'Ritorna la lista di variazioni a Codici Bilancia di Offerte in corso

        Return (New TPCommonDB.MSSqlServer).GetDataTable("SELECT * FROM viewArticolo_CodiciBilancia_VariazioniOfferte", _DBConn, {"IDOffertaDettaglio", TableField_ID}, 360)
    End Function

    Public Enum CheckItemResult
        OK
        CodiceObbligatorio
        CodiceNonNumerico
        ArticoloGiaAssociato
        BancoBilanciaObbligatorio
    End Enum
    ''' <summary>
    ''' Checks in a fixed order and returns the first problem found. An empty code gives
    ''' CodiceObbligatorio, "12A" gives CodiceNonNumerico, and "123" with IDBancoBilancia -1 gives
    ''' BancoBilanciaObbligatorio. Uniqueness is not tested here; CheckUniqueItemCod does that.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ArticoloCodiceBilancia) As CheckItemResult

        If String.IsNullOrEmpty(Item.Codice) Then
            CheckItem = CheckItemResult.CodiceObbligatorio
            Exit Function
        ElseIf Not IsNumeric(Item.Codice) Then
            CheckItem = CheckItemResult.CodiceNonNumerico
            Exit Function
        ElseIf Item.IDBancoBilancia.Equals(-1) Then
            CheckItem = CheckItemResult.BancoBilanciaObbligatorio
            Exit Function
        End If

        CheckItem = CheckItemResult.OK

    End Function

    ''' <summary>
    ''' Copies the item into an existing grid row, then fills the three description columns from
    ''' lookup tables the caller supplies. Each table must have a row for the item's type, its
    ''' non-zero status and its scale counter; otherwise indexing the empty Select result raises an
    ''' error.
    ''' </summary>
    Public Sub Item2DataRow(ByVal Item As ArticoloCodiceBilancia, ByRef ItemRow As DataRow, ByVal TipoCodiceBilancia As DataTable, ByVal StatoCodiceBilancia As DataTable, ByVal BanchiBilancia As DataTable)
        With Item
            ItemRow.Item(TableField_ID) = .ID
            ItemRow.Item(TableField_IDArt) = .IDArt
            ItemRow.Item(TableField_IDArtCodCassa) = .IDArtCodCassa
            ItemRow.Item(TableField_CodStato) = .CodStato.ToString("D")
            ItemRow.Item(TableField_IDBancoBilancia) = .IDBancoBilancia
            ItemRow.Item(TableField_CodTipo) = .CodTipo.ToString("D")
            ItemRow.Item(TableField_Codice) = .Codice
            ItemRow.Item(TableField_CodTasto) = .CodTasto
            ItemRow.Item(TableField_Descrizione) = .Descrizione
            ItemRow.Item(TableField_Prezzo) = .Prezzo
            ItemRow.Item(TableField_ScontoVal) = .ScontoVal
            ItemRow.Item(TableField_GGConservazione) = .GGConservazione
            ItemRow.Item(TableField_CodLayout) = .CodLayout
            ItemRow.Item(TableField_Tara) = .Tara
            ItemRow.Item(TableField_Etichetta1) = .Etichetta1
            ItemRow.Item(TableField_Etichetta2) = .Etichetta2
            ItemRow.Item(TableField_Etichetta3) = .Etichetta3
            ItemRow.Item(TableField_Etichetta4) = .Etichetta4
            ItemRow.Item(TableField_Etichetta5) = .Etichetta5
            ItemRow.Item(TableField_Etichetta6) = .Etichetta6
            ItemRow.Item(TableField_Etichetta7) = .Etichetta7
            ItemRow.Item(TableField_Etichetta8) = .Etichetta8
            ItemRow.Item(TableField_Etichetta9) = .Etichetta9
            ItemRow.Item(TableField_Etichetta10) = .Etichetta10
            ItemRow.Item(TableField_FLTracciabilita) = .FLTracciabilita
            ItemRow.Item(TableField_Varieta) = .Varieta
            ItemRow.Item(TableField_Origine) = .Origine
            ItemRow.Item(TableField_Categoria) = .Categoria
            ItemRow.Item(TableField_Calibro) = .Calibro
            ItemRow.Item(TableField_Nota) = .Nota
            ' The row never carries a timestamp; code that needs one for UpdItem or DelItem must
            ' get it from GetItem.
            ItemRow.Item(TableField_TimeStampCol) = DBNull.Value

            ' Lookup tables use Codice as the numeric key, so type VenditaCorpo filters with
            ' "Codice = 2".
            ItemRow.Item(TableField_DescrTipo) = TipoCodiceBilancia.Select(TableField_Codice & " = " & .CodTipo.ToString("D"))(0).Item(TableField_Descrizione).ToString

            ' Nessuno has no lookup row, so its description is left empty instead of being
            ' searched for.
            If CInt(.CodStato).Equals(0) Then
                ItemRow.Item(TableField_DescrStato) = String.Empty
            Else
                Dim strFilter As String = TableField_Codice & " = " & .CodStato.ToString("D")
                ItemRow.Item(TableField_DescrStato) = StatoCodiceBilancia.Select(strFilter)(0).Item(TableField_Descrizione).ToString
            End If

            Dim rowBanco As DataRow() = BanchiBilancia.Select("IDBancoBilancia = " & .IDBancoBilancia)
            ' The counter is shown as number then description: a row with Numero 3 and Descrizione
            ' "Banco" gives "3 - Banco".
            ItemRow.Item(TableField_DescrBancoBilancia) = rowBanco(0).Item("Numero").ToString & " - " & rowBanco(0).Item(TableField_Descrizione).ToString

        End With
    End Sub

    ''' <summary>
    ''' Reverses Item2DataRow. The row must contain every table column, and TimeStamp stays Nothing
    ''' from SetDefault, so the result is fine for AddItem but needs a fresh read before UpdItem or
    ''' DelItem.
    ''' </summary>
    Public Function DataRow2Item(ByVal ItemRow As DataRow) As ArticoloCodiceBilancia
        'Ritorna le info da ArticoloCodiceBilanciaRow
        DataRow2Item = New ArticoloCodiceBilancia
        DataRow2Item.SetDefault()
        With DataRow2Item
            .ID = CInt(ItemRow.Item(TableField_ID))
            .IDArt = CInt(ItemRow.Item(TableField_IDArt))
            .IDArtCodCassa = CInt(ItemRow.Item(TableField_IDArtCodCassa))
            .CodStato = CInt(ItemRow.Item(TableField_CodStato))
            .IDBancoBilancia = CInt(ItemRow.Item(TableField_IDBancoBilancia))
            .CodTipo = CInt(ItemRow.Item(TableField_CodTipo))
            .Codice = ItemRow.Item(TableField_Codice).ToString
            .CodTasto = CShort(ItemRow.Item(TableField_CodTasto))
            .Descrizione = ItemRow.Item(TableField_Descrizione).ToString
            .Prezzo = CDec(ItemRow.Item(TableField_Prezzo))
            .ScontoVal = CDec(ItemRow.Item(TableField_ScontoVal))
            .GGConservazione = CShort(ItemRow.Item(TableField_GGConservazione))
            .CodLayout = CShort(ItemRow.Item(TableField_CodLayout))
            .Tara = CDec(ItemRow.Item(TableField_Tara))
            .Etichetta1 = ItemRow.Item(TableField_Etichetta1).ToString
            .Etichetta2 = ItemRow.Item(TableField_Etichetta2).ToString
            .Etichetta3 = ItemRow.Item(TableField_Etichetta3).ToString
            .Etichetta4 = ItemRow.Item(TableField_Etichetta4).ToString
            .Etichetta5 = ItemRow.Item(TableField_Etichetta5).ToString
            .Etichetta6 = ItemRow.Item(TableField_Etichetta6).ToString
            .Etichetta7 = ItemRow.Item(TableField_Etichetta7).ToString
            .Etichetta8 = ItemRow.Item(TableField_Etichetta8).ToString
            .Etichetta9 = ItemRow.Item(TableField_Etichetta9).ToString
            .Etichetta10 = ItemRow.Item(TableField_Etichetta10).ToString
            .FLTracciabilita = CBool(ItemRow.Item(TableField_FLTracciabilita))
            .Varieta = ItemRow.Item(TableField_Varieta).ToString
            .Origine = ItemRow.Item(TableField_Origine).ToString
            .Categoria = ItemRow.Item(TableField_Categoria).ToString
            .Calibro = ItemRow.Item(TableField_Calibro).ToString
            .Nota = ItemRow.Item(TableField_Nota).ToString
        End With
    End Function

    ''' <summary>
    ''' Looks up the code on any scale counter. With no ORDER BY, which of several matching rows
    ''' supplies the article is not fixed, and no match leaves -1.
    ''' </summary>
    Public Function GetItemIDArt(ByVal Codice As String) As Integer
        GetItemIDArt = -1
        Dim SQLServer As New TPCommonDB.MSSqlServer
        Dim sqlQuery As String = String.Format("SELECT TOP 1 IDArt FROM Articolo_CodiciBilancia WHERE Codice = '{0}'", Replace(Codice, "'", "''"))
        Dim Obj As Object = SQLServer.ExecuteScalar(sqlQuery, _DBConn)
        If Obj IsNot Nothing Then GetItemIDArt = CInt(Obj)
    End Function

    ''' <summary>
    ''' Counts rows of the view, so the filter may use view-only columns, unlike GetItemIDs.
    ''' </summary>
    Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
        Dim sSQL As String = String.Format("SELECT COUNT(*) FROM {0}", ViewName)
        If Not String.IsNullOrWhiteSpace(Filter) Then sSQL &= " WHERE " & Filter
        Count = CInt((New TPCommonDB.MSSqlServer).ExecuteScalar(sSQL, _DBConn))
    End Function

    ''' <summary>
    ''' Opens the shared connection straight away, with the same call as InitDBConn.
    ''' </summary>
    Public Sub New(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)
        ' Apre la connessione al database
        Dim SQLServer As New TPCommonDB.MSSqlServer
        _DBConn = SQLServer.OpenDBConn(DBParams, 400, 120)
    End Sub

    ''' <summary>
    ''' Builds an instance without a connection; InitDBConn must run before any query.
    ''' </summary>
    Public Sub New()
        _DBConn = Nothing
        Return
    End Sub

#Region " IDisposable Support "
    ''' <summary>
    ''' The one connection used by every query and procedure call in the class; Dispose closes it
    ''' and sets it back to Nothing.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The connection is closed and released whatever its state. Any later Dispose call does nothing.
        If Not Me.disposedValue Then
            ' When called from a finalizer, disposing is False and the connection is left for its
            ' own finalizer to handle.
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
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        ' Finalization is skipped because the connection has already been released here.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
