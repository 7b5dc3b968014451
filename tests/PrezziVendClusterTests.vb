Imports System.Data.SqlClient

' ArtPrezziVendCluster through the SQL Server stand-in.
Public Class PrezziVendClusterTests

    <Fact>
    Public Sub AddItemIsAnUpsertAndUpdItemChecksTheVersion()
        Dim a = AddArticle(), cluster = DefaultCluster()
        Using db As New ArtPrezziVendCluster(Params())
            ' The article's price row in the cluster already exists once the article is saved,
            ' because GetItem and GetItemID agree on its ID. Its VAT rate is the 22 linked by the
            ' test data.
            Dim p = db.GetItem(a.ID, cluster)
            Assert.Equal(p.ID, db.GetItemID(a.ID, cluster))
            Assert.Equal(22D, p.AliquotaIVA)
            p.PrezzoAcq = 8D
            p.PrezzoVend = 10D
            p.PrezzoVendIvato = 12.2D
            ' AddItem on a row that already exists updates that row instead of adding a second
            ' one, so the ID read back is unchanged.
            db.AddItem(p)

            Dim read = db.GetItem(a.ID, cluster)
            Assert.Equal(p.ID, read.ID)
            ' Worked check with purchase 8 and sale 10: markup is (10 − 8) / 8 = 25% and margin is
            ' (10 − 8) / 10 = 20%.
            Assert.Equal(25D, read.PercRicarico)
            Assert.Equal(20D, read.PercMargine)
            Assert.Equal(p.TimeStamp, read.TimeStamp)

            read.PrezzoVendIvato2 = 11D
            db.UpdItem(read)
            Assert.Equal(11D, db.GetItem(a.ID, cluster).PrezzoVendIvato2)
            ' p still carries the version from before read was updated, so UpdItem rejects it with
            ' a SqlException.
            Assert.Throws(Of SqlException)(Sub() db.UpdItem(p))

            ' An article ID with no row yields an item whose IDArt is -1, and saving that item
            ' fails.
            Dim missing = db.GetItem(-5, cluster)
            Assert.Equal(-1, missing.IDArt)
            Assert.Throws(Of SqlException)(Sub() db.AddItem(missing))
        End Using
    End Sub

    <Fact>
    Public Sub AddItems_SavesTheGridRowsOfTheArticle()
        Dim a = AddArticle(), cluster = DefaultCluster()
        Using db As New ArtPrezziVendCluster(Params())
            Dim grid = db.ItemList(Nothing, "IDArt = " & a.ID)
            Dim row = grid.Rows.Find({cluster, a.ID})
            row("PrezzoVend") = 4D
            row("PrezzoVendIvato") = 4.88D
            row("PrezzoAcq") = 3D
            db.AddItems(grid)
            Dim read = db.GetItem(a.ID, cluster)
            Assert.Equal(4.88D, read.PrezzoVendIvato)
            Assert.Equal(3D, read.PrezzoAcq)

            Dim other = AddArticle()
            ' Passing another article ID saves the same grid rows for that article. The
            ' VAT-inclusive price is carried over, the purchase price is not, and the copy gets
            ' assortment state 1.
            db.AddItems(grid, other.ID)
            Dim copy = db.GetItem(other.ID, cluster)
            Assert.Equal(4.88D, copy.PrezzoVendIvato)
            Assert.Equal(0D, copy.PrezzoAcq)
            Assert.Equal(1S, db.GetCodStotoAssortimento(other.ID, cluster))
            Assert.Equal(0, db.ItemListSchema().Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub OffersAndLastPurchasePrice()
        Dim a = AddArticle(), cluster = DefaultCluster()
        Dim pv = Lookup("PuntoVendita", "IDPV", ", IDClusterPrezzi", ", " & cluster)
        ' Two purchase-price history rows, each stamped 10:00 on its own day, give the dated
        ' lookups below something to choose between.
        Sql(String.Format("INSERT INTO Articolo_StoricoPrezziAcq (IDClusterPrezzi, IDArt, Data, PrezzoAcq, PrezzoAcqNetto) VALUES ({0}, {1}, '2026-01-10 10:00', 5, 4.5), ({0}, {1}, '2026-02-10 10:00', 6, 5.5)", cluster, a.ID))
        Dim offer = AddOfferLine(2, 2, a.ID)
        Using db As New ArtPrezziVendCluster(Params())
            Assert.Equal(4.5D, db.GetUltimoPrezzoAcq(pv, a.ID, New Date(2026, 1, 31)))
            ' The date passed is midnight, yet the 10:00 entry of that day counts, so the whole
            ' day is included. A date before every entry gives 0.
            Assert.Equal(5.5D, db.GetUltimoPrezzoAcq(pv, a.ID, New Date(2026, 2, 10)))
            Assert.Equal(0D, db.GetUltimoPrezzoAcq(pv, a.ID, New Date(2025, 12, 31)))

            Dim list = db.ItemList(Nothing, "IDArt = " & a.ID)
            Dim row = list.Rows.Find({cluster, a.ID})
            ' The pipe-separated purchase info starts with the latest PrezzoAcq, 6, and holds the
            ' latest net price, 5.5, in its seventh field.
            Assert.Equal("6.0000|0.0000|0.0000|0.0000|||5.5000|0.0000|-1|", row("InfoPrezzoAcq"))
            ' The offer line added above is in force today, so it counts as one active offer.
            Assert.Equal(1, CInt(row("OfferteAttive")))

            Dim offerRows = db.ItemListOfferta(offer, OfferteDettaglio.CodTipoEntitaAnag.Articolo)
            Assert.Equal(a.ID, CInt(Assert.Single(offerRows.Rows.Cast(Of DataRow)())("IDArt")))
        End Using
        ' After the offer header's state changes, the article is listed among the offer
        ' variations.
        Sql("UPDATE OffertaTestata SET CodStato = 3 WHERE IDOffertaTestata = " & offer)
        Using db As New ArtPrezziVendCluster(Params())
            Assert.Single(db.ItemListVariazioniOfferte().Select("IDArt = " & a.ID))
        End Using
    End Sub

    <Fact>
    Public Sub GetInfoGestionePrzVendArtDoc_RowsOfArticlesAndTillCodesWithAlternativePrices()
        Dim a = AddArticle("Zucchero"), cluster = DefaultCluster()
        Dim c = AddCodiceCassa(a.ID)
        ' A till code selling a pack of 6 pieces at 12.2 VAT included.
        Sql(String.Format("UPDATE Articolo_CodiciCassa SET Prezzo = 12.2, NumPezzi = 6 WHERE IDArtCodCassa = {0}", c.ID))
        Sql(String.Format("UPDATE Articolo_PrezzoVendCluster SET PrezzoAcq = 1.5, PrezzoVend = 2, PrezzoVendIvato = 2.44, PrezzoVend2 = 1.8 WHERE IDArt = {0}", a.ID))
        Using db As New ArtPrezziVendCluster(Params())
            Dim plain = db.GetInfoGestionePrzVendArtDoc(cluster, {a.ID.ToString()}, False)
            Assert.Equal(1, plain.Tables.Count)

            ' With True, the main table holds both the article row and its till-code row, told
            ' apart by CodTipo, and links the alternative prices as child rows.
            Dim ds = db.GetInfoGestionePrzVendArtDoc(cluster, {a.ID.ToString()}, True)
            Dim main = ds.Tables("Principale")
            Assert.Equal(2, main.Rows.Count)
            Dim tillRow = main.Select("CodTipo = 2")(0)
            ' Worked check for the till row: purchase 1.5 × 6 = 9, sale 12.2 / 1.22 = 10, markup
            ' (10 − 9) / 9 ≈ 11.11%.
            Assert.Equal(9D, CDec(tillRow("PrezzoAcq")))
            Assert.Equal(10D, CDec(tillRow("PrezzoVend")))
            Assert.Equal(11.11D, CDec(tillRow("PercRicarico")))
            main.Rows(0)("PrezzoVendIvatoNew") = 2.64D
            ' Setting a new VAT-inclusive price updates the delta at once: 2.64 − 2.44 = 0.2.
            Assert.Equal(0.2D, CDec(main.Rows(0)("ValDeltaPrezzoVend")))

            Dim children = main.Select("CodTipo = 1")(0).GetChildRows("Info-AlternativePrices")
            ' The article row has four alternative prices. The one with CodPrezzo 2 carries
            ' PrezzoVend2.
            Assert.Equal(4, children.Length)
            Assert.Equal(1.8D, CDec(children.Single(Function(r) CInt(r("CodPrezzo")) = 2)("PrezzoVend")))
            Assert.Empty(db.GetInfoGestionePrzVendArtDoc(cluster, {}, True).Tables("Principale").Rows)
        End Using
    End Sub

End Class
