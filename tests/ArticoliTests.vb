Imports System.Data.SqlClient

' Articoli through the SQL Server stand-in.
Public Class ArticoliTests

    ''' <summary>
    ''' Runs one article through insert, read, update and delete, and checks that an update carrying
    ''' an outdated TimeStamp is refused with an SqlException whose message mentions Articolo.
    ''' </summary>
    <Fact>
    Public Sub AddGetUpdDel_RoundTripAndStaleVersionRefused()
        Using db As New Articoli(Params())
            Dim a = NewArticle("Pasta di semola")
            a.HoReCaCodTipoArt = Articoli.HoReCaTipoArt.Variante
            a.HoReCaCodTipoVariante = Articoli.HoReCaTipoVar.Standard
            a.QtaConf = 0.5D
            db.AddItem(a)
            Assert.True(a.ID > 0)

            Dim read = db.GetItem(a.ID)
            Assert.Equal(a.Codice, read.Codice)
            Assert.Equal("Pasta di semola", read.Descrizione)
            Assert.Equal(Articoli.CodStato.Nuovo, read.CodStato)
            Assert.Equal(0.5D, read.QtaConf)
            ' AliquotaIVA, SiglaUnitaMisura and HoReCaCodiceVariante are not set by this test, so
            ' these checks cover values the article gets when stored or read back.
            Assert.Equal(22D, read.AliquotaIVA)
            Assert.Equal("PZ", read.SiglaUnitaMisura)
            Assert.True(read.HoReCaCodiceVariante > 0)
            ' AddItem hands the stored TimeStamp back to a, and the stale-version check below
            ' relies on that value.
            Assert.Equal(a.TimeStamp, read.TimeStamp)

            read.Descrizione = "Pasta di grano duro"
            db.UpdItem(read)
            Assert.Equal("Pasta di grano duro", db.GetItem(a.ID).Descrizione)

            Dim stale = read
            ' The TimeStamp taken before the update no longer matches the stored row, so UpdItem
            ' must throw instead of overwriting the newer description.
            stale.TimeStamp = a.TimeStamp
            Dim ex = Assert.Throws(Of SqlException)(Sub() db.UpdItem(stale))
            Assert.Contains("Articolo", ex.Message)

            db.DelItem(read)
            Assert.False(db.ItemExist(a.ID))
        End Using
    End Sub

    ''' <summary>
    ''' Follows the numeric state read by ArticleState: 4 after insert, 0 after ResetCodStato, 1
    ''' after an update and 2 after a delete, with a reset before each step so it starts from 0.
    ''' </summary>
    <Fact>
    Public Sub StateRules_InsertUpdateDeleteAndReset()
        Using db As New Articoli(Params())
            Dim a = AddArticle()
            Assert.Equal(4, CInt(ArticleState(a.ID)))

            db.ResetCodStato(a.ID)
            Assert.Equal(0, CInt(ArticleState(a.ID)))

            Dim read = db.GetItem(a.ID)
            db.UpdItem(read)
            Assert.Equal(1, CInt(ArticleState(a.ID)))

            db.ResetCodStato(a.ID)
            read = db.GetItem(a.ID)
            db.DelItem(read)
            Assert.Equal(2, CInt(ArticleState(a.ID)))

            ' After DelItem the row still exists in state 2, and resetting that state is what
            ' makes ItemExist report it gone.
            db.ResetCodStato(a.ID)
            Assert.False(db.ItemExist(a.ID))
        End Using
    End Sub

    ''' <summary>
    ''' Each step breaks one more rule and leaves the earlier breaches in place, so every expected
    ''' result shows that rule being checked ahead of all those broken before it.
    ''' </summary>
    <Fact>
    Public Sub CheckItem_ReturnsTheFirstRuleBroken()
        Using db As New Articoli(Params())
            Dim saved = AddArticle()
            Dim a = NewArticle()
            Assert.Equal(Articoli.CheckItemResult.OK, db.CheckItem(a, True, False))
            a.Codice = saved.Codice
            Assert.Equal(Articoli.CheckItemResult.CodiceNonUnivoco, db.CheckItem(a, True, False))
            ' A code of a single space counts as missing.
            a.Codice = " "
            Assert.Equal(Articoli.CheckItemResult.CodiceObbligatorio, db.CheckItem(a, True, False))
            ' With the second argument False the blank code is no longer reported, and setting
            ' only the third argument then brings CategoriaObbligatoria for this article.
            Assert.Equal(Articoli.CheckItemResult.OK, db.CheckItem(a, False, False))
            Assert.Equal(Articoli.CheckItemResult.CategoriaObbligatoria, db.CheckItem(a, False, True))
            a.FLAbilitaGestLotti = True
            Assert.Equal(Articoli.CheckItemResult.GGConservazioneLottoZero, db.CheckItem(a, False, False))
            a.GGConservazioneLotto = 3
            ' A nonzero GGConservazioneLotto moves the failure on to the ATM lot days, which are
            ' still zero.
            Assert.Equal(Articoli.CheckItemResult.GGConservazioneLottoATMZero, db.CheckItem(a, False, False))
            ' Turning lot handling off clears both lot rules, so the HoReCa variant type set next
            ' is the only breach.
            a.FLAbilitaGestLotti = False
            a.HoReCaCodTipoArt = Articoli.HoReCaTipoArt.Variante
            Assert.Equal(Articoli.CheckItemResult.HoReCaTipoVarianteErrato, db.CheckItem(a, False, False))
            a.IDRepartoCassa = -1
            Assert.Equal(Articoli.CheckItemResult.RepartoCassaObbligatorio, db.CheckItem(a, False, False))
            a.IDAliquotaIVA = -1
            Assert.Equal(Articoli.CheckItemResult.AliquotaIVAObbligatoria, db.CheckItem(a, False, False))
            a.IDUnitaMisuraConf = -1
            Assert.Equal(Articoli.CheckItemResult.UnitaMisuraConfezioneObbligatoria, db.CheckItem(a, False, False))
            ' With every rule broken above still broken, an empty description is the one reported.
            a.Descrizione = ""
            Assert.Equal(Articoli.CheckItemResult.DescrizioneObbligatoria, db.CheckItem(a, False, False))
        End Using
    End Sub

    <Fact>
    Public Sub SingleValueLookups()
        Using db As New Articoli(Params())
            Dim a = AddArticle()
            Dim code = NewCode("E")
            ' The cash-register code is stored with a last sale date, and both are read back below
            ' through GetDataUltimaVenditaCasse and UltimoCodiceCassa.
            Sql(String.Format("INSERT INTO Articolo_CodiciCassa (IDArt, Codice, DataUltimaVendita) VALUES ({0}, '{1}', '2026-11-30')", a.ID, code))

            Assert.True(db.ItemExist(a.ID))
            Assert.Equal(a.ID, db.GetItemID(a.Codice))
            ' Not-found results differ by method: -1 from GetItemID and GetItemIDRepartoCassa, and
            ' an empty string from GetItemCode.
            Assert.Equal(-1, db.GetItemID(NewCode()))
            Assert.Equal(a.Codice, db.GetItemCode(a.ID))
            Assert.Equal("", db.GetItemCode(-5))
            Assert.Equal(0S, db.GetItemHoReCaCodeVariante(a.ID))
            Assert.Equal(a.IDRepartoCassa, db.GetItemIDRepartoCassa(a.ID))
            Assert.Equal(-1, db.GetItemIDRepartoCassa(-5))
            Assert.Equal(22D, db.GetAliquotaIVA(a.ID))
            Assert.Equal(New Date(2026, 11, 30), db.GetDataUltimaVenditaCasse(a.ID))
            Assert.Equal(code, db.GetItem(a.ID).UltimoCodiceCassa)
        End Using
    End Sub

    <Fact>
    Public Sub Lists_FilterSortSchemaAndCount()
        Using db As New Articoli(Params())
            Dim b = AddArticle("Beta"), c = AddArticle("Alfa")
            Dim filter = String.Format("IDArt IN ({0}, {1})", b.ID, c.ID)

            ' GetItemIDs orders by the given column, so c (Alfa) comes before b (Beta) although b
            ' was added first.
            Assert.Equal({c.ID, b.ID}, db.GetItemIDs(filter, "Descrizione"))
            Assert.Equal(2, db.Count(filter))
            Dim list = db.ItemList({"IDArt", "Descrizione", "AliquotaIVA"}, filter, "Descrizione DESC")
            ' The list honours the DESC order, putting Beta in the first row.
            Assert.Equal("Beta", list.Rows(0)("Descrizione"))
            ' Rows.Find needs a primary key on the returned table, so this also checks that
            ' ItemList keys its rows by the article ID.
            Assert.Equal(22D, CDec(list.Rows.Find(c.ID)("AliquotaIVA")))

            Dim schema = db.ItemListSchema()
            ' ItemListSchema gives the columns without any row. Item2DataRow fills a new row from
            ' a read item, and Find by b.ID shows that the schema carries the key too.
            Assert.Equal(0, schema.Rows.Count)
            Dim row = schema.NewRow()
            Articoli.Item2DataRow(db.GetItem(b.ID), row, Nothing)
            schema.Rows.Add(row)
            Assert.Equal("Beta", schema.Rows.Find(b.ID)("Descrizione"))
        End Using
    End Sub

    <Fact>
    Public Sub PagedIDs_FollowTheChosenOrder()
        Using db As New Articoli(Params())
            Dim tag = NewCode("PG")
            ' Descriptions tag+C, tag+A and tag+B are added in that order, so ids holds the IDs in
            ' insert order, not in name order.
            Dim ids = {"C", "A", "B"}.Select(Function(d)
                                                    Dim a = NewArticle(tag & d)
                                                    db.AddItem(a)
                                                    Return a.ID.ToString()
                                                End Function).ToArray()
            Dim filter = String.Format("Descrizione LIKE '{0}%'", tag)
            ' Three matches at two per page make two pages. Ordered by description, page 1 holds A
            ' and B (ids(1), ids(2)) and page 2 holds C alone.
            Assert.Equal(2, db.GetPageCount(2, filter))
            Assert.Equal({ids(1), ids(2)}, db.GetPageIDs(1, 2, filter, Articoli.TipoOrdinamentoElencoPaginato.Descrizione))
            Assert.Equal({ids(0)}, db.GetPageIDs(2, 2, filter, Articoli.TipoOrdinamentoElencoPaginato.Descrizione))
        End Using
    End Sub

    <Fact>
    Public Sub GetIDArtByAllCode_NeedsEveryPartInAnyOrder()
        Using db As New Articoli(Params())
            Dim tag = NewCode("Q")
            Dim both = NewArticle(), one = NewArticle()
            both.Codice = tag & "H10X" & "H20"
            one.Codice = tag & "H20"
            db.AddItem(both)
            db.AddItem(one)
            ' Spaces split the search into parts that must all appear in the code, in any order,
            ' and runs of spaces are skipped. The tag, H20 and H10 occur together only in both's
            ' code, where H10 comes first.
            Assert.Equal({both.ID.ToString()}, db.GetIDArtByAllCode(tag & " H20  H10"))
            ' Both codes contain the tag and H20, so both IDs come back, with both first since it
            ' was added first.
            Assert.Equal({both.ID.ToString(), one.ID.ToString()}, db.GetIDArtByAllCode(tag & "*H20"))
            ' A search of only spaces gives an empty result, not every article.
            Assert.Empty(db.GetIDArtByAllCode("  "))
        End Using
    End Sub

    ''' <summary>
    ''' Both descriptions start with the tag, but only the article given a price in tier 2 of the
    ''' default cluster comes back, with that tier's taxed price as PrezzoVendIvato.
    ''' </summary>
    <Fact>
    Public Sub TouchList_ArticlesWithAPriceInTheTier()
        Using db As New Articoli(Params())
            Dim tag = NewCode("TT")
            Dim priced = AddArticle(tag & " prezzato"), unpriced = AddArticle(tag & " senza prezzo")
            Dim cluster = CInt(Sql("SELECT IDClusterPrezzi FROM ClusterPrezzi WHERE FLDefault = 1"))
            Sql(String.Format("UPDATE Articolo_PrezzoVendCluster SET PrezzoVend2 = 10, PrezzoVendIvato2 = 12.2 WHERE IDArt = {0} AND IDClusterPrezzi = {1}", priced.ID, cluster))

            Dim list = db.TPTouch_ItemList("?" & tag, cluster, 2)
            Assert.Equal(1, list.Rows.Count)
            Assert.Equal(priced.ID, CInt(list.Rows(0)("IDArt")))
            Assert.Equal(12.2D, CDec(list.Rows(0)("PrezzoVendIvato")))
            ' Searching by each exact code gives the same split: the unpriced article stays out
            ' even when named.
            Assert.Equal(1, db.TPTouch_ItemList(priced.Codice, cluster, 2).Rows.Count)
            Assert.Equal(0, db.TPTouch_ItemList(unpriced.Codice, cluster, 2).Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' With a supplier and a store, only the article linked to that supplier is listed, and
    ''' FLAttivo comes from its row for that store. Fields are named with their view because both
    ''' views appear in the result.
    ''' </summary>
    <Fact>
    Public Sub SelectionItemList_JoinsTheSupplierAndTheStore()
        Using db As New Articoli(Params())
            Dim a = AddArticle(), other = AddArticle()
            Dim forn = Lookup("Fornitore", "IDFornitore")
            Dim pv = Lookup("PuntoVendita", "IDPV")
            Sql(String.Format("INSERT INTO Fornitore_Articoli (IDFornitore, IDArt, CodArtForn) VALUES ({0}, {1}, 'F1')", forn, a.ID))
            Sql(String.Format("INSERT INTO Articolo_PuntoVendita_HoReCa (IDPV, IDArt, FLAttivo) VALUES ({0}, {1}, 1)", pv, a.ID))

            Dim list = db.SelectionItemList(forn, pv, {"viewElencoArticoli.IDArt", "viewElencoArticoli.Codice", "viewArticolo_PuntoVendita_HoReCa.FLAttivo"}, Nothing, Nothing)
            Assert.Equal(1, list.Rows.Count)
            Assert.Equal(a.Codice, list.Rows(0)("Codice"))
            Assert.True(CBool(list.Rows(0)("FLAttivo")))
            ' Called with only fields and a filter, the filter alone chooses the row.
            Assert.Equal(1, db.SelectionItemList(Fields:={"IDArt"}, Filter:="IDArt = " & other.ID).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TransmissionStates_SetAndInitialLoads()
        Using db As New Articoli(Params())
            Dim withCode = AddArticle(), withoutCode = AddArticle(), onScale = AddArticle()
            For Each a In {withCode, withoutCode, onScale}
                ' Every article starts from state 0, so each check below sees only what the call
                ' under test set.
                db.ResetCodStato(a.ID)
            Next
            Sql(String.Format("INSERT INTO Articolo_CodiciCassa (IDArt, Codice) VALUES ({0}, '{1}')", withCode.ID, NewCode("E")))
            Sql(String.Format("INSERT INTO Articolo_CodiciBilancia (IDArt, IDBancoBilancia, Codice) VALUES ({0}, 1, '{1}')", onScale.ID, NewCode("B")))

            db.SetArtStatus(withoutCode.ID, Articoli.CodStato.DaVerificare, True)
            ' With the third argument True, both DaVerificare and NonTrattato leave this article,
            ' which has no cash-register code, at 999. Nessuno without that argument brings it
            ' back to 0.
            Assert.Equal(999, CInt(ArticleState(withoutCode.ID)))
            db.SetArtStatus(withoutCode.ID, Articoli.CodStato.NonTrattato, True)
            Assert.Equal(999, CInt(ArticleState(withoutCode.ID)))
            db.SetArtStatus(withoutCode.ID, Articoli.CodStato.Nessuno)
            Assert.Equal(0, CInt(ArticleState(withoutCode.ID)))

            ' The cash-register initial load marks only the article with an Articolo_CodiciCassa
            ' row (state 1) and leaves the one without at 0. The scale load marks the article with
            ' a scale code.
            db.SetAllArticleStatusForECRInitialLoad(Nothing)
            Assert.Equal(1, CInt(ArticleState(withCode.ID)))
            Assert.Equal(0, CInt(ArticleState(withoutCode.ID)))
            db.SetAllArticleStatusForScaleInitialLoad()
            Assert.Equal(1, CInt(ArticleState(onScale.ID)))
        End Using
    End Sub

    ''' <summary>
    ''' The first offer is active in otherPv and pv, stored as a '|'-joined list, and the second in
    ''' pv alone. Loading for otherPv must move only the first from CodStato 2 to 3.
    ''' </summary>
    <Fact>
    Public Sub ECRInitialLoad_ResendsTheActiveOffersOfTheStores()
        Dim pv = Lookup("PuntoVendita", "IDPV"), otherPv = Lookup("PuntoVendita", "IDPV")
        Sql(String.Format("INSERT INTO OffertaTestata (Codice, CodStato, IDPVAttivazione) VALUES ('{0}', 2, '{1}|{2}'), ('{3}', 2, '{2}')", NewCode("O"), otherPv, pv, NewCode("O")))
        ' Wrapping the list in '|' on both sides lets LIKE find otherPv as a whole element
        ' anywhere in it, so an ID of 1 does not match 12.
        Dim ids = Sql(String.Format("SELECT GROUP_CONCAT(IDOffertaTestata ORDER BY IDOffertaTestata) FROM OffertaTestata WHERE CONCAT('|', IDPVAttivazione, '|') LIKE '%|{0}|%'", otherPv)).ToString()
        Using db As New Articoli(Params())
            db.SetAllArticleStatusForECRInitialLoad({otherPv.ToString()})
        End Using
        ' Exactly "3" means a single offer lists otherPv and that it now has state 3.
        Assert.Equal("3", Sql(String.Format("SELECT GROUP_CONCAT(CodStato) FROM OffertaTestata WHERE IDOffertaTestata IN ({0})", ids)).ToString())
        ' The offer of pv alone is left at state 2.
        Assert.Equal(1, CInt(Sql(String.Format("SELECT COUNT(*) FROM OffertaTestata WHERE IDPVAttivazione = '{0}' AND CodStato = 2", pv))))
    End Sub

    <Fact>
    Public Sub ItemListVariazioniOfferte_ArticlesOfOffersWithChanges()
        Using db As New Articoli(Params())
            Dim a = AddArticle()
            Sql(String.Format("INSERT INTO OffertaTestata (Codice, CodStato) VALUES ('{0}', 1)", NewCode("O")))
            ' MAX gives the offer just inserted. The detail row then ties the article to it with
            ' CodTipoEntitaAnag 2, and the article must show up once with that offer's ID.
            Dim offer = CInt(Sql("SELECT MAX(IDOffertaTestata) FROM OffertaTestata"))
            Sql(String.Format("INSERT INTO OffertaDettaglio (IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag) VALUES ({0}, 2, {1})", offer, a.ID))

            Dim rows = db.ItemListVariazioniOfferte().Select("IDArt = " & a.ID)
            Assert.Single(rows)
            Assert.Equal(offer, CInt(rows(0)("IDOffertaTestata")))
        End Using
    End Sub

    ''' <summary>
    ''' After merging source into target, the cash-register code and the purchase prices belong to
    ''' the target while its taxed sale prices stay 0, the source is gone, and the target's state is
    ''' 1.
    ''' </summary>
    <Fact>
    Public Sub UnisciArticolo_MovesRowsAndPricesThenDeletesTheSource()
        Using db As New Articoli(Params())
            Dim source = AddArticle(), target = AddArticle()
            ' Resetting the target first makes the state 1 checked at the end a result of the
            ' merge.
            db.ResetCodStato(target.ID)
            Dim code = NewCode("E")
            Sql(String.Format("INSERT INTO Articolo_CodiciCassa (IDArt, Codice) VALUES ({0}, '{1}')", source.ID, code))
            Sql(String.Format("UPDATE Articolo_PrezzoVendCluster SET PrezzoAcq = 3, PrezzoVend = 5, PrezzoVendIvato = 6.1 WHERE IDArt = {0}", source.ID))

            db.UnisciArticolo(source.ID, target.ID, True, False)

            Assert.Equal(target.ID, CInt(Sql(String.Format("SELECT IDArt FROM Articolo_CodiciCassa WHERE Codice = '{0}'", code))))
            Assert.Equal(3D, CDec(Sql("SELECT MIN(PrezzoAcq) FROM Articolo_PrezzoVendCluster WHERE IDArt = " & target.ID)))
            Assert.Equal(0D, CDec(Sql("SELECT MAX(PrezzoVendIvato) FROM Articolo_PrezzoVendCluster WHERE IDArt = " & target.ID)))
            Assert.False(db.ItemExist(source.ID))
            Assert.Equal(1, CInt(ArticleState(target.ID)))
            ' Merging an article into itself is refused with an SqlException.
            Assert.Throws(Of SqlException)(Sub() db.UnisciArticolo(target.ID, target.ID, False, False))
        End Using
    End Sub

    <Fact>
    Public Sub BillOfMaterialsAndEcommerceFlag()
        Using db As New Articoli(Params())
            Dim a = AddArticle()
            ' With no bill-of-materials row the method gives 0. After two rows it gives the newest
            ' ID, and HasDiBa turns True.
            Assert.Equal(0, db.GetIDUltimoAbbinamentoCompDistintaBase(-1, a.ID))
            Sql(String.Format("INSERT INTO Articolo_DistintaBase (IDArt, Descrizione) VALUES ({0}, 'x'), ({0}, 'y')", a.ID))
            Dim newest = CInt(Sql("SELECT MAX(IDArtDistintaBase) FROM Articolo_DistintaBase WHERE IDArt = " & a.ID))
            Assert.Equal(newest, db.GetIDUltimoAbbinamentoCompDistintaBase(1, a.ID))
            Assert.True(db.GetItem(a.ID).HasDiBa)

            ' The flag is set straight in the table, so that ResetFLImgTOEComm alone is what
            ' clears it.
            Sql("UPDATE Articolo SET FLImgToEComm = 1 WHERE IDArt = " & a.ID)
            db.ResetFLImgTOEComm(a.ID)
            Assert.False(db.GetItem(a.ID).FLImgToEComm)
        End Using
    End Sub

End Class
