''' <summary>
''' Reads and writes per-point-of-sale article settings stored in the Articolo_PuntoVendita_HoReCa
''' table. Lookups, lists and single-item reads run string-built SQL against the table or its view,
''' while inserts, updates and deletes go through stored procedures that hand back the new ID and
''' row timestamp. The ArtHoReCa structure carries one row between these methods, and
''' Item2DataRow/DataRow2Item copy it to and from the DataTable rows that ItemList returns. Every
''' database call shares the one connection opened by the parameterized constructor and released by
''' Dispose. The TimeStamp returned by GetItem, AddItem or UpdItem has to be kept on the item and
''' passed back to UpdItem or DelItem.
''' </summary>
Public Class ArtPVHoReCa : Implements IDisposable
#Region "Const"
    ''' <summary>
    ''' ItemAttivo, GetItemID and Count query this table directly, while ItemListSchema, ItemList
    ''' and GetItem read from ViewName.
    ''' </summary>
    Public Const TableName As String = "Articolo_PuntoVendita_HoReCa"
    Public Const ViewName As String = "viewArticolo_PuntoVendita_HoReCa"

    Public Const TableField_ID As String = "IDArtPVHoReCa"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_FLAttivo As String = "FLAttivo"
    Public Const TableField_FLAbilitaGestGiacenze As String = "FLAbilitaGestGiacenze"
    Public Const TableField_FLTastoColoriPersonalizzati As String = "FLTastoColoriPersonalizzati"
    Public Const TableField_TastoColoreSfondo As String = "TastoColoreSfondo"
    Public Const TableField_TastoColoreCarattere As String = "TastoColoreCarattere"
    Public Const TableField_FLPreferitiBAR As String = "FLPreferitiBAR"
    Public Const TableField_FLPreferitiTavoli As String = "FLPreferitiTavoli"
    Public Const TableField_FLPreferitiPalmari As String = "FLPreferitiPalmari"
    Public Const TableField_IDHoReCaReparto As String = "IDHoReCaReparto"
    Public Const TableField_IDHoReCaCentroPrep As String = "IDHoReCaCentroPrep"
    Public Const TableField_IDHoReCaCentroPrep2 As String = "IDHoReCaCentroPrep2"
    Public Const TableField_CodTipoCalcoloPrezzoArtCombinazione As String = "CodTipoCalcoloPrezzoArtCombinazione"
    Public Const TableField_MaxGustiArtCombinazione As String = "MaxGustiArtCombinazione"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    ''' <summary>
    ''' The columns from here down are only read from the view or copied to and from DataRows, and
    ''' are never sent to the stored procedures.
    ''' </summary>
    Public Const TableField_CodArt As String = "CodArt"
    Public Const TableField_CodStatoArt As String = "CodStatoArt"
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_HoReCaCodReparto As String = "HoReCaCodReparto"
    Public Const TableField_HoReCaDescrReparto As String = "HoReCaDescrReparto"
    Public Const TableField_HoReCaCodCentroPrep As String = "HoReCaCodCentroPrep"
    Public Const TableField_HoReCaDescrCentroPrep As String = "HoReCaDescrCentroPrep"
    Public Const TableField_HoReCaCodCentroPrep2 As String = "HoReCaCodCentroPrep2"
    Public Const TableField_HoReCaDescrCentroPrep2 As String = "HoReCaDescrCentroPrep2"
    Public Const TableField_DecrTipoCalcoloPrezzoArtCombinazione As String = "DecrTipoCalcoloPrezzoArtCombinazione"
    Public Const TableField_CodStatoAssortimento As String = "CodStatoAssortimento"

    ''' <summary>
    ''' Captions put vbNewLine between words so that a grid header shows them on two lines, for
    ''' example "Cod." over "P.V.".
    ''' </summary>
    Public Const CaptionField_CodPV As String = "Cod." & vbNewLine & "P.V."
    Public Const CaptionField_DescrPV As String = "Descr." & vbNewLine & "P.V."
    Public Const CaptionField_FLAttivo As String = "Attivo"
    Public Const CaptionField_FLAbilitaGestGiacenze As String = "Gest." & vbNewLine & "Giacenze"
    Public Const CaptionField_FLPreferitiBAR As String = "Preferiti" & vbNewLine & "BAR"
    Public Const CaptionField_FLPreferitiTavoli As String = "Preferiti" & vbNewLine & "Tavoli"
    Public Const CaptionField_FLPreferitiPalmari As String = "Preferiti" & vbNewLine & "Palmari"
    Public Const CaptionField_HoReCaCodReparto As String = "Cod." & vbNewLine & "Reparto"
    Public Const CaptionField_HoReCaDescrReparto As String = "Descr." & vbNewLine & "Reparto"
    Public Const CaptionField_HoReCaCodCentroPrep As String = "Cod. Centro" & vbNewLine & "Prep."
    Public Const CaptionField_HoReCaDescrCentroPrep As String = "Descr. Centro" & vbNewLine & "Prep."
    Public Const CaptionField_HoReCaCodCentroPrep2 As String = "Cod. Centro" & vbNewLine & "Prep. 2"
    Public Const CaptionField_HoReCaDescrCentroPrep2 As String = "Descr. Centro" & vbNewLine & "Prep. 2"
    Public Const CaptionField_TastoColoreSfondo As String = "Colore" & vbNewLine & "Sfondo"
    Public Const CaptionField_TastoColoreCarattere As String = "Colore" & vbNewLine & "Carattere"
    Public Const CaptionField_DecrTipoCalcoloPrezzoArtCombinazione As String = "Calcolo Prezzo" & vbNewLine & "Combinazione"
    Public Const CaptionField_MaxGustiArtCombinazione As String = "Max Gusti" & vbNewLine & "Combinazione"

#End Region
#Region "Types"
    ''' <summary>
    ''' Stored as its numeric code; Item2DataRow writes it as a digit string, so Mediata becomes
    ''' "3".
    ''' </summary>
    Public Enum TipoCalcoloPrzArtCombinazione
        RichiestaPrezzo = 1
        PrezzoMax = 2
        Mediata = 3
        PrezzoFisso = 4
        Aritmetica = 5
    End Enum

    ''' <summary>
    ''' Result of CheckItem; OK (0) means the item passed every check.
    ''' </summary>
    Public Enum CheckItemResult
        OK = 0
        IDHoReCaRepartoObbligatorio = 1
    End Enum

#End Region


    ''' <summary>
    ''' One row's values; IDs use -1 to mean "not set" once SetDefault has run, and ID = -1 is how a
    ''' failed lookup shows in GetItem.
    ''' </summary>
    Public Structure ArtHoReCa
        Dim ID As Int64
        Dim IDPV As Int32
        Dim IDArt As Int32

        Dim Attivo As Boolean
        Dim AbilitaGestGiacenze As Boolean
        Dim TastoColoriPersonalizzati As Boolean
        Dim TastoColoreSfondo As Int32
        Dim TastoColoreCarattere As Int32
        Dim PreferitiBAR As Boolean
        Dim PreferitiTavoli As Boolean
        Dim PreferitiPalmari As Boolean
        Dim IDHoReCaReparto As Int32
        Dim IDHoReCaCentroPrep As Int32
        Dim IDHoReCaCentroPrep2 As Int32
        Dim CodTipoCalcoloPrezzoArtCombinazione As TipoCalcoloPrzArtCombinazione
        ''' <summary>
        ''' Byte holds 0 to 255, so a database value outside that range throws an OverflowException
        ''' when GetItem or DataRow2Item converts it.
        ''' </summary>
        Dim MaxGustiArtCombinazione As Byte
        ''' <summary>
        ''' Kept as Object, exactly as it came from the reader or the procedure, and sent back
        ''' unchanged by UpdItem and DelItem.
        ''' </summary>
        Dim TimeStamp As Object

        ''' <summary>
        ''' These display strings are filled only by DataRow2Item; GetItem leaves them empty.
        ''' </summary>
        Dim HoReCaCodReparto As String
        Dim HoReCaDescrReparto As String
        Dim HoReCaCodCentroPrep As String
        Dim HoReCaDescrCentroPrep As String
        Dim HoReCaCodCentroPrep2 As String
        Dim HoReCaDescrCentroPrep2 As String

        Dim CodStatoAssortimento As Int16

        ''' <summary>
        ''' A newly declared structure holds zeros and Nothing, so every method calls this first to
        ''' get the -1 sentinels and empty strings.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDPV = -1
            IDArt = -1
            Attivo = False
            TastoColoriPersonalizzati = False
            ' Default background value is &HFFFFFF (16777215), and the default character value is
            ' 0.
            TastoColoreSfondo = &HFFFFFF
            TastoColoreCarattere = 0
            PreferitiBAR = False
            PreferitiTavoli = False
            PreferitiPalmari = False
            IDHoReCaReparto = -1
            IDHoReCaCentroPrep = -1
            IDHoReCaCentroPrep2 = -1
            CodTipoCalcoloPrezzoArtCombinazione = TipoCalcoloPrzArtCombinazione.RichiestaPrezzo
            MaxGustiArtCombinazione = 0
            TimeStamp = Nothing

            HoReCaCodReparto = String.Empty
            HoReCaDescrReparto = String.Empty
            HoReCaCodCentroPrep = String.Empty
            HoReCaDescrCentroPrep = String.Empty
            HoReCaCodCentroPrep2 = String.Empty
            HoReCaDescrCentroPrep2 = String.Empty

            CodStatoAssortimento = 0
        End Sub
    End Structure


#Region "Variables"
    ''' <summary>
    ''' One connection shared by every query and procedure call in this class; it stays Nothing when
    ''' the parameterless constructor is used.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing
#End Region


    ''' <summary>
    ''' Returns False both when no row matches the IDPV/IDArt pair and when FLAttivo is NULL;
    ''' otherwise returns the column converted with CBool.
    ''' </summary>
    Public Function ItemAttivo(ByVal IDPV As Integer, ByVal IDArt As Integer) As Boolean
        Dim Attivo As Boolean = False
        Dim TempAttivo As Object = Nothing

        ' The two integer IDs are formatted straight into the SQL text, so only numbers can reach
        ' the query here.
        TempAttivo = New TPCommonDB.MSSqlServer().ExecuteScalar(String.Format("SELECT FLAttivo FROM {0} WHERE IDPV = {1} AND IDArt = {2}", TableName, IDPV, IDArt), _DBConn)

        If TempAttivo IsNot Nothing AndAlso Not IsDBNull(TempAttivo) Then
            Attivo = CBool(TempAttivo)
        End If

        Return Attivo
    End Function


    ''' <summary>
    ''' Returns -1 when no row matches, and GetItem(IDPV, IDArt) relies on that value to skip its
    ''' second query.
    ''' </summary>
    Public Function GetItemID(ByVal IDPV As Integer, ByVal IDArt As Integer) As Int64
        Dim ItemID As Int64 = -1
        Dim TempItemID As Object = Nothing

        TempItemID = New TPCommonDB.MSSqlServer().ExecuteScalar(String.Format("SELECT IDArtPVHoReCa FROM {0} WHERE IDPV = {1} AND IDArt = {2}", TableName, IDPV, IDArt), _DBConn)

        If TempItemID IsNot Nothing AndAlso Not IsDBNull(TempItemID) Then
            ItemID = CLng(TempItemID)
        End If

        Return ItemID
    End Function


    ''' <summary>
    ''' Returns the view's column layout as an empty DataTable, passing IDPV and IDArt as the same
    ''' key list that ItemList uses.
    ''' </summary>
    Public Function ItemListSchema() As DataTable

        Return New TPCommonDB.MSSqlServer().GetTableSchema(ViewName, _DBConn, {TableField_IDPV, TableField_IDArt})
    End Function


    ''' <summary>
    ''' Builds a SELECT on the view. Fields {"IDPV","CodArt"}, Filter "FLAttivo = 1" and Sort
    ''' "CodArt" give "SELECT IDPV,CodArt FROM viewArticolo_PuntoVendita_HoReCa WHERE FLAttivo = 1
    ''' ORDER BY CodArt". Filter and Sort are raw SQL fragments appended as written.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQLQuery As String = "SELECT {0} FROM {1}"

        ' A missing or empty field list selects every column with "*", which Item2DataRow and
        ' DataRow2Item need because they touch every column by name.
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQLQuery = String.Format(SQLQuery, "*", ViewName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), ViewName)
        End If

        ' A Filter or Sort that is Nothing, empty or only whitespace adds no clause.
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQLQuery &= " ORDER BY " & Sort

        Return New TPCommonDB.MSSqlServer().GetDataTable(SQLQuery, _DBConn, {TableField_IDPV, TableField_IDArt}, 360)
    End Function


    ''' <summary>
    ''' Takes two queries: GetItemID turns the pair into an ID, then the ID overload reads the full
    ''' row. When no row matches, it returns the SetDefault values with ID = -1.
    ''' </summary>
    Public Function GetItem(ByVal IDPV As Integer, ByVal IDArt As Integer) As ArtHoReCa
        Dim ItemID As Int64 = -1
        Dim Item As ArtHoReCa = Nothing
        Item.SetDefault()
        ItemID = GetItemID(IDPV, IDArt)

        If Not ItemID.Equals(-1L) Then Item = GetItem(ItemID)

        Return Item
    End Function


    ''' <summary>
    ''' When no row has this ID, it returns the SetDefault values. Otherwise every column is
    ''' assigned through implicit conversion from Object, so each of these columns must be non-NULL
    ''' or the assignment throws InvalidCastException.
    ''' </summary>
    Public Function GetItem(ByVal IDArtPVHoReCa As Int64) As ArtHoReCa
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDArtPVHoReCa = {1}", ViewName, IDArtPVHoReCa)
        ' SingleResult asks for a single result set, because only the first row is read.
        Dim DBRead As SqlClient.SqlDataReader = New TPCommonDB.MSSqlServer().ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)
        Dim Item As ArtHoReCa = Nothing

        Item.SetDefault()

        If DBRead.Read Then
            Item.ID = DBRead.Item(TableField_ID)
            Item.IDPV = DBRead.Item(TableField_IDPV)
            Item.IDArt = DBRead.Item(TableField_IDArt)

            Item.Attivo = DBRead.Item(TableField_FLAttivo)
            Item.AbilitaGestGiacenze = DBRead.Item(TableField_FLAbilitaGestGiacenze)
            Item.TastoColoriPersonalizzati = DBRead.Item(TableField_FLTastoColoriPersonalizzati)
            Item.TastoColoreSfondo = DBRead.Item(TableField_TastoColoreSfondo)
            Item.TastoColoreCarattere = DBRead.Item(TableField_TastoColoreCarattere)
            Item.PreferitiBAR = DBRead.Item(TableField_FLPreferitiBAR)
            Item.PreferitiTavoli = DBRead.Item(TableField_FLPreferitiTavoli)
            Item.PreferitiPalmari = DBRead.Item(TableField_FLPreferitiPalmari)
            Item.IDHoReCaReparto = DBRead.Item(TableField_IDHoReCaReparto)
            Item.IDHoReCaCentroPrep = DBRead.Item(TableField_IDHoReCaCentroPrep)
            Item.IDHoReCaCentroPrep2 = DBRead.Item(TableField_IDHoReCaCentroPrep2)
            Item.CodTipoCalcoloPrezzoArtCombinazione = DBRead.Item(TableField_CodTipoCalcoloPrezzoArtCombinazione)
            Item.MaxGustiArtCombinazione = DBRead.Item(TableField_MaxGustiArtCombinazione)

            Item.CodStatoAssortimento = DBRead.Item(TableField_CodStatoAssortimento)

            Item.TimeStamp = DBRead.Item(TableField_TimeStampCol)
        End If

        ' Closing here frees the shared connection; without MARS, a SqlConnection can have only
        ' one open reader, so the next command on _DBConn would fail while this one stayed open.
        DBRead.Close()

        Return Item
    End Function


    ''' <summary>
    ''' Inserts a row and writes the generated ID and timestamp back into the caller's structure
    ''' through ByRef. The names and values arrays are matched by position, so any parameter added
    ''' must go into both at the same index.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArtHoReCa)
        ' The timestamp and ID parameter names given here are the ones whose returned values are
        ' read afterwards through TimeStampFieldValue and IDFieldValue.
        Dim SPParams As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspInsArtPVHoReCa", "@" & TableField_TimeStampCol, "@" & TableField_ID)

        SPParams.ParametersName = {"@" & TableField_IDPV,
                                   "@" & TableField_IDArt,
                                   "@" & TableField_FLAttivo,
                                   "@" & TableField_FLAbilitaGestGiacenze,
                                   "@" & TableField_FLTastoColoriPersonalizzati,
                                   "@" & TableField_TastoColoreSfondo,
                                   "@" & TableField_TastoColoreCarattere,
                                   "@" & TableField_FLPreferitiBAR,
                                   "@" & TableField_FLPreferitiTavoli,
                                   "@" & TableField_FLPreferitiPalmari,
                                   "@" & TableField_IDHoReCaCentroPrep,
                                   "@" & TableField_IDHoReCaCentroPrep2,
                                   "@" & TableField_IDHoReCaReparto,
                                   "@" & TableField_CodTipoCalcoloPrezzoArtCombinazione,
                                   "@" & TableField_MaxGustiArtCombinazione,
                                   "@" & TableField_TimeStampCol,
                                   "@" & TableField_ID}

        ' The last two values, Nothing and -1L, only fill the places of the @TimeStampCol and
        ' @IDArtPVHoReCa parameters whose values are read back after the call.
        SPParams.ParametersValue = {Item.IDPV,
                                    Item.IDArt,
                                    Item.Attivo,
                                    Item.AbilitaGestGiacenze,
                                    Item.TastoColoriPersonalizzati,
                                    Item.TastoColoreSfondo,
                                    Item.TastoColoreCarattere,
                                    Item.PreferitiBAR,
                                    Item.PreferitiTavoli,
                                    Item.PreferitiPalmari,
                                    Item.IDHoReCaCentroPrep,
                                    Item.IDHoReCaCentroPrep2,
                                    Item.IDHoReCaReparto,
                                    Item.CodTipoCalcoloPrezzoArtCombinazione,
                                    Item.MaxGustiArtCombinazione,
                                    Nothing,
                                    -1L}
        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SPParams, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.None, 360)

        ' The returned ID goes through CInt, so it must fit in Int32 even though ID is an Int64.
        Item.ID = CInt(SPParams.IDFieldValue)
        Item.TimeStamp = SPParams.TimeStampFieldValue
    End Sub


    Public Sub UpdItem(ByRef Item As ArtHoReCa)
        ' No ID parameter name is given, because the ID is only sent as an input here and is not
        ' read back.
        Dim SPParams As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspUpdArtPVHoReCa", "@" & TableField_TimeStampCol, Nothing)

        SPParams.ParametersName = {"@" & TableField_ID,
                                   "@" & TableField_IDPV,
                                   "@" & TableField_IDArt,
                                   "@" & TableField_FLAttivo,
                                   "@" & TableField_FLAbilitaGestGiacenze,
                                   "@" & TableField_FLTastoColoriPersonalizzati,
                                   "@" & TableField_TastoColoreSfondo,
                                   "@" & TableField_TastoColoreCarattere,
                                   "@" & TableField_FLPreferitiBAR,
                                   "@" & TableField_FLPreferitiTavoli,
                                   "@" & TableField_FLPreferitiPalmari,
                                   "@" & TableField_IDHoReCaCentroPrep,
                                   "@" & TableField_IDHoReCaCentroPrep2,
                                   "@" & TableField_IDHoReCaReparto,
                                   "@" & TableField_CodTipoCalcoloPrezzoArtCombinazione,
                                   "@" & TableField_MaxGustiArtCombinazione,
                                   "@Original" & TableField_TimeStampCol,
                                   "@" & TableField_TimeStampCol}

        ' Nothing fills the place of the output @TimeStampCol, and it must stay last to match the
        ' order of the names.
        SPParams.ParametersValue = {Item.ID,
                                    Item.IDPV,
                                    Item.IDArt,
                                    Item.Attivo,
                                    Item.AbilitaGestGiacenze,
                                    Item.TastoColoriPersonalizzati,
                                    Item.TastoColoreSfondo,
                                    Item.TastoColoreCarattere,
                                    Item.PreferitiBAR,
                                    Item.PreferitiTavoli,
                                    Item.PreferitiPalmari,
                                    Item.IDHoReCaCentroPrep,
                                    Item.IDHoReCaCentroPrep2,
                                    Item.IDHoReCaReparto,
                                    Item.CodTipoCalcoloPrezzoArtCombinazione,
                                    Item.MaxGustiArtCombinazione,
                                    Item.TimeStamp,
                                    Nothing}

        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SPParams, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.None, 360)

        ' Replaces the sent timestamp with the one returned, so the structure is ready for the
        ' next UpdItem or DelItem.
        Item.TimeStamp = SPParams.TimeStampFieldValue
    End Sub


    ''' <summary>
    ''' Deletes by ID, sending the item's current timestamp as well; no output values are read, so
    ''' Item is left unchanged even though it is passed ByRef.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ArtHoReCa)
        Dim SPParams As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspDelArtPVHoReCa", Nothing, Nothing)

        SPParams.ParametersName = {"@" & TableField_ID,
                                   "@" & TableField_TimeStampCol}

        SPParams.ParametersValue = {Item.ID,
                                    Item.TimeStamp}
        Call New TPCommonDB.MSSqlServer().ExecStoredProcedure(SPParams, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.None, 360)
    End Sub


    ''' <summary>
    ''' Counts rows in TableName rather than the view, so Filter is run against the table's columns,
    ''' unlike ItemList's filter.
    ''' </summary>
    Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
        Dim SQLQuery As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery &= " WHERE " & Filter

        ' COUNT(*) always returns one row, so the scalar is converted straight to Integer without
        ' a null check.
        Return CInt(New TPCommonDB.MSSqlServer().ExecuteScalar(SQLQuery, _DBConn))
    End Function


    ''' <summary>
    ''' Copies every field except TimeStamp into an existing row, so the row must have all the view
    ''' columns it names, for example a row from ItemList without a field list or from
    ''' ItemListSchema.
    ''' </summary>
    Public Sub Item2DataRow(ByVal Item As ArtHoReCa, ByRef ItemRow As DataRow)
        ItemRow(TableField_ID) = Item.ID
        ItemRow(TableField_IDPV) = Item.IDPV
        ItemRow(TableField_IDArt) = Item.IDArt
        ItemRow(TableField_FLAttivo) = Item.Attivo
        ItemRow(TableField_FLAbilitaGestGiacenze) = Item.AbilitaGestGiacenze
        ItemRow(TableField_FLTastoColoriPersonalizzati) = Item.TastoColoriPersonalizzati
        ItemRow(TableField_TastoColoreSfondo) = Item.TastoColoreSfondo
        ItemRow(TableField_TastoColoreCarattere) = Item.TastoColoreCarattere
        ItemRow(TableField_FLPreferitiBAR) = Item.PreferitiBAR
        ItemRow(TableField_FLPreferitiTavoli) = Item.PreferitiTavoli
        ItemRow(TableField_FLPreferitiPalmari) = Item.PreferitiPalmari
        ItemRow(TableField_IDHoReCaReparto) = Item.IDHoReCaReparto
        ItemRow(TableField_IDHoReCaCentroPrep) = Item.IDHoReCaCentroPrep
        ItemRow(TableField_IDHoReCaCentroPrep2) = Item.IDHoReCaCentroPrep2
        ' The enum is written as its numeric string, so PrezzoFisso becomes "4", leaving the
        ' DataTable to convert it to the column's type.
        ItemRow(TableField_CodTipoCalcoloPrezzoArtCombinazione) = Item.CodTipoCalcoloPrezzoArtCombinazione.ToString("D")
        ItemRow(TableField_MaxGustiArtCombinazione) = Item.MaxGustiArtCombinazione

        ItemRow(TableField_HoReCaCodReparto) = Item.HoReCaCodReparto
        ItemRow(TableField_HoReCaDescrReparto) = Item.HoReCaDescrReparto
        ItemRow(TableField_HoReCaCodCentroPrep) = Item.HoReCaCodCentroPrep
        ItemRow(TableField_HoReCaDescrCentroPrep) = Item.HoReCaDescrCentroPrep
        ItemRow(TableField_HoReCaCodCentroPrep2) = Item.HoReCaCodCentroPrep2
        ItemRow(TableField_HoReCaDescrCentroPrep2) = Item.HoReCaDescrCentroPrep2

        ItemRow(TableField_CodStatoAssortimento) = Item.CodStatoAssortimento
    End Sub


    ''' <summary>
    ''' Reverse of Item2DataRow. TimeStamp is not read and stays Nothing. The display strings use
    ''' ToString, so a DBNull value becomes an empty string, while every other column is converted
    ''' implicitly and must be non-NULL.
    ''' </summary>
    Public Function DataRow2Item(ByVal ItemRow As DataRow) As ArtHoReCa
        Dim Item As ArtHoReCa = Nothing

        Item.SetDefault()

        Item.ID = ItemRow.Item(TableField_ID)
        Item.IDPV = ItemRow.Item(TableField_IDPV)
        Item.IDArt = ItemRow.Item(TableField_IDArt)
        Item.Attivo = ItemRow.Item(TableField_FLAttivo)
        Item.AbilitaGestGiacenze = ItemRow.Item(TableField_FLAbilitaGestGiacenze)
        Item.TastoColoriPersonalizzati = ItemRow.Item(TableField_FLTastoColoriPersonalizzati)
        Item.TastoColoreSfondo = ItemRow.Item(TableField_TastoColoreSfondo)
        Item.TastoColoreCarattere = ItemRow.Item(TableField_TastoColoreCarattere)
        Item.PreferitiBAR = ItemRow.Item(TableField_FLPreferitiBAR)
        Item.PreferitiTavoli = ItemRow.Item(TableField_FLPreferitiTavoli)
        Item.PreferitiPalmari = ItemRow.Item(TableField_FLPreferitiPalmari)
        Item.IDHoReCaReparto = ItemRow.Item(TableField_IDHoReCaReparto)
        Item.IDHoReCaCentroPrep = ItemRow.Item(TableField_IDHoReCaCentroPrep)
        Item.IDHoReCaCentroPrep2 = ItemRow.Item(TableField_IDHoReCaCentroPrep2)
        ' The numeric column value is converted implicitly to the enum, for example 2 becomes
        ' PrezzoMax.
        Item.CodTipoCalcoloPrezzoArtCombinazione = ItemRow.Item(TableField_CodTipoCalcoloPrezzoArtCombinazione)
        Item.MaxGustiArtCombinazione = ItemRow.Item(TableField_MaxGustiArtCombinazione)

        Item.HoReCaCodReparto = ItemRow.Item(TableField_HoReCaCodReparto).ToString
        Item.HoReCaDescrReparto = ItemRow.Item(TableField_HoReCaDescrReparto).ToString
        Item.HoReCaCodCentroPrep = ItemRow.Item(TableField_HoReCaCodCentroPrep).ToString
        Item.HoReCaDescrCentroPrep = ItemRow.Item(TableField_HoReCaDescrCentroPrep).ToString
        Item.HoReCaCodCentroPrep2 = ItemRow.Item(TableField_HoReCaCodCentroPrep2).ToString
        Item.HoReCaDescrCentroPrep2 = ItemRow.Item(TableField_HoReCaDescrCentroPrep2).ToString

        Item.CodStatoAssortimento = ItemRow.Item(TableField_CodStatoAssortimento)

        Return Item
    End Function


    ''' <summary>
    ''' Opens the connection that every other method shares; it stays open until Dispose.
    ''' </summary>
    Public Sub New(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)
        Dim DB As New TPCommonDB.MSSqlServer

        _DBConn = DB.OpenDBConn(DBParams, 400, 120)
    End Sub


    ''' <summary>
    ''' The only check is that a department is set: an item fresh from SetDefault has
    ''' IDHoReCaReparto = -1 and returns IDHoReCaRepartoObbligatorio. Item is passed ByRef but not
    ''' changed.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ArtHoReCa) As CheckItemResult
        Dim ReturnValue As CheckItemResult = CheckItemResult.OK

        If Item.IDHoReCaReparto.Equals(-1) Then
            ReturnValue = CheckItemResult.IDHoReCaRepartoObbligatorio

            Return ReturnValue
        End If

        Return ReturnValue
    End Function


    ''' <summary>
    ''' Builds an instance with no connection, so the database methods receive Nothing as their
    ''' connection.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        _DBConn = Nothing
    End Sub

#Region " IDisposable Support "
    ''' <summary>
    ''' Set after the first Dispose call, so that later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The connection is closed and released only once, and only on an explicit Dispose(True)
        ' call, since managed objects should not be touched from a finalizer.
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    ' Setting the field to Nothing makes the IsNot Nothing test skip the close if
                    ' this branch is reached again.
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub
#End Region

    ''' <summary>
    ''' Call this when finished with the instance, so that the connection opened by the constructor
    ''' is closed and released.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
