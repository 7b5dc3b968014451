''' <summary>
''' Reads and writes sale prices per article and per price cluster, kept in the
''' Articolo_PrezzoVendCluster table and read through its view. All queries run on one
''' SqlConnection, which the constructor opens and Dispose closes, so an instance must be created
''' before any call and not used after disposal. GetItem loads one row into the ArtPrezzoVendCluster
''' structure, and AddItem and UpdItem send that structure to stored procedures, then write the
''' returned ID and row timestamp back into it by reference. AddItems ties these together for a
''' DataTable: it looks up any existing row for each article and cluster, overlays the table's
''' prices and inserts. Other methods return DataTables or DataSets for lists, offers and price
''' management screens.
''' </summary>
Public Class ArtPrezziVendCluster

    Implements IDisposable

    ''' <summary>
    ''' Shared by every query in the class; opened once in New and set to Nothing by Dispose, after
    ''' which calls would have no connection to use.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

#Region " Internal Struct "

    ''' <summary>
    ''' Holds one price row: a purchase price plus five sale price levels, each with markup, margin,
    ''' net and VAT-inclusive values. Being a value type, it is copied on assignment, so AddItem and
    ''' UpdItem take it ByRef to hand back the database ID and timestamp.
    ''' </summary>
    Public Structure ArtPrezzoVendCluster
        Public ID As Long
        Public IDClusterPrezzi As Integer
        Public IDArt As Integer
        Public PrezzoAcq As Decimal
        Public PercRicarico As Decimal
        Public PercMargine As Decimal
        Public PrezzoVend As Decimal
        Public PrezzoVendIvato As Decimal
        Public PercRicarico2 As Decimal
        Public PercMargine2 As Decimal
        Public PrezzoVend2 As Decimal
        Public PrezzoVendIvato2 As Decimal
        Public PercRicarico3 As Decimal
        Public PercMargine3 As Decimal
        Public PrezzoVend3 As Decimal
        Public PrezzoVendIvato3 As Decimal
        Public PercRicarico4 As Decimal
        Public PercMargine4 As Decimal
        Public PrezzoVend4 As Decimal
        Public PrezzoVendIvato4 As Decimal
        Public PercRicarico5 As Decimal
        Public PercMargine5 As Decimal
        Public PrezzoVend5 As Decimal
        Public PrezzoVendIvato5 As Decimal
        ''' <summary>
        ''' Maps to the CodStatoAssortimento column; SetDefault starts it at 1.
        ''' </summary>
        Public StatoAssortimento As Short
        Public PrezzoVendConsigliato As Decimal
        Public PrezzoVendConsigliatoData As Date
        Public PrezzoVendConsigliatoCodApplicazione As PrezzoVendConsigliatoCodApplicazione
        ''' <summary>
        ''' Row version read from TimeStampCol; UpdItem sends it back as the original value and
        ''' replaces it with the one the procedure returns.
        ''' </summary>
        Public TimeStamp As Object
        ''' <summary>
        ''' GetItem reads this from the view, but neither AddItem nor UpdItem passes it, nor any
        ''' PercRicarico or PercMargine value, to their stored procedures.
        ''' </summary>
        Public AliquotaIVA As Decimal

        ''' <summary>
        ''' A row that is not yet stored has -1 in both IDs and in ID, which is what GetItem returns
        ''' when no row matches. Prices start at zero and the suggested price date at a fixed
        ''' placeholder. Must be called before use, since New on a structure leaves every field at
        ''' its type default.
        ''' </summary>
        Public Sub SetDefault()
            Me.ID = -1
            Me.IDClusterPrezzi = -1
            Me.IDArt = -1
            Me.PrezzoAcq = 0
            Me.PercRicarico = 0
            Me.PercMargine = 0
            Me.PrezzoVend = 0
            Me.PrezzoVendIvato = 0
            Me.PercRicarico2 = 0
            Me.PercMargine2 = 0
            Me.PrezzoVend2 = 0
            Me.PrezzoVendIvato2 = 0
            Me.PercRicarico3 = 0
            Me.PercMargine3 = 0
            Me.PrezzoVend3 = 0
            Me.PrezzoVendIvato3 = 0
            Me.PercRicarico4 = 0
            Me.PercMargine4 = 0
            Me.PrezzoVend4 = 0
            Me.PrezzoVendIvato4 = 0
            Me.PercRicarico5 = 0
            Me.PercMargine5 = 0
            Me.PrezzoVend5 = 0
            Me.PrezzoVendIvato5 = 0
            Me.StatoAssortimento = 1
            Me.PrezzoVendConsigliato = 0
            Me.PrezzoVendConsigliatoData = #1/1/1900#
            Me.PrezzoVendConsigliatoCodApplicazione = PrezzoVendConsigliatoCodApplicazione.DaValutare
            Me.TimeStamp = Nothing
            Me.AliquotaIVA = 0
        End Sub
    End Structure

#End Region

    ''' <summary>
    ''' Stored as Short in the PrezzoVendConsigliatoCodApplicazione column and cast back with CType
    ''' when read.
    ''' </summary>
    Public Enum PrezzoVendConsigliatoCodApplicazione As Short
        DaValutare = 0
        Applicato = 1
        Scartato = 2
    End Enum

#Region " ENUM per il calcolo "

    ''' <summary>
    ''' Purchase price is 1, then the net and VAT-inclusive values of levels 1 to 5 alternate from 2
    ''' to 11, and 99 is apart from the sequence. The same price kinds sit one lower in
    ''' CodTipoPrezzoDestinazione, which has no purchase price entry, so the two enums cannot be
    ''' converted by casting the number.
    ''' </summary>
    Public Enum CodTipoPrezzoPartenza As Short
        PrezzoAcq = 1
        PrezzoVend = 2
        PrezzoVendIvato = 3
        PrezzoVend2 = 4
        PrezzoVendIvato2 = 5
        PrezzoVend3 = 6
        PrezzoVendIvato3 = 7
        PrezzoVend4 = 8
        PrezzoVendIvato4 = 9
        PrezzoVend5 = 10
        PrezzoVendIvato5 = 11
        PrezzoVendCons = 99
    End Enum

    Public Enum CodTipoPrezzoDestinazione As Short
        PrezzoVend = 1
        PrezzoVendIvato = 2
        PrezzoVend2 = 3
        PrezzoVendIvato2 = 4
        PrezzoVend3 = 5
        PrezzoVendIvato3 = 6
        PrezzoVend4 = 7
        PrezzoVendIvato4 = 8
        PrezzoVend5 = 9
        PrezzoVendIvato5 = 10
    End Enum

    Public Enum CodTipoArrotondamento As Short
        DueDeimali = 1
        UnDecimale = 2
        UnitaSuperiore = 3
        UnitaInferiore = 4
    End Enum

    Public Enum CodTipoCalcolo As Short
        AggiungiPerc = 1
        SottraiPerc = 2
        AggiungiVal = 3
        SottraiVal = 4
    End Enum

#End Region

#Region " Field Name "

    ''' <summary>
    ''' Stored procedures write to the table, while reads go through the view, which also carries
    ''' columns such as AliquotaIVA and Descrizione that the table constants alone do not cover.
    ''' </summary>
    Public Const TableName As String = "Articolo_PrezzoVendCluster"
    Public Const ViewName As String = "viewArticolo_PrezzoVendCluster"

    Public Const TableField_ID As String = "IDArtPrezzoVendCluster"
    Public Const TableField_IDClusterPrezzi As String = "IDClusterPrezzi"
    Public Const TableField_FLDefault As String = "FLDefault"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_DescrArt As String = "DescrArt"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_PrezzoAcq As String = "PrezzoAcq"
    Public Const TableField_PrezzoAcqIvato As String = "PrezzoAcqIvato"
    Public Const TableField_InfoPrezzoAcq As String = "InfoPrezzoAcq"
    Public Const TableField_PercMargine As String = "PercMargine"
    Public Const TableField_PercRicarico As String = "PercRicarico"
    Public Const TableField_PrezzoVend As String = "PrezzoVend"
    Public Const TableField_PrezzoVendIvato As String = "PrezzoVendIvato"
    Public Const TableField_PrezzoVendConsigliato As String = "PrezzoVendConsigliato"
    Public Const TableField_PrezzoVendConsigliatoData As String = "PrezzoVendConsigliatoData"
    Public Const TableField_PrezzoVendConsigliatoCodApplicazione As String = "PrezzoVendConsigliatoCodApplicazione"
    Public Const TableField_PercMargine2 As String = "PercMargine2"
    Public Const TableField_PercRicarico2 As String = "PercRicarico2"
    Public Const TableField_PrezzoVend2 As String = "PrezzoVend2"
    Public Const TableField_PrezzoVendIvato2 As String = "PrezzoVendIvato2"
    Public Const TableField_PercMargine3 As String = "PercMargine3"
    Public Const TableField_PercRicarico3 As String = "PercRicarico3"
    Public Const TableField_PrezzoVend3 As String = "PrezzoVend3"
    Public Const TableField_PrezzoVendIvato3 As String = "PrezzoVendIvato3"
    Public Const TableField_PercMargine4 As String = "PercMargine4"
    Public Const TableField_PercRicarico4 As String = "PercRicarico4"
    Public Const TableField_PrezzoVend4 As String = "PrezzoVend4"
    Public Const TableField_PrezzoVendIvato4 As String = "PrezzoVendIvato4"
    Public Const TableField_PercMargine5 As String = "PercMargine5"
    Public Const TableField_PercRicarico5 As String = "PercRicarico5"
    Public Const TableField_PrezzoVend5 As String = "PrezzoVend5"
    Public Const TableField_PrezzoVendIvato5 As String = "PrezzoVendIvato5"
    Public Const TableField_CodStatoAssortimento As String = "CodStatoAssortimento"
    Public Const TableField_DataInserimento As String = "DataInserimento"
    Public Const TableField_DataModifica As String = "DataModifica"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_CodStatoArt As String = "CodStatoArt"
    Public Const TableField_CodArt As String = "CodArt"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_OfferteAttive As String = "OfferteAttive"
    Public Const TableField_AliquotaIVA As String = "AliquotaIVA"
    Public Const TableField_CodAliquotaIVA As String = "CodAliquotaIVA"

#End Region

    ''' <summary>
    ''' Returns the key of the row for the article and cluster pair, or -1 when the scalar result is
    ''' Nothing. AddItems treats any value above zero as an existing row. The result is held in an
    ''' Integer and widened to Long on return.
    ''' </summary>
    Public Function GetItemID(ByVal IDArt As Integer, ByVal IDClusterPrezzi As Integer) As Long

        Dim Value As Integer = -1
        Dim SQLQuery As String = String.Format("SELECT IDArtPrezzoVendCluster FROM Articolo_PrezzoVendCluster WHERE IDArt = {0} AND IDClusterPrezzi = {1}",
                                               IDArt, IDClusterPrezzi)

        Dim TmpValue As Object = New TPCommonDB.MSSqlServer().ExecuteScalar(SQLQuery, Me._DBConn)
        If Not TmpValue Is Nothing Then Value = CInt(TmpValue)

        Return Value

    End Function

    ''' <summary>
    ''' Reads the first matching row from the view. When nothing matches, the SetDefault values come
    ''' back, with ID -1. Each column is assigned through VB implicit conversion with no DBNull
    ''' check, so every column read here must hold a value in the view.
    ''' </summary>
    Public Function GetItem(ByVal IDArt As Integer, ByVal IDClusterPrezzi As Integer) As ArtPrezzoVendCluster

        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDArt = {1} AND IDClusterPrezzi = {2}",
                                               ViewName, IDArt, IDClusterPrezzi)
        ' SingleResult asks for one result set; the reader is owned by this method and released by
        ' the Using block below.
        Dim objRead As SqlClient.SqlDataReader = New TPCommonDB.MSSqlServer().ExecuteReader(SQLQuery, Me._DBConn, CommandBehavior.SingleResult, 360)
        Dim Item As ArtPrezzoVendCluster = Nothing
        ' Assigning Nothing zeroes the structure, and SetDefault then puts in the -1 sentinels, so
        ' a missing row is recognisable by its ID.
        Item.SetDefault()
        ' Using disposes the reader even if one of the conversions below throws; the explicit
        ' Close is the normal path.
        Using objRead
            If objRead.Read Then
                Item.ID = objRead(TableField_ID)
                Item.IDClusterPrezzi = objRead(TableField_IDClusterPrezzi)
                Item.IDArt = objRead(TableField_IDArt)
                Item.PrezzoAcq = objRead(TableField_PrezzoAcq)
                Item.PercRicarico = objRead(TableField_PercRicarico)
                Item.PercMargine = objRead(TableField_PercMargine)
                Item.PrezzoVend = objRead(TableField_PrezzoVend)
                Item.PrezzoVendIvato = objRead(TableField_PrezzoVendIvato)
                Item.PercRicarico2 = objRead(TableField_PercRicarico2)
                Item.PercMargine2 = objRead(TableField_PercMargine2)
                Item.PrezzoVend2 = objRead(TableField_PrezzoVend2)
                Item.PrezzoVendIvato2 = objRead(TableField_PrezzoVendIvato2)
                Item.PercRicarico3 = objRead(TableField_PercRicarico3)
                Item.PercMargine3 = objRead(TableField_PercMargine3)
                Item.PrezzoVend3 = objRead(TableField_PrezzoVend3)
                Item.PrezzoVendIvato3 = objRead(TableField_PrezzoVendIvato3)
                Item.PercRicarico4 = objRead(TableField_PercRicarico4)
                Item.PercMargine4 = objRead(TableField_PercMargine4)
                Item.PrezzoVend4 = objRead(TableField_PrezzoVend4)
                Item.PrezzoVendIvato4 = objRead(TableField_PrezzoVendIvato4)
                Item.PercRicarico5 = objRead(TableField_PercRicarico5)
                Item.PercMargine5 = objRead(TableField_PercMargine5)
                Item.PrezzoVend5 = objRead(TableField_PrezzoVend5)
                Item.PrezzoVendIvato5 = objRead(TableField_PrezzoVendIvato5)
                Item.StatoAssortimento = objRead(TableField_CodStatoAssortimento)

                Item.PrezzoVendConsigliato = objRead(TableField_PrezzoVendConsigliato)
                Item.PrezzoVendConsigliatoData = objRead(TableField_PrezzoVendConsigliatoData)
                ' CType to the enum does not check the stored number, so a code outside 0–2 is
                ' kept as it is.
                Item.PrezzoVendConsigliatoCodApplicazione = CType(objRead(TableField_PrezzoVendConsigliatoCodApplicazione), PrezzoVendConsigliatoCodApplicazione)

                Item.TimeStamp = objRead(TableField_TimeStampCol)
                Item.AliquotaIVA = objRead(TableField_AliquotaIVA)
            End If
            objRead.Close()
        End Using

        Return Item
    End Function

    ''' <summary>
    ''' Builds the query from parts: Fields {"IDArt","PrezzoVend"} with Filter "IDClusterPrezzi = 3"
    ''' and Sort "IDArt" gives "SELECT IDArt,PrezzoVend FROM viewArticolo_PrezzoVendCluster WHERE
    ''' IDClusterPrezzi = 3 ORDER BY IDArt". A Nothing or empty Fields array selects *. Filter and
    ''' Sort are appended as raw SQL text, and blank values are skipped.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                             Optional ByVal Filter As String = Nothing,
                             Optional ByVal Sort As String = Nothing) As DataTable

        Dim SQLQuery As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQLQuery = String.Format(SQLQuery, "*", ViewName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), ViewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQLQuery &= " ORDER BY " & Sort

        ' Names the cluster and article columns as the result's key, which assumes each pair
        ' appears at most once and that both columns are selected.
        Dim PKCols() As String = {TableField_IDClusterPrezzi, TableField_IDArt}

        Return New TPCommonDB.MSSqlServer().GetDataTable(SQLQuery, Me._DBConn, PKCols, 360)

    End Function

    ''' <summary>
    ''' Returns the view's column layout, which suits building an empty grid with the same shape as
    ''' ItemList.
    ''' </summary>
    Public Function ItemListSchema() As DataTable
        Return New TPCommonDB.MSSqlServer().GetTableSchema(ViewName, Me._DBConn)
    End Function

    ''' <summary>
    ''' Lists the price rows affected by one offer, using the offer header's cluster. The two
    ''' branches differ only in how detail rows reach articles: by article ID directly, or through
    ''' the article group, where one detail row yields one result row per article in the group. This
    ''' is why the key below pairs IDOffertaDettaglio with the price row ID. Any other
    ''' CodTipoEntitaAnag leaves SQLQuery as Nothing, and String.Format then throws
    ''' ArgumentNullException.
    ''' </summary>
    Public Function ItemListOfferta(ByVal IDOffertaTestata As Long, ByVal CodTipoEntitaAnag As OfferteDettaglio.CodTipoEntitaAnag) As DataTable

        Dim SQLQuery As String = Nothing

        Select Case CodTipoEntitaAnag

            Case OfferteDettaglio.CodTipoEntitaAnag.Articolo
                SQLQuery = "SELECT OffertaDettaglio.IDOffertaDettaglio, Articolo_PrezzoVendCluster.*, ClusterPrezzi.Descrizione FROM OffertaTestata INNER JOIN OffertaDettaglio " &
                                                               " ON OffertaDettaglio.IDOffertaTestata = OffertaTestata.IDOffertaTestata AND OffertaDettaglio.CodTipoEntitaAnag = 2" &
                                                               " INNER JOIN viewArticolo ON viewArticolo.IDArt = OffertaDettaglio.IDEntitaAnag" &
                                                               " INNER JOIN ClusterPrezzi ON ClusterPrezzi.IDClusterPrezzi = OffertaTestata.IDClusterPrezzi" &
                                                               " INNER JOIN Articolo_PrezzoVendCluster" &
                                                               " ON Articolo_PrezzoVendCluster.IDArt = viewArticolo.IDArt" &
                                                               " AND Articolo_PrezzoVendCluster.IDClusterPrezzi = ClusterPrezzi.IDClusterPrezzi" &
                                                               " WHERE OffertaTestata.IDOffertaTestata = {0} "
            Case OfferteDettaglio.CodTipoEntitaAnag.GruppoArticoli
                SQLQuery = "SELECT OffertaDettaglio.IDOffertaDettaglio, Articolo_PrezzoVendCluster.*, ClusterPrezzi.Descrizione FROM OffertaTestata INNER JOIN OffertaDettaglio" &
                                                               " ON OffertaDettaglio.IDOffertaTestata = OffertaTestata.IDOffertaTestata AND OffertaDettaglio.CodTipoEntitaAnag = 3" &
                                                               " INNER JOIN viewArticolo ON viewArticolo.IDGruppoArt = OffertaDettaglio.IDEntitaAnag" &
                                                               " INNER JOIN ClusterPrezzi ON ClusterPrezzi.IDClusterPrezzi = OffertaTestata.IDClusterPrezzi" &
                                                               " INNER JOIN Articolo_PrezzoVendCluster" &
                                                               " ON Articolo_PrezzoVendCluster.IDArt = viewArticolo.IDArt" &
                                                               " AND Articolo_PrezzoVendCluster.IDClusterPrezzi = ClusterPrezzi.IDClusterPrezzi" &
                                                               " WHERE OffertaTestata.IDOffertaTestata = {0}"
        End Select

        ' Only the {0} placeholder is filled; the offer ID goes into the WHERE clause as a number.
        SQLQuery = String.Format(SQLQuery, IDOffertaTestata)

        Dim PKCols() As String = {"IDOffertaDettaglio", TableField_ID}

        Return New TPCommonDB.MSSqlServer().GetDataTable(SQLQuery, Me._DBConn, PKCols, 360)

    End Function

    ''' <summary>
    ''' Same key as ItemListOfferta, so the two results can be merged or compared by row.
    ''' </summary>
    Public Function ItemListVariazioniOfferte() As DataTable

        Dim SQLQuery As String = "SELECT * FROM viewArticolo_PrezzoVendCluster_VariazioniOfferte"

        Dim PKCols() As String = {"IDOffertaDettaglio", TableField_ID}

        Return New TPCommonDB.MSSqlServer().GetDataTable(SQLQuery, Me._DBConn, PKCols, 360)

    End Function

    ''' <summary>
    ''' Calls uspGetInfoGestionePrzVendArtDoc with the cluster and the article IDs joined by commas;
    ''' {"12","15"} is sent as "12,15". The result becomes table "Principale", keyed by article,
    ''' CodTipo and IDArtCodCassa. If ManageAlternativePrices is set, a second table holding sale
    ''' price levels 2 to 5 is added and related to it.
    ''' </summary>
    Public Function GetInfoGestionePrzVendArtDoc(ByVal IDClusterPrezzi As Integer, ByVal IDArts() As String, ByVal ManageAlternativePrices As Boolean) As DataSet

        Dim SQLServer As New TPCommonDB.MSSqlServer
        Dim SPParam As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspGetInfoGestionePrzVendArtDoc")
        SPParam.ParametersName = New String() {"@IDClusterPrezzi", "@IDArts"}
        SPParam.ParametersValue = New Object() {IDClusterPrezzi, String.Join(",", IDArts)}

        Dim dtTmp As DataTable = SQLServer.GetDataTable(SPParam, Me._DBConn)
        ' An expression column that ADO.NET recomputes whenever either price changes:
        ' PrezzoVendIvatoNew 2.50 against PrezzoVendIvato 2.20 gives 0.30.
        dtTmp.Columns.Add("ValDeltaPrezzoVend", GetType(Decimal), "PrezzoVendIvatoNew - PrezzoVendIvato")
        dtTmp.TableName = "Principale"
        dtTmp.PrimaryKey = New DataColumn() {dtTmp.Columns(TableField_IDArt), dtTmp.Columns("CodTipo"), dtTmp.Columns("IDArtCodCassa")}

        Dim dsRet As New DataSet
        dsRet.Tables.Add(dtTmp)

        ' Each Principale row with CodTipo 1 becomes four rows, one per price level from 2 to 5.
        ' CodPrezzo holds the level, IDArtCodCassa is -1 and CodTipo is 1, while NewPrezzoAcq and
        ' PrezzoVendIvatoNew start at 0. Markup, margin and prices are copied from the level's
        ' columns, so the procedure's result must contain PercRicarico2 through PrezzoVendIvato5.
        If ManageAlternativePrices Then

            'Carichiamo gli altri prezzi
            Dim dtGestAltPrezzi As New DataTable
            dtGestAltPrezzi.Columns.Add(New DataColumn("CodPrezzo", GetType(Integer)))
            dtGestAltPrezzi.Columns.Add(New DataColumn(TableField_Descrizione, GetType(String)))
            dtGestAltPrezzi.Columns.Add(New DataColumn(TableField_IDArt, GetType(Integer)))
            dtGestAltPrezzi.Columns.Add(New DataColumn("IDArtCodCassa", GetType(Integer)))
            dtGestAltPrezzi.Columns.Add(New DataColumn("CodTipo", GetType(Integer)))
            dtGestAltPrezzi.Columns.Add(New DataColumn("NewPrezzoAcq", GetType(Decimal)))
            dtGestAltPrezzi.Columns.Add(New DataColumn(TableField_AliquotaIVA, GetType(Decimal)))
            dtGestAltPrezzi.Columns.Add(New DataColumn(TableField_PercRicarico, GetType(Decimal)))
            dtGestAltPrezzi.Columns.Add(New DataColumn(TableField_PercMargine, GetType(Decimal)))
            dtGestAltPrezzi.Columns.Add(New DataColumn(TableField_PrezzoVend, GetType(Decimal)))
            dtGestAltPrezzi.Columns.Add(New DataColumn(TableField_PrezzoVendIvato, GetType(Decimal)))
            dtGestAltPrezzi.Columns.Add(New DataColumn("PrezzoVendIvatoNew", GetType(Decimal)))
            dtGestAltPrezzi.TableName = "AlternativePrices"
            ' LoadDataRow finds an existing row through this key, so two CodTipo 1 rows for the
            ' same article update one row per level rather than adding duplicates.
            dtGestAltPrezzi.PrimaryKey = New DataColumn() {dtGestAltPrezzi.Columns("CodPrezzo"), dtGestAltPrezzi.Columns(TableField_IDArt), dtGestAltPrezzi.Columns("IDArtCodCassa")}
            Dim TmpRows() As DataRow = dtTmp.Select("CodTipo = 1")
            For Each R As DataRow In TmpRows

                ' Values are positional in the column order defined above; adding or reordering a
                ' column requires changing all four arrays. Passing False leaves the rows in the
                ' Added state until the AcceptChanges below.
                dtGestAltPrezzi.LoadDataRow(New Object() {2, "Prezzo Vendita 2", R(TableField_IDArt), -1, 1, 0, R(TableField_AliquotaIVA), R(TableField_PercRicarico2), R(TableField_PercMargine2), R(TableField_PrezzoVend2), R(TableField_PrezzoVendIvato2), 0}, False)
                dtGestAltPrezzi.LoadDataRow(New Object() {3, "Prezzo Vendita 3", R(TableField_IDArt), -1, 1, 0, R(TableField_AliquotaIVA), R(TableField_PercRicarico3), R(TableField_PercMargine3), R(TableField_PrezzoVend3), R(TableField_PrezzoVendIvato3), 0}, False)
                dtGestAltPrezzi.LoadDataRow(New Object() {4, "Prezzo Vendita 4", R(TableField_IDArt), -1, 1, 0, R(TableField_AliquotaIVA), R(TableField_PercRicarico4), R(TableField_PercMargine4), R(TableField_PrezzoVend4), R(TableField_PrezzoVendIvato4), 0}, False)
                dtGestAltPrezzi.LoadDataRow(New Object() {5, "Prezzo Vendita 5", R(TableField_IDArt), -1, 1, 0, R(TableField_AliquotaIVA), R(TableField_PercRicarico5), R(TableField_PercMargine5), R(TableField_PrezzoVend5), R(TableField_PrezzoVendIvato5), 0}, False)

            Next
            ' Marks the loaded rows Unchanged, so later edits show up as modifications with their
            ' original values kept.
            dtGestAltPrezzi.AcceptChanges()

            ' The relation that follows is created without constraints. A child row finds a parent
            ' only where the Principale row has the same article, CodTipo 1 and IDArtCodCassa -1.
            dsRet.Tables.Add(dtGestAltPrezzi)

            'Relazione tra le tabelle
            dsRet.Relations.Add("Info-AlternativePrices",
                                New DataColumn() {dsRet.Tables("Principale").Columns(TableField_IDArt), dsRet.Tables("Principale").Columns("CodTipo"), dsRet.Tables("Principale").Columns("IDArtCodCassa")},
                                New DataColumn() {dsRet.Tables("AlternativePrices").Columns(TableField_IDArt), dsRet.Tables("AlternativePrices").Columns("CodTipo"), dsRet.Tables("AlternativePrices").Columns("IDArtCodCassa")},
                                False)
        End If

        Return dsRet

    End Function

    ''' <summary>
    ''' For each row of Items, builds a structure and inserts it with AddItem, then writes the
    ''' returned ID into the row's ID column, which the table must therefore have. With IDArt left
    ''' at -1, the article comes from each row, and purchase price, suggested price fields and
    ''' assortment status are copied as well. With an explicit IDArt, every row is saved for that
    ''' article and only the ten sale price values are taken from the row. A Nothing or empty table
    ''' does nothing.
    ''' </summary>
    Public Sub AddItems(ByRef Items As DataTable, Optional ByVal IDArt As Integer = -1)

        If Items Is Nothing Then
            Exit Sub
        End If

        Dim Item As ArtPrezzoVendCluster
        Dim I As Integer
        Dim R As DataRow

        I = Items.Rows.Count
        If I.Equals(0) Then Exit Sub

        Item = Nothing
        I = Items.Rows.Count - 1
        For K As Integer = 0 To I
            R = Items.Rows(K)
            ' Leggo i valori di default nella struttura
            Item.SetDefault()
            ' The -1 default is the switch between the two modes described above; it is tested
            ' again before copying the purchase and suggested price fields.
            If IDArt.Equals(-1) Then
                Item.IDArt = CInt(R(TableField_IDArt))
            Else
                Item.IDArt = IDArt
            End If
            Item.IDClusterPrezzi = CInt(R(TableField_IDClusterPrezzi))
            ' When a row already exists, GetItem replaces the whole structure, so any field the
            ' loop does not overwrite keeps its stored value rather than the default.
            If Me.GetItemID(Item.IDArt, Item.IDClusterPrezzi) > 0 Then
                Item = Me.GetItem(Item.IDArt, Item.IDClusterPrezzi)
            End If
            ' All ten sale price columns are converted with CDec, so they must be non-null in
            ' every row of Items.
            Item.PrezzoVend = CDec(R(TableField_PrezzoVend))
            Item.PrezzoVendIvato = CDec(R(TableField_PrezzoVendIvato))
            Item.PrezzoVend2 = CDec(R(TableField_PrezzoVend2))
            Item.PrezzoVendIvato2 = CDec(R(TableField_PrezzoVendIvato2))
            Item.PrezzoVend3 = CDec(R(TableField_PrezzoVend3))
            Item.PrezzoVendIvato3 = CDec(R(TableField_PrezzoVendIvato3))
            Item.PrezzoVend4 = CDec(R(TableField_PrezzoVend4))
            Item.PrezzoVendIvato4 = CDec(R(TableField_PrezzoVendIvato4))
            Item.PrezzoVend5 = CDec(R(TableField_PrezzoVend5))
            Item.PrezzoVendIvato5 = CDec(R(TableField_PrezzoVendIvato5))
            If IDArt.Equals(-1) Then
                Item.PrezzoAcq = CDec(R(TableField_PrezzoAcq))
                Item.PrezzoVendConsigliato = CDec(R(TableField_PrezzoVendConsigliato))
                Item.PrezzoVendConsigliatoData = CDate(R(TableField_PrezzoVendConsigliatoData))
                Item.PrezzoVendConsigliatoCodApplicazione = CType(R(TableField_PrezzoVendConsigliatoCodApplicazione), PrezzoVendConsigliatoCodApplicazione)
                Item.StatoAssortimento = CShort(R(TableField_CodStatoAssortimento))
            End If
            Item.TimeStamp = R(TableField_TimeStampCol)
            ' AddItem is called whether or not GetItemID found an existing row, and sets Item.ID
            ' from the procedure's output.
            Me.AddItem(Item)
            R(TableField_ID) = Item.ID
        Next

    End Sub

    Public Sub AddItem(ByRef Item As ArtPrezzoVendCluster)

        Dim SPParam As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspInsArtPrzVendCluster", "@TimeStampCol", "@IDArtPrezzoVendCluster")
        SPParam.ParametersName = New String() {"@IDClusterPrezzi",
                                               "@IDArt",
                                               "@PrezzoAcq",
                                               "@PrezzoVend",
                                               "@PrezzoVendIvato",
                                               "@PrezzoVend2",
                                               "@PrezzoVendIvato2",
                                               "@PrezzoVend3",
                                               "@PrezzoVendIvato3",
                                               "@PrezzoVend4",
                                               "@PrezzoVendIvato4",
                                               "@PrezzoVend5",
                                               "@PrezzoVendIvato5",
                                               "@CodStatoAssortimento",
                                               "@PrezzoVendConsigliato",
                                               "@PrezzoVendConsigliatoData",
                                               "@PrezzoVendConsigliatoCodApplicazione",
                                               "@TimeStampCol",
                                               "@IDArtPrezzoVendCluster"}
        SPParam.ParametersValue = New Object() {Item.IDClusterPrezzi,
                                                Item.IDArt,
                                                Item.PrezzoAcq,
                                                Item.PrezzoVend,
                                                Item.PrezzoVendIvato,
                                                Item.PrezzoVend2,
                                                Item.PrezzoVendIvato2,
                                                Item.PrezzoVend3,
                                                Item.PrezzoVendIvato3,
                                                Item.PrezzoVend4,
                                                Item.PrezzoVendIvato4,
                                                Item.PrezzoVend5,
                                                Item.PrezzoVendIvato5,
                                                Item.StatoAssortimento,
                                                Item.PrezzoVendConsigliato,
                                                Item.PrezzoVendConsigliatoData,
                                                Item.PrezzoVendConsigliatoCodApplicazione,
                                                Nothing,
                                                -1}

        Dim SQLServer As New TPCommonDB.MSSqlServer
        With SQLServer
            .ExecStoredProcedure(SPParam, Me._DBConn, TPCommonDB.MSSqlServer.ReturnValueType.ReturnValue, QueryTimeOut:=360)
            ' The returned ID is converted with CInt before being stored in the Long field.
            Item.ID = CInt(SPParam.IDFieldValue)
            Item.TimeStamp = SPParam.TimeStampFieldValue
        End With

        ' The format arguments are out of order on purpose of the text: {3} is the article, {0:C3}
        ' the purchase price as currency with three decimals, {1:C2} the VAT-inclusive price with
        ' two, and {2} the status. Currency symbols follow the current culture.
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Trace, TPCommon.Log.LoggerType.File, String.Format("Salvato prezzo articolo ID: {3} - {0:C3} {1:C2} {2}", Item.PrezzoAcq, Item.PrezzoVendIvato, Item.StatoAssortimento, Item.IDArt))

    End Sub

    Public Sub UpdItem(ByRef Item As ArtPrezzoVendCluster)
        Dim SPParam As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspUpdArtPrzVendCluster", "@TimeStampCol", Nothing)
        SPParam.ParametersName = New String() {"@IDClusterPrezzi",
                                               "@IDArt",
                                               "@PrezzoAcq",
                                               "@PrezzoVend",
                                               "@PrezzoVendIvato",
                                               "@PrezzoVend2",
                                               "@PrezzoVendIvato2",
                                               "@PrezzoVend3",
                                               "@PrezzoVendIvato3",
                                               "@PrezzoVend4",
                                               "@PrezzoVendIvato4",
                                               "@PrezzoVend5",
                                               "@PrezzoVendIvato5",
                                               "@CodStatoAssortimento",
                                               "@PrezzoVendConsigliato",
                                               "@PrezzoVendConsigliatoData",
                                               "@PrezzoVendConsigliatoCodApplicazione",
                                               "@OriginalTimeStampCol",
                                               "@TimeStampCol"}
        SPParam.ParametersValue = New Object() {Item.IDClusterPrezzi,
                                                Item.IDArt,
                                                Item.PrezzoAcq,
                                                Item.PrezzoVend,
                                                Item.PrezzoVendIvato,
                                                Item.PrezzoVend2,
                                                Item.PrezzoVendIvato2,
                                                Item.PrezzoVend3,
                                                Item.PrezzoVendIvato3,
                                                Item.PrezzoVend4,
                                                Item.PrezzoVendIvato4,
                                                Item.PrezzoVend5,
                                                Item.PrezzoVendIvato5,
                                                Item.StatoAssortimento,
                                                Item.PrezzoVendConsigliato,
                                                Item.PrezzoVendConsigliatoData,
                                                Item.PrezzoVendConsigliatoCodApplicazione,
                                                Item.TimeStamp,
                                                Item.TimeStamp}

        Dim SQLServer As New TPCommonDB.MSSqlServer
        With SQLServer
            .ExecStoredProcedure(SPParam, Me._DBConn, TPCommonDB.MSSqlServer.ReturnValueType.ReturnValue, QueryTimeOut:=360)
            Item.TimeStamp = SPParam.TimeStampFieldValue
        End With
    End Sub

    ''' <summary>
    ''' Evaluates the scalar function ufnGetUltimoPrezzoAcq for a point of sale, article and date,
    ''' and returns 0 when the result is Nothing. The date is sent as a quoted eight-digit
    ''' year-month-day string, a form SQL Server reads the same way whatever its language setting.
    ''' </summary>
    Public Function GetUltimoPrezzoAcq(ByVal IDPV As Integer, ByVal IDArt As Integer, ByVal Data As Date) As Decimal
        Dim Value As Decimal = 0
        Dim SQLQuery As String = String.Format("SELECT dbo.ufnGetUltimoPrezzoAcq({0}, {1}, '{2:yyyyMMdd}')",
                                               IDPV, IDArt, Data)
        Dim TmpValue As Object = New TPCommonDB.MSSqlServer().ExecuteScalar(SQLQuery, Me._DBConn)
        If Not TmpValue Is Nothing Then Value = CDec(TmpValue)

        Return Value
    End Function

    ''' <summary>
    ''' Returns the stored assortment status, or 0 when no row exists. Since SetDefault uses 1 for a
    ''' new row, 0 marks a missing row.
    ''' </summary>
    Public Function GetCodStotoAssortimento(ByVal IDArt As Integer, ByVal IDClusterPrezzi As Integer) As Short

        Dim Value As Short = 0
        Dim SQLQuery As String = String.Format("SELECT CodStatoAssortimento FROM Articolo_PrezzoVendCluster WHERE IDArt = {0} AND IDClusterPrezzi = {1}",
                                               IDArt, IDClusterPrezzi)

        Dim TmpValue As Object = New TPCommonDB.MSSqlServer().ExecuteScalar(SQLQuery, Me._DBConn)
        If Not TmpValue Is Nothing Then Value = CShort(TmpValue)

        Return Value

    End Function


#Region "Costructor and Destructor"

    ''' <summary>
    ''' Each instance opens its own connection here, and that connection stays open for every call
    ''' until Dispose.
    ''' </summary>
    Public Sub New(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)
        Dim SQLServer As New TPCommonDB.MSSqlServer
        Me._DBConn = SQLServer.OpenDBConn(DBParams, 400, 120)
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set once Dispose has run, so a second call does not close the connection again.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Managed cleanup runs only when disposing is True; the class declares no finalizer, so
        ' this is reached only through the public Dispose.
        If Not Me.disposedValue Then
            If disposing Then
                If Me._DBConn IsNot Nothing Then
                    Me._DBConn.Close()
                    Me._DBConn.Dispose()
                    Me._DBConn = Nothing
                End If
            End If
        End If
        ' The flag is set even when disposing is False, so a later call with True would no longer
        ' release the connection.
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        ' Skips finalization for this object, since the connection has already been released
        ' explicitly.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
