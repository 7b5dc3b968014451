Imports System.Data.SqlClient

' LogicaGestArt through the SQL Server stand-in, on data each test inserts itself.
Public Class LogicaGestArtTests

    ''' <summary>
    ''' Builds an UPDATE from raw SQL assignments. With the default cluster argument of 0 no cluster
    ''' condition is added, so every price row of the article changes. For example, SetPrices(5,
    ''' "PrezzoAcq = 8") runs "UPDATE Articolo_PrezzoVendCluster SET PrezzoAcq = 8 WHERE IDArt = 5".
    ''' </summary>
    Private Shared Sub SetPrices(ByVal IDArt As Integer, ByVal Assignments As String, Optional ByVal IDClusterPrezzi As Integer = 0)
        Sql(String.Format("UPDATE Articolo_PrezzoVendCluster SET {0} WHERE IDArt = {1}{2}", Assignments, IDArt,
                          If(IDClusterPrezzi = 0, "", " AND IDClusterPrezzi = " & IDClusterPrezzi)))
    End Sub

    ''' <summary>A new article already sent to the tills (state 0) with a shelf layout of its own.</summary>
    Private Shared Function AcceptedArticle(Optional ByVal IDGruppoArt As Integer = -1) As Articoli.Articolo
        Dim a = NewArticle()
        a.IDGruppoArt = IDGruppoArt
        a.IDLayoutEtichettaStandard = Lookup("LayoutEtichetta", "IDLayoutEtichetta", ", CodTipo", ", 1")
        Using db As New Articoli(Params())
            db.AddItem(a)
            ' ResetCodStato must run after AddItem because it works on the ID that AddItem assigns
            ' to a.
            db.ResetCodStato(a.ID)
        End Using
        Return a
    End Function

    ''' <summary>A new price cluster, whose trigger gives every article a zero price row.</summary>
    Private Shared Function AddEmptyCluster() As Integer
        Sql(String.Format("INSERT INTO ClusterPrezzi (Codice, Descrizione) VALUES ('{0}', 'Vuoto')", NewCode("CL")))
        ' The new cluster's ID is read back as the largest cluster ID, which relies on IDs growing
        ' with each insert.
        Return CInt(Sql("SELECT MAX(IDClusterPrezzi) FROM ClusterPrezzi"))
    End Function

    ''' <summary>
    ''' A cluster of 0 stands for the default cluster, in the same way as in SetPrices.
    ''' </summary>
    Private Shared Function Price(ByVal IDArt As Integer, Optional ByVal IDClusterPrezzi As Integer = 0) As ArtPrezziVendCluster.ArtPrezzoVendCluster
        Using db As New ArtPrezziVendCluster(Params())
            Return db.GetItem(IDArt, If(IDClusterPrezzi = 0, DefaultCluster(), IDClusterPrezzi))
        End Using
    End Function

    Private Shared Function ShelfLabelMask(ByVal IDArt As Integer) As String
        ' Yields the label cause code only when a label count above zero and a layout other than
        ' -1 are both set, and an empty string otherwise. An empty result therefore means no label
        ' is queued, and callers compare only the first 8 characters.
        Return Sql("SELECT IF(NumEtichetteStampare > 0 AND IDLayoutEtichettaStampare <> -1, CodCausaleEtichetteStampare, '') FROM Articolo WHERE IDArt = " & IDArt).ToString()
    End Function

    <Fact>
    Public Sub UpdStoricoPrzVend_RecordsTheEditedRows()
        Dim a = AddArticle(), cluster = DefaultCluster()
        Dim logic As New LogicaGestArt(Params())
        Using dbP As New ArtPrezziVendCluster(Params()), dbS As New ArticoloStoricoPrezziVend(Params())
            ' old is the baseline, and the copy is edited so that exactly one row differs from it.
            Dim old = dbP.ItemList(Nothing, "IDArt = " & a.ID)
            Dim edited = old.Copy()
            ' Find takes the key as (IDClusterPrezzi, IDArt), the key order of the price list.
            edited.Rows.Find({cluster, a.ID})("PrezzoVendIvato") = 2.5D
            ' history starts as an empty schema table that UpdStoricoPrzVend fills in memory. The
            ' last assertion checks that the same single row was also stored in the database.
            Dim history = dbS.ItemListSchema()
            Dim clusters = Table("SELECT * FROM ClusterPrezzi", "IDClusterPrezzi")

            logic.UpdStoricoPrzVend(edited, old, ArticoloStoricoPrezziVend.Causale.ModificaManualeArticolo, history, LookupTable("CausaleStoricoPrzVend"), clusters)

            ' The article has a price row in every cluster, yet only the edited row yields a
            ' history row, and its DescrCausale comes from the cause lookup table that was passed
            ' in.
            Dim row = Assert.Single(history.Rows.Cast(Of DataRow)())
            Assert.Equal(2.5D, CDec(row("PrezzoVendIvato")))
            Assert.Equal("Modifica manuale articolo", row("DescrCausale"))
            Assert.Equal(1, dbS.ItemList(Nothing, "IDArt = " & a.ID).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub UpdStoricoPrzAcq_RecordsChangedPurchasePricesWithTheLastInfo()
        Dim a = AddArticle(), cluster = DefaultCluster(), forn = Lookup("Fornitore", "IDFornitore")
        ' Seeds an earlier purchase history row with a supplier, supplier code X1, gross price 5
        ' and discount text '10'; the new history row is expected to copy these.
        Sql(String.Format("INSERT INTO Articolo_StoricoPrezziAcq (IDClusterPrezzi, IDArt, Data, IDFornitore, CodArtForn, PrezzoAcq, ScontoPerc, PrezzoAcqNetto) VALUES ({0}, {1}, '2026-01-01', {2}, 'X1', 5, '10', 4.5)", cluster, a.ID, forn))
        Dim logic As New LogicaGestArt(Params())
        Using dbP As New ArtPrezziVendCluster(Params()), dbS As New ArticoloStoricoPrezziAcq(Params())
            Dim old = dbP.ItemList(Nothing, "IDArt = " & a.ID)
            Dim edited = old.Copy()
            edited.Rows.Find({cluster, a.ID})("PrezzoAcq") = 4.8D

            ' The edited price is recorded at the given date and time, which the filter below
            ' matches as '20260801 09:00'.
            logic.UpdStoricoPrzAcq(edited, old, ArticoloStoricoPrezziAcq.Causale.DocumentoAcquisto, New Date(2026, 8, 1, 9, 0, 0))

            Dim rows = dbS.ItemList(Nothing, "IDArt = " & a.ID & " AND Data = '20260801 09:00'")
            Dim row = Assert.Single(rows.Rows.Cast(Of DataRow)())
            Assert.Equal(forn, CInt(row("IDFornitore")))
            Assert.Equal("X1", row("CodArtForn"))
            ' Gross price, discount, supplier and code come from the last history row, while the
            ' edited 4.8 is stored as the net price.
            Assert.Equal(5D, CDec(row("PrezzoAcq")))
            Assert.Equal("10", row("ScontoPerc"))
            Assert.Equal(4.8D, CDec(row("PrezzoAcqNetto")))
            ' Two rows: the seeded one plus the single new one, since no other cluster row was
            ' edited.
            Assert.Equal(2, dbS.ItemList(Nothing, "IDArt = " & a.ID).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CheckApplicazionePrezziVendFuturi_AppliesTodaysScheduledPrices()
        Dim baseChange = AcceptedArticle(), tierChange = AcceptedArticle(), cluster = DefaultCluster()
        ' Both scheduled rows are dated today with cause code 3. A zero in a price column leaves
        ' that price untouched, so baseChange schedules only the base gross price 12.2 and
        ' tierChange only the second gross price 5.
        Sql(String.Format("INSERT INTO Articolo_StoricoPrezziVend (IDClusterPrezzi, IDArt, Data, CodCausale, PrezzoVendIvato, PrezzoVendIvato2) VALUES ({0}, {1}, CURDATE(), 3, 12.2, 0), ({0}, {2}, CURDATE(), 3, 0, 5)", cluster, baseChange.ID, tierChange.ID))
        ' Gives tierChange a nonzero base price, so the test can show that the zero in its
        ' schedule does not overwrite it.
        SetPrices(tierChange.ID, "PrezzoVend = 3, PrezzoVendIvato = 3.66")

        Call New LogicaGestArt(Params()).CheckApplicazionePrezziVendFuturi(cluster)

        Dim p = Price(baseChange.ID)
        Assert.Equal(12.2D, p.PrezzoVendIvato)
        ' 10 is 12.2 divided by 1.22, so the net price is derived from the applied gross price.
        Assert.Equal(10D, p.PrezzoVend)
        ' Changing the base price keeps state 0 and queues a label, while a change to the second
        ' price alone moves the article to state 1 and queues none.
        Assert.Equal(0, CInt(ArticleState(baseChange.ID)))
        Assert.Equal("00000100", ShelfLabelMask(baseChange.ID).Substring(0, 8))
        Assert.Equal({3.66D, 5D}, {Price(tierChange.ID).PrezzoVendIvato, Price(tierChange.ID).PrezzoVendIvato2})
        Assert.Equal(1, CInt(ArticleState(tierChange.ID)))
        Assert.Equal("", ShelfLabelMask(tierChange.ID))
    End Sub

    <Fact>
    Public Sub CopiaPrezziVenditaGruppoArticoli_CopiesPricesAndRecomputesMarginAndMarkup()
        Dim source = AddArticle(), target = AddArticle(), cluster = DefaultCluster()
        SetPrices(source.ID, "PrezzoVend = 10, PrezzoVendIvato = 12.2, PrezzoVend2 = 9, PrezzoVendIvato2 = 10.98")
        ' Only the target's purchase price is set, so the margin and markup below are computed
        ' against 8.
        SetPrices(target.ID, "PrezzoAcq = 8")
        Dim logic As New LogicaGestArt(Params())
        Using dbP As New ArtPrezziVendCluster(Params())
            Dim grid = dbP.ItemList(Nothing, "IDArt = " & target.ID)
            logic.CopiaPrezziVenditaGruppoArticoli(target.ID, source.ID, grid)
            Dim row = grid.Rows.Find({cluster, target.ID})
            Assert.Equal(12.2D, CDec(row("PrezzoVendIvato")))
            ' Markup is (10 - 8) / 8 = 25 percent, margin is (10 - 8) / 10 = 20 percent, and the
            ' second markup is (9 - 8) / 8 = 12.5 percent. All three use the copied net prices and
            ' the target's own purchase price.
            Assert.Equal(25D, CDec(row("PercRicarico")))
            Assert.Equal(20D, CDec(row("PercMargine")))
            Assert.Equal(12.5D, CDec(row("PercRicarico2")))

            ' With a DataSet, the copy is checked on the first table, a fresh list of the target,
            ' while grid sits in second place.
            Dim ds As New DataSet
            ds.Tables.Add(dbP.ItemList(Nothing, "IDArt = " & target.ID))
            ds.Tables.Add(grid)
            logic.CopiaPrezziVenditaGruppoArticoli(target.ID, source.ID, ds)
            Assert.Equal(10.98D, CDec(ds.Tables(0).Rows.Find({cluster, target.ID})("PrezzoVendIvato2")))
        End Using
    End Sub

    <Fact>
    Public Sub GetInfoGestPrzVendArt_FromPurchaseHistoryRecalculatesFromMarkupThenSaves()
        ' a and member share one article group, so saving a's prices also reaches member.
        Dim group = Lookup("GruppoArticoli", "IDGruppoArt")
        Dim a = AcceptedArticle(group), member = AcceptedArticle(group), cluster = DefaultCluster()
        Dim pv = Lookup("PuntoVendita", "IDPV", ", IDClusterPrezzi", ", " & cluster)
        Dim forn = Lookup("Fornitore", "IDFornitore")
        ' This cluster is created after both articles, so the trigger gives them zero prices in
        ' it, and the save must fill those prices.
        Dim emptyCluster = AddEmptyCluster()
        SetPrices(a.ID, "PrezzoAcq = 8, PrezzoVend = 10, PrezzoVendIvato = 12.2", cluster)
        ' This is the latest purchase history row: gross 9.5, net 9, supplier code K9. Its net
        ' value becomes the new purchase price.
        Sql(String.Format("INSERT INTO Articolo_StoricoPrezziAcq (IDClusterPrezzi, IDArt, Data, IDFornitore, CodArtForn, PrezzoAcq, PrezzoAcqNetto) VALUES ({0}, {1}, '2026-02-01', {2}, 'K9', 9.5, 9)", cluster, a.ID, forn))
        Dim till = AddCodiceCassa(a.ID)
        ' The till code gets a price and a discount of 1, and the save below replaces both.
        Sql(String.Format("UPDATE Articolo_CodiciCassa SET Prezzo = 12.2, ScontoVal = 1 WHERE IDArtCodCassa = {0}", till.ID))
        Dim logic As New LogicaGestArt(Params())

        Dim ds = logic.GetInfoGestPrzVendArt(cluster, -1, Now, True, True, 1)
        Dim main = ds.Tables("Principale")
        ' Rows.Remove drops the other articles entirely rather than marking them deleted, so the
        ' save below handles only a.
        For Each other As DataRow In main.Select("IDArt <> " & a.ID)
            main.Rows.Remove(other)
        Next
        ' The row with CodTipo 2 gets a manual new gross price of 12.5, which the save writes to
        ' the till code with its discount cleared.
        main.Select("CodTipo = 2")(0)("PrezzoVendIvatoNew") = 12.5D
        Dim row = main.Select("CodTipo = 1")(0)
        ' The 25 percent markup from 8 to 10 is kept and applied to the net purchase price of 9.
        ' The purchase delta is (9 - 8) / 8 = 12.5 percent and the net sale price is 9 × 1.25 =
        ' 11.25. The margin is (11.25 - 9) / 11.25 = 20 percent, and the gross price is 11.25 ×
        ' 1.22 = 13.725, rounded to 13.73.
        Assert.Equal(9D, CDec(row("NewPrezzoAcq")))
        Assert.Equal(12.5D, CDec(row("PercDeltaPrezzoAcq")))
        Assert.Equal(11.25D, CDec(row("PrezzoVend")))
        Assert.Equal(20D, CDec(row("PercMargine")))
        Assert.Equal(13.73D, CDec(row("PrezzoVendIvatoNew")))
        Assert.Equal(4, row.GetChildRows("Info-AlternativePrices").Length)
        ' The values computed during the load arrive without the row counting as modified.
        Assert.Equal(DataRowState.Unchanged, row.RowState)

        ' One save writes the price row, the till code, the empty cluster's row, the article
        ' state, the label, the group member and both histories, as the assertions below check.
        logic.SalvaPrezziVendArt(New Date(2026, 9, 1, 10, 0, 0), ds, pv, cluster)

        Dim p = Price(a.ID)
        Assert.Equal(9D, p.PrezzoAcq)
        Assert.Equal(13.73D, p.PrezzoVendIvato)
        Dim tillSaved = New ArticoloCodiciCassa(Params()).GetItem(till.ID)
        Assert.Equal({12.5D, 0D}, {tillSaved.Prezzo, tillSaved.ScontoVal})
        Assert.Equal(13.73D, Price(a.ID, emptyCluster).PrezzoVendIvato)
        Assert.Equal(1, CInt(ArticleState(a.ID)))
        Assert.Equal("00000100", ShelfLabelMask(a.ID).Substring(0, 8))
        Assert.Equal(13.73D, Price(member.ID).PrezzoVendIvato)
        Assert.Equal(1, CInt(ArticleState(member.ID)))
        ' The save adds one sale history row with cause code 2, and one purchase history row at
        ' the save time that keeps supplier code K9.
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM Articolo_StoricoPrezziVend WHERE CodCausale = 2 AND IDArt = " & a.ID)))
        Assert.Equal("K9", Sql("SELECT CodArtForn FROM Articolo_StoricoPrezziAcq WHERE Data = '2026-09-01 10:00' AND IDArt = " & a.ID))

        ' After a second save with the last argument True, member's purchase price follows the
        ' edited 9.5.
        row("NewPrezzoAcq") = 9.5D
        logic.SalvaPrezziVendArt(New Date(2026, 9, 2, 10, 0, 0), ds, pv, cluster, True)
        Assert.Equal(9.5D, Price(member.ID).PrezzoAcq)
    End Sub

    <Fact>
    Public Sub GetInfoGestPrzVendArt_FromSupplierListKeepsPricesAndDropsUnchangedArticles()
        Dim changed = AcceptedArticle(), unchanged = AcceptedArticle(), cluster = DefaultCluster()
        Dim forn = Lookup("Fornitore", "IDFornitore")
        SetPrices(changed.ID, "PrezzoAcq = 3, PrezzoVend = 6, PrezzoVendIvato = 7.32")
        SetPrices(unchanged.ID, "PrezzoAcq = 2, PrezzoVend = 3, PrezzoVendIvato = 3.66")
        For Each x In {New With {.Art = changed.ID, .Code = "C1"}, New With {.Art = unchanged.ID, .Code = "U1"}}
            Sql(String.Format("INSERT INTO Fornitore_Articoli (IDFornitore, IDArt, CodArtForn) VALUES ({0}, {1}, '{2}')", forn, x.Art, x.Code))
        Next
        ' January list prices are 4 for C1 and 2 for U1. The June rows at 5 are later than the 1
        ' May reference date below, so they do not apply.
        Sql(String.Format("INSERT INTO Fornitore_Articoli_Listino (IDArtForn, DataInizio, PrezzoAcq) SELECT IDArtForn, '2026-01-01', IF(CodArtForn = 'C1', 4, 2) FROM Fornitore_Articoli WHERE IDFornitore = {0}", forn))
        Sql(String.Format("INSERT INTO Fornitore_Articoli_Listino (IDArtForn, DataInizio, PrezzoAcq) SELECT IDArtForn, '2026-06-01', 5 FROM Fornitore_Articoli WHERE IDFornitore = {0}", forn))
        Dim logic As New LogicaGestArt(Params())

        ' Loaded for supplier forn at 1 May with last argument 2. unchanged is dropped because its
        ' list price of 2 equals its current purchase price of 2.
        Dim main = logic.GetInfoGestPrzVendArt(cluster, forn, New Date(2026, 5, 1), False, False, 2).Tables("Principale")
        Dim row = Assert.Single(main.Rows.Cast(Of DataRow)())
        Assert.Equal(changed.ID, CInt(row("IDArt")))
        Assert.Equal(4D, CDec(row("NewPrezzoAcq")))
        ' The delta is (4 - 3) / 3 = 33.33 percent and the markup is (6 - 3) / 3 = 50 percent. The
        ' gross sale price stays 7.32 instead of being recomputed.
        Assert.Equal(33.33D, CDec(row("PercDeltaPrezzoAcq")))
        Assert.Equal(50D, CDec(row("PercRicarico")))
        Assert.Equal(7.32D, CDec(row("PrezzoVendIvatoNew")))
        Assert.Equal("C1", row("CodArtForn"))
        ' A last argument of 3 makes the call throw.
        Assert.Throws(Of Exception)(Function() logic.GetInfoGestPrzVendArt(cluster, forn, Now, False, False, 3))
    End Sub

    <Fact>
    Public Sub CalcolaPrezziVendita_AppliesCalculationRoundingAndDestination()
        ' Built without connection parameters, since CalcolaPrezziVendita works only on the table
        ' passed in.
        Dim logic As New LogicaGestArt()
        Using dbP As New ArtPrezziVendCluster(Params())
            Dim table = dbP.ItemListSchema()
            Dim row = table.NewRow()
            ' Every decimal column is set to 0 so the calculation never meets DBNull.
            For Each col As DataColumn In table.Columns
                If col.DataType Is GetType(Decimal) Then row(col) = 0D
            Next
            row("PrezzoAcq") = 8D
            row("AliquotaIVA") = 22D
            table.Rows.Add(row)

            logic.CalcolaPrezziVendita(table, ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoAcq, ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVend,
                                       ArtPrezziVendCluster.CodTipoCalcolo.AggiungiPerc, 25D, ArtPrezziVendCluster.CodTipoArrotondamento.DueDeimali)
            ' 8 plus 25 percent gives a net price of 10, and 22 percent VAT gives 12.2. The markup
            ' is 25 percent and the margin 20 percent.
            Assert.Equal({10D, 12.2D, 25D, 20D}, {CDec(row("PrezzoVend")), CDec(row("PrezzoVendIvato")), CDec(row("PercRicarico")), CDec(row("PercMargine"))})

            logic.CalcolaPrezziVendita(table, ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVend, ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVendIvato2,
                                       ArtPrezziVendCluster.CodTipoCalcolo.AggiungiVal, 2.21D, ArtPrezziVendCluster.CodTipoArrotondamento.UnitaSuperiore)
            ' 10 plus 2.21 is 12.21, rounded up to 13 as the second gross price. Removing VAT
            ' gives 13 / 1.22 = 10.6557, stored as 10.66, and its markup is (10.66 - 8) / 8 =
            ' 33.25 percent.
            Assert.Equal({13D, 10.66D, 33.25D}, {CDec(row("PrezzoVendIvato2")), CDec(row("PrezzoVend2")), CDec(row("PercRicarico2"))})

            logic.CalcolaPrezziVendita(table, ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVendIvato2, ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVend3,
                                       ArtPrezziVendCluster.CodTipoCalcolo.SottraiPerc, 10D, ArtPrezziVendCluster.CodTipoArrotondamento.UnDecimale)
            ' 13 less 10 percent is 11.7, which already has one decimal.
            Assert.Equal(11.7D, CDec(row("PrezzoVend3")))

            logic.CalcolaPrezziVendita(table, ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVend3, ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVend4,
                                       ArtPrezziVendCluster.CodTipoCalcolo.SottraiVal, 0.5D, ArtPrezziVendCluster.CodTipoArrotondamento.UnitaInferiore)
            ' 11.7 less 0.5 is 11.2, rounded down to 11.
            Assert.Equal(11D, CDec(row("PrezzoVend4")))
        End Using
    End Sub

    <Fact>
    Public Sub Backups_FileNamesRoundTripAndRestore()
        Dim a = AddArticle(), b = AddArticle(), cluster = DefaultCluster()
        Dim logic As New LogicaGestArt(Params())

        Dim fileName = logic.GetPrzVendArtBakFullFileName(cluster, -1, ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoAcq,
                                                          ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVendIvato,
                                                          ArtPrezziVendCluster.CodTipoCalcolo.AggiungiPerc, 12.345D,
                                                          ArtPrezziVendCluster.CodTipoArrotondamento.UnDecimale)
        ' The value 12.345 enters the file name as 1234, that is, in hundredths with the rest
        ' dropped, so the restore below returns 12.34. The file is placed in a folder named Tmp.
        Assert.Equal(String.Format("GestPrzVendArtBak_{0}_0_1_2_1_1234_2_.xml", cluster), IO.Path.GetFileName(fileName))
        Assert.Equal("Tmp", IO.Path.GetFileName(IO.Path.GetDirectoryName(fileName)))

        Dim grid = logic.GetInfoGestPrzVendArt(cluster, {a.ID, b.ID})
        ' The table holds one row per requested article in the given cluster.
        Assert.Equal(2, grid.Tables("Articolo_PrezzoVendCluster").Rows.Count)
        grid.WriteXml(fileName, XmlWriteMode.WriteSchema)
        Dim restored As DataSet = Nothing
        Dim idCluster, idForn As Integer
        Dim ids As Integer() = {}
        Dim partenza As ArtPrezziVendCluster.CodTipoPrezzoPartenza, destinazione As ArtPrezziVendCluster.CodTipoPrezzoDestinazione
        Dim calcolo As ArtPrezziVendCluster.CodTipoCalcolo, arrotondamento As ArtPrezziVendCluster.CodTipoArrotondamento
        Dim valore As Decimal
        ' Restoring by file name reads the cluster, supplier, calculation settings and value back
        ' from the name, and the article IDs from the stored data.
        logic.RestoreInfoGestPrzVendArt(restored, fileName, idCluster, idForn, ids, partenza, destinazione, calcolo, valore, arrotondamento)
        IO.File.Delete(fileName)
        Assert.Equal({cluster, -1}, {idCluster, idForn})
        Assert.Equal(12.34D, valore)
        Assert.Equal(ArtPrezziVendCluster.CodTipoArrotondamento.UnDecimale, arrotondamento)
        Assert.Equal({a.ID, b.ID}.OrderBy(Function(i) i), ids.OrderBy(Function(i) i))

        Dim bakFile = logic.GetPrzVendArtBakFullFileName()
        IO.File.Delete(bakFile)
        ' A missing backup file and one that is not XML both give Nothing instead of an exception.
        Assert.Null(logic.GetPrzVendArtFromBackup())
        IO.File.WriteAllText(bakFile, "<not xml")
        Assert.Null(logic.GetPrzVendArtFromBackup())
        IO.File.Delete(bakFile)
    End Sub

    <Fact>
    Public Sub RestoreInfoGestPrzVendArt_OverlaysTheBackedUpEdits()
        Dim a = AddArticle(), cluster = DefaultCluster()
        ' A purchase history row with a net price of 2 gives the loaded row a new purchase price.
        Sql(String.Format("INSERT INTO Articolo_StoricoPrezziAcq (IDClusterPrezzi, IDArt, Data, PrezzoAcqNetto) VALUES ({0}, {1}, '2026-03-01', 2)", cluster, a.ID))
        Dim logic As New LogicaGestArt(Params())
        Dim Load = Function() logic.GetInfoGestPrzVendArt(cluster, -1, Now, False, True, 1)
        Dim edited = Load()
        ' The main table is keyed as (IDArt, 1, -1) for Find. The alternative price with CodPrezzo
        ' 3 hangs under this row through the Info-AlternativePrices relation.
        Dim row = edited.Tables("Principale").Rows.Find({a.ID, 1, -1})
        row("PrezzoVendIvatoNew") = 3.05D
        row.GetChildRows("Info-AlternativePrices").Single(Function(r) CInt(r("CodPrezzo")) = 3)("PrezzoVendIvatoNew") = 2.9D
        Dim bakFile = logic.GetPrzVendArtBakFullFileName()
        edited.WriteXml(bakFile, XmlWriteMode.WriteSchema)

        Dim fresh = Load()
        ' The backed-up edits are laid over a fresh load of the same data, on the main row and on
        ' the child row in AlternativePrices alike.
        logic.RestoreInfoGestPrzVendArt(fresh, logic.GetPrzVendArtFromBackup())
        IO.File.Delete(bakFile)
        Dim restored = fresh.Tables("Principale").Rows.Find({a.ID, 1, -1})
        Assert.Equal(3.05D, CDec(restored("PrezzoVendIvatoNew")))
        Assert.Equal(2.9D, CDec(fresh.Tables("AlternativePrices").Rows.Find({3, a.ID, -1})("PrezzoVendIvatoNew")))
    End Sub

    <Fact>
    Public Sub SalvaPrezziVendArt_GridSaveFillsEmptyClustersAndQueuesTheLabel()
        Dim a = AcceptedArticle(), cluster = DefaultCluster()
        Dim pv = Lookup("PuntoVendita", "IDPV", ", IDClusterPrezzi", ", " & cluster)
        Dim emptyCluster = AddEmptyCluster()
        SetPrices(a.ID, "PrezzoVend = 5, PrezzoVendIvato = 6.1", cluster)
        Using dbP As New ArtPrezziVendCluster(Params())
            ' Only the default cluster's row is loaded and edited.
            Dim grid = dbP.ItemList(Nothing, String.Format("IDArt = {0} AND IDClusterPrezzi = {1}", a.ID, cluster))
            grid.Rows(0)("PrezzoVend") = 4D
            grid.Rows(0)("PrezzoVendIvato") = 4.88D

            ' The grid save fills the zero prices of the new cluster and moves the article to
            ' state 1. It also queues a label with a different code string from the dataset save
            ' and writes one sale history row with cause code 1.
            Call New LogicaGestArt(Params()).SalvaPrezziVendArt(grid, pv, cluster)
        End Using
        Assert.Equal(4.88D, Price(a.ID).PrezzoVendIvato)
        Assert.Equal(4.88D, Price(a.ID, emptyCluster).PrezzoVendIvato)
        Assert.Equal(1, CInt(ArticleState(a.ID)))
        Assert.Equal("00001000", ShelfLabelMask(a.ID).Substring(0, 8))
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM Articolo_StoricoPrezziVend WHERE CodCausale = 1 AND IDArt = " & a.ID)))
    End Sub

    <Fact>
    Public Sub DashboardChecks_SeeTheStatesAndReadAnErrorAsFalse()
        Dim a = AddArticle()
        Dim logic As New LogicaGestArt(Params())
        ' A freshly added article is enough for CheckVariazioniArticolo to report true.
        Assert.True(logic.CheckVariazioniArticolo())
        Call New Articoli(Params()).SetArtStatus(a.ID, Articoli.CodStato.DaVerificare)
        Assert.True(logic.CheckArticoliDaVerificare())
        ' Three offers are inserted: one with CodStato 0 running today counts as to activate, one
        ' with CodStato 2 that ended yesterday as to deactivate, and one with CodStato 4 as a
        ' change.
        Sql("INSERT INTO OffertaTestata (Codice, CodStato, DataInizio, DataFine) VALUES ('" & NewCode("O") & "', 0, CURDATE(), CURDATE())")
        Assert.True(logic.CheckOfferteDaAttivare())
        Sql("INSERT INTO OffertaTestata (Codice, CodStato, DataInizio, DataFine) VALUES ('" & NewCode("O") & "', 2, '2026-01-01', CURDATE() - INTERVAL 1 DAY)")
        Assert.True(logic.CheckOfferteDaDisattivare())
        Sql("INSERT INTO OffertaTestata (Codice, CodStato) VALUES ('" & NewCode("O") & "', 4)")
        Assert.True(logic.CheckVariazioniOfferte())

        ' A connection to a database that does not exist makes each check return False rather than
        ' throw.
        Dim wrong = Params()
        wrong.Database = "no_such_database"
        Dim broken As New LogicaGestArt(wrong)
        Assert.False(broken.CheckVariazioniArticolo())
        Assert.False(broken.CheckArticoliDaVerificare())
        Assert.False(broken.CheckOfferteDaAttivare())
        Assert.False(broken.CheckOfferteDaDisattivare())
        Assert.False(broken.CheckVariazioniOfferte())
    End Sub

End Class
