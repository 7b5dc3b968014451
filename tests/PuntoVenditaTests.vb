Imports System.Data.SqlClient

' Per-store data (ArticoliPuntoVendita, ArtPVHoReCa, ArtPVHoReCaArtComposto, counters and movements)
' through the SQL Server stand-in.
Public Class PuntoVenditaTests

    <Fact>
    Public Sub ArticoliPuntoVendita_AddUpdDelAndLastPurchasePrice()
        Dim a = AddArticle()
        Dim pv = Lookup("PuntoVendita", "IDPV", ", IDClusterPrezzi", ", " & DefaultCluster())
        Using db As New ArticoliPuntoVendita(Params())
            Dim item As New ArticoliPuntoVendita.ArticoloPuntoVendita
            item.SetDefault()
            item.IDArt = a.ID
            item.IDPV = pv
            item.ScortaMin = 2D
            ' AddItem fills item.ID, which GetItemID then finds again by article and store.
            db.AddItem(item)
            Assert.Equal(item.ID, db.GetItemID(a.ID, pv))

            Dim read = db.GetItem(a.ID, pv)
            read.ScortaMax = 10D
            db.UpdItem(read)
            Assert.Equal(10D, db.GetItem(read.ID).ScortaMax)
            ' item was saved before read's update, so its version is stale and UpdItem fails.
            Assert.Throws(Of SqlException)(Sub() db.UpdItem(item))

            Dim grid = db.ItemList(Nothing, "IDArt = " & a.ID)
            grid.Rows(0)("ScortaMin") = 4D
            db.AddItems(grid)
            Assert.Equal(4D, db.GetItem(read.ID).ScortaMin)
            ' Saving the grid writes each row's ID back into its IDArtPV column.
            Assert.Equal(read.ID, CLng(grid.Rows(0)("IDArtPV")))

            Sql(String.Format("INSERT INTO Articolo_StoricoPrezziAcq (IDClusterPrezzi, IDArt, Data, PrezzoAcqNetto) VALUES ({0}, {1}, '2026-03-01', 2.1234)", DefaultCluster(), a.ID))
            ' The net price 2.1234 comes back rounded to 2.123, and an entry stamped at midnight
            ' of the asked day counts.
            Assert.Equal(2.123D, db.GetUltimoPrezzoAcq(pv, a.ID, New Date(2026, 3, 1)))

            db.DelItem(db.GetItem(read.ID))
            Assert.Equal(-1L, db.GetItemID(a.ID, pv))
        End Using
    End Sub

    <Fact>
    Public Sub ArtPVHoReCa_AddUpdDelAndGridRows()
        Dim a = AddArticle()
        Dim pv = Lookup("PuntoVendita", "IDPV", ", IDClusterPrezzi", ", " & DefaultCluster())
        Dim reparto = Lookup("HoReCaReparto", "IDHoReCaReparto")
        Using db As New ArtPVHoReCa(Params())
            Dim h As New ArtPVHoReCa.ArtHoReCa
            h.SetDefault()
            h.IDPV = pv
            h.IDArt = a.ID
            ' Without a department CheckItem returns IDHoReCaRepartoObbligatorio. Once a
            ' department, the active flag and a calculation type are set, it returns OK.
            Assert.Equal(ArtPVHoReCa.CheckItemResult.IDHoReCaRepartoObbligatorio, db.CheckItem(h))
            h.IDHoReCaReparto = reparto
            h.Attivo = True
            h.CodTipoCalcoloPrezzoArtCombinazione = ArtPVHoReCa.TipoCalcoloPrzArtCombinazione.Mediata
            Assert.Equal(ArtPVHoReCa.CheckItemResult.OK, db.CheckItem(h))
            db.AddItem(h)
            ' Adding the same store and article a second time fails, because this AddItem does not
            ' update an existing row.
            Assert.Throws(Of SqlException)(Sub() db.AddItem(h))

            Assert.True(db.ItemAttivo(pv, a.ID))
            ' ItemAttivo gives False for an article with no row instead of raising an error.
            Assert.False(db.ItemAttivo(pv, -5))
            Assert.Equal(h.ID, db.GetItemID(pv, a.ID))
            Dim read = db.GetItem(pv, a.ID)
            Assert.Equal(ArtPVHoReCa.TipoCalcoloPrzArtCombinazione.Mediata, read.CodTipoCalcoloPrezzoArtCombinazione)
            Assert.Equal(1S, read.CodStatoAssortimento)

            Dim grid = db.ItemList(Nothing, "IDArt = " & a.ID)
            ' The grid is keyed on store, then article, and decodes the calculation type into its
            ' name.
            Assert.Equal("Mediata", grid.Rows.Find({pv, a.ID})("DecrTipoCalcoloPrezzoArtCombinazione"))
            Dim fromGrid = db.DataRow2Item(grid.Rows(0))
            fromGrid.Attivo = False
            db.UpdItem(fromGrid)
            Assert.False(db.ItemAttivo(pv, a.ID))
            Assert.Equal(1, db.Count("IDArt = " & a.ID))

            Dim schema = db.ItemListSchema()
            Dim row = schema.NewRow()
            ' Item2DataRow fills a row of the empty schema table, and FLAttivo mirrors Attivo.
            db.Item2DataRow(db.GetItem(h.ID), row)
            schema.Rows.Add(row)
            Assert.False(CBool(schema.Rows.Find({pv, a.ID})("FLAttivo")))

            read = db.GetItem(h.ID)
            ' h predates the update made from the grid, so deleting it fails, while the freshly
            ' read copy is deleted.
            Assert.Throws(Of SqlException)(Sub() db.DelItem(h))
            db.DelItem(read)
            Assert.Equal(-1L, db.GetItemID(pv, a.ID))
        End Using
    End Sub

    <Fact>
    Public Sub ArtComposto_MenuRowsSavedClearedAndDescribed()
        ' The component is saved as a HoReCa variant of preparation type, which gives the
        ' "Variante - Preparazione" description checked below.
        Dim menu = AddArticle(), salsa = NewArticle("Salsa")
        salsa.HoReCaCodTipoArt = Articoli.HoReCaTipoArt.Variante
        salsa.HoReCaCodTipoVariante = Articoli.HoReCaTipoVar.Preparazione
        Using dbArt As New Articoli(Params())
            dbArt.AddItem(salsa)
        End Using
        Dim pv = Lookup("PuntoVendita", "IDPV")
        Using db As New ArtPVHoReCaArtComposto(Params())
            Dim row As New ArtPVHoReCaArtComposto.ArtHoReCaArtComposto
            row.SetDefault()
            row.IDPV = pv
            row.IDArt = menu.ID
            row.CodTipoEntitaAnag = ArtPVHoReCaArtComposto.TipoEntitaAnag.Variante
            row.IDEntitaAnag = salsa.ID
            db.AddItem(row)
            ' The second AddItem with the same key leaves a single row.
            db.AddItem(row)
            Assert.Equal(1, db.Count(String.Format("IDPV = {0} AND IDArt = {1}", pv, menu.ID)))

            ' The last two arguments, 0 and 1, are the remaining key parts, the same as CByte(0)
            ' and 1 in the grid key below.
            Dim read = db.GetItem(pv, menu.ID, 0, 1)
            Assert.Equal(salsa.ID, read.IDEntitaAnag)
            Dim grid = db.ItemList(Nothing, "IDArt = " & menu.ID)
            Dim gridRow = grid.Rows.Find({pv, menu.ID, CByte(0), 1})
            ' The description joins the entity type and the component's variant type with " - ".
            ' DescrArt is the component's description, not the menu's.
            Assert.Equal("Variante - Preparazione", gridRow("DescrTipoEntitaAnag"))
            Assert.Equal("Salsa", gridRow("DescrArt"))

            Dim item = db.DataRow2Item(gridRow)
            item.CodTipoVariante = Articoli.HoReCaTipoVar.Preparazione
            ' Given the two decoded lookup tables, Item2DataRow rebuilds the description on its
            ' own.
            db.Item2DataRow(item, gridRow, LookupTable("HoReCaTipoEntitaAnag"), LookupTable("HoReCaTipoVar"))
            Assert.Equal("Variante - Preparazione", gridRow("DescrTipoEntitaAnag"))

            ' ClearAllRows removes every component row of this menu at this store.
            db.ClearAllRows(pv, menu.ID)
            Assert.Equal(0, db.Count(String.Format("IDPV = {0} AND IDArt = {1}", pv, menu.ID)))
        End Using
    End Sub

    <Fact>
    Public Sub Movements_CountersAndStockOnADate()
        Dim a = AddArticle()
        ' The store is inserted directly because its code, not only its ID, is needed later for
        ' CodPV and the pivot columns.
        Dim pvCode = NewCode("PV")
        Sql(String.Format("INSERT INTO PuntoVendita (Codice, Descrizione) VALUES ('{0}', 'Negozio')", pvCode))
        Dim pv = CInt(Sql(String.Format("SELECT IDPV FROM PuntoVendita WHERE Codice = '{0}'", pvCode)))
        Using db As New ArticoloPuntoVenditaMovimenti(Params())
            Dim m As New ArticoloPuntoVenditaMovimenti.ArticoloPuntoVenditaMovimento
            m.SetDefault()
            m.IDArt = a.ID
            m.IDPV = pv
            m.CodTipo = ArticoloPuntoVenditaMovimenti.TipiMovimento.Inventario
            m.Data = New Date(2026, 5, 1)
            m.Quantita = 10D
            db.AddItem(m)
            m.CodTipo = ArticoloPuntoVenditaMovimenti.TipiMovimento.Acquisto
            m.Data = New Date(2026, 5, 3, 9, 0, 0)
            m.Quantita = 6D
            m.ValAcq = 12D
            db.AddItem(m)
            Dim sale = m
            sale.CodTipo = ArticoloPuntoVenditaMovimenti.TipiMovimento.VenditaScontrino
            sale.Data = New Date(2026, 5, 4, 18, 0, 0)
            sale.Quantita = 4D
            sale.ValVend = 10D
            ' Three movements: inventory of 10 on May 1, purchase of 6 at 09:00 on May 3, and sale
            ' of 4 at 18:00 on May 4.
            db.AddItem(sale)

            Assert.Equal(10, db.ComputeQtaGiacenzaArt(a.ID, pv, New Date(2026, 5, 2)))
            ' Stock on a date counts that whole day: 10 by May 2, 10 + 6 = 16 by May 3, and 16 − 4
            ' = 12 by May 4.
            Assert.Equal(16, db.ComputeQtaGiacenzaArt(a.ID, pv, New Date(2026, 5, 3)))
            Assert.Equal(12, db.ComputeQtaGiacenzaArt(a.ID, pv, New Date(2026, 5, 4)))
            Assert.Equal(0D, db.ComputeQtaMisuraGiacenzaArt(a.ID, pv, New Date(2026, 5, 4)))

            sale.Quantita = 5D
            db.UpdItem(sale)
            ' Raising the sale from 4 to 5 lowers the May 4 stock to 10 + 6 − 5 = 11.
            Assert.Equal(11, db.ComputeQtaGiacenzaArt(a.ID, pv, New Date(2026, 5, 4)))
            sale.TimeStamp = 0L
            ' A zeroed TimeStamp no longer matches the stored version, so UpdItem throws.
            Assert.Throws(Of SqlException)(Sub() db.UpdItem(sale))

            Dim production = m
            production.CodTipo = ArticoloPuntoVenditaMovimenti.TipiMovimento.UscitaProduzione
            production.Data = New Date(2026, 5, 5)
            production.Quantita = 1D
            db.AddItem(production)
            production.CodTipo = ArticoloPuntoVenditaMovimenti.TipiMovimento.ResoMerceClienteFatt
            production.Quantita = 2D
            ' Two more movements on May 5: a production exit of 1 and a customer return of 2.
            db.AddItem(production)

            Dim list = db.ItemList(Nothing, "IDArt = " & a.ID, "Data, CodTipo")
            ' Ordered by date, then type, the rows are inventory, purchase, sale, production exit
            ' and return. The inventory row fills neither column, exits and sales go to QtaUscita,
            ' and purchases and returns go to QtaEntrata.
            Assert.Equal({0D, 0D, 5D, 1D, 0D}, list.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("QtaUscita"))).ToArray())
            Assert.Equal({0D, 6D, 0D, 0D, 2D}, list.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("QtaEntrata"))).ToArray())
            ' Average sale price of the sale row: 10 / 5 = 2.
            Assert.Equal(2D, CDec(list.Rows(2)("PrezzoVendMedio")))
        End Using

        Using db As New ArticoliPuntoVenditaContatori(Params())
            Dim c = db.GetItem(pv, a.ID)
            Assert.Equal(10, c.QtaGiacenzaIniziale)
            Assert.Equal(6, c.QtaAcquistato)
            ' The counters match the movements: 10 initial, 6 bought, 3 sold (the 5 sold less the
            ' 2 returned), and stock 10 + 6 − 5 − 1 + 2 = 12.
            Assert.Equal(3, c.QtaVenduto)
            Assert.Equal(12, c.QtaGiacenza)
            Assert.Equal(pvCode, db.ItemList(Nothing, "IDArt = " & a.ID).Rows.Find({pv, a.ID})("CodPV"))

            ' Pivot columns follow the order of the store codes, so QtaGiacenza1 is the unknown
            ' code at 0 and QtaGiacenza2 is the real store at 12. The unknown article ID -5 adds
            ' no row.
            Dim pivot = db.PivotItemList(New ArrayList({"NOPE", pvCode}), a.ID & ", -5")
            Dim row = Assert.Single(pivot.Rows.Cast(Of DataRow)())
            Assert.Equal(0, CInt(row("QtaGiacenza1")))
            Assert.Equal(12, CInt(row("QtaGiacenza2")))
            ' An empty list of store codes raises ArgumentException.
            Assert.Throws(Of ArgumentException)(Sub() db.PivotItemList(New ArrayList(), a.ID.ToString()))
        End Using
    End Sub

End Class
