Imports System.Data.SqlClient

' ArticoloCodiciCassa through the SQL Server stand-in.
Public Class CodiciCassaTests

    <Fact>
    Public Sub AddGetUpdDel_RoundTripWithStateRules()
        Dim a = AddArticle()
        Using db As New ArticoloCodiciCassa(Params())
            ' Starts from a saved EAN_UPC code of the new article, with its ID already set.
            Dim c = AddCodiceCassa(a.ID, "4006381333931", ArticoloCodiciCassa.Tipo.EAN_UPC)
            Dim read = db.GetItem(c.ID)
            Assert.Equal("4006381333931", read.Codice)
            Assert.Equal(ArticoloCodiciCassa.Stato.Nuovo, read.CodStato)
            ' GetItem also brings in DescrArt, the description of the owning article.
            Assert.Equal(a.Descrizione, read.DescrArt)
            ' Lookup by code ignores surrounding spaces: " 4006381333931 " finds the same row.
            Assert.Equal(c.ID, db.GetItem(" 4006381333931 ").ID)

            ' With Nuovo cleared, the price change below is recorded as Variato.
            db.ResetCodStato(c.ID)
            read = db.GetItem(c.ID)
            read.Prezzo = 1.99D
            db.UpdItem(read)
            Dim updated = db.GetItem(c.ID)
            Assert.Equal(1.99D, updated.Prezzo)
            Assert.Equal(ArticoloCodiciCassa.Stato.Variato, updated.CodStato)

            ' c still has its insert TimeStamp, older than the update just saved, so it is
            ' refused.
            Assert.Throws(Of SqlException)(Sub() db.UpdItem(c))
            ' The edited values are aimed at another code of the same article and the TimeStamp is
            ' cleared. The save still fails with SqlException, so clearing the TimeStamp does not
            ' let the Codice already used by c move onto a second row.
            Dim dup = updated
            dup.ID = AddCodiceCassa(a.ID).ID
            dup.TimeStamp = Nothing
            Assert.Throws(Of SqlException)(Sub() db.UpdItem(dup))

            ' A deleted code stays in the table as DaCancellare and still counts as taken for
            ' CheckUniqueItemCod. Only ResetCodStato on it frees the code.
            db.DelItem(updated)
            Assert.Equal(ArticoloCodiciCassa.Stato.DaCancellare, db.GetItem(c.ID).CodStato)
            Assert.False(db.CheckUniqueItemCod(c.Codice))
            db.ResetCodStato(c.ID)
            Assert.True(db.CheckUniqueItemCod(c.Codice))
        End Using
    End Sub

    <Fact>
    Public Sub Lookups_IDsArticleCodeAndNewestCode()
        Dim a = AddArticle()
        Using db As New ArticoloCodiciCassa(Params())
            ' Three codes in insertion order, with a PLU_BREVE code in the middle. They feed the
            ' ID ordering and the newest-code checks below.
            Dim older = AddCodiceCassa(a.ID)
            Dim plu = AddCodiceCassa(a.ID, Nothing, ArticoloCodiciCassa.Tipo.PLU_BREVE)
            Dim newer = AddCodiceCassa(a.ID)
            Assert.Equal(older.ID, db.GetItemID(older.Codice))
            ' A blank code or an unknown article yields -1 rather than an exception, for
            ' GetItemID, GetItemIDArt and GetLastItemID alike.
            Assert.Equal(-1, db.GetItemID(" "))
            Assert.Equal(a.ID, db.GetItemIDArt(newer.Codice))
            Assert.Equal(a.ID, db.GetItemIDArt(newer.ID))
            Assert.Equal(-1, db.GetItemIDArt(""))
            Assert.Equal(a.Codice, db.GetItemCodArt(newer.Codice))
            ' GetLastItemID returns the most recently added code, and the article's
            ' UltimoCodiceCassa holds that same code.
            Assert.Equal(newer.ID, db.GetLastItemID(a.ID))
            Assert.Equal(-1, db.GetLastItemID(-5))
            Assert.Equal(newer.Codice, New Articoli(Params()).GetItem(a.ID).UltimoCodiceCassa)
            ' Ordering on IDArtCodCassa gives back the three codes in the order they were added.
            Assert.Equal({older.ID, plu.ID, newer.ID}, db.GetItemIDs("IDArt = " & a.ID, "IDArtCodCassa"))
            Assert.Equal(3, db.Count("IDArt = " & a.ID))
        End Using
    End Sub

    <Fact>
    Public Sub ListsSchemaAndGridRows()
        Dim a = AddArticle()
        Dim c = AddCodiceCassa(a.ID)
        Using db As New ArticoloCodiciCassa(Params())
            Dim list = db.ItemList(Nothing, "IDArt = " & a.ID)
            ' ItemList is keyed on Codice alone, so Find takes a single value.
            Dim row = list.Rows.Find(c.Codice)
            Assert.Equal(a.Codice, row("CodArt"))
            Assert.Equal("Alfanumerico", row("DescrTipo"))
            ' A code just added shows an empty DataUltimaVenditaTesto rather than a date.
            Assert.Equal("", row("DataUltimaVenditaTesto"))

            Dim item = db.DataRow2Item(row)
            Assert.Equal(c.ID, item.ID)
            Assert.Equal(a.ID, item.IDArt)

            Dim tipi = LookupTable("TipoCodiceCassa"), stati = LookupTable("StatoAnagrafica")
            Dim schema = db.ItemListSchema()
            Dim newRow = schema.NewRow()
            ' CodStato is changed only in memory. Item2DataRow still shows it as "Variato" through
            ' the state lookup, with nothing saved.
            item.CodStato = ArticoloCodiciCassa.Stato.Variato
            db.Item2DataRow(item, newRow, tipi, stati)
            Assert.Equal("Variato", newRow("DescrStato"))
            Assert.Equal("Alfanumerico", newRow("DescrTipo"))
        End Using
    End Sub

    <Fact>
    Public Sub Offers_ListsByArticleOrGroupAndVariations()
        ' The article is given a group so that an offer can reach its code either by the article
        ' or by the group.
        Dim group = Lookup("GruppoArticoli", "IDGruppoArt")
        Dim a = NewArticle()
        a.IDGruppoArt = group
        Using dbArt As New Articoli(Params())
            dbArt.AddItem(a)
        End Using
        Dim c = AddCodiceCassa(a.ID)
        Dim byArticle = AddOfferLine(1, 2, a.ID)
        Dim byGroup = AddOfferLine(0, 3, group)
        Using db As New ArticoloCodiciCassa(Params())
            ' The entity type tells ItemListOfferta whether the offer line points at an article or
            ' at a group; each query here finds the single code.
            Dim list = db.ItemListOfferta(byArticle, OfferteDettaglio.CodTipoEntitaAnag.Articolo)
            Assert.Equal(c.Codice, Assert.Single(list.Rows.Cast(Of DataRow)())("Codice"))
            Assert.Single(db.ItemListOfferta(byGroup, OfferteDettaglio.CodTipoEntitaAnag.GruppoArticoli).Rows.Cast(Of DataRow)())

            ' Among offer variations, this code appears once, linked to the offer header of the
            ' article-level line.
            Dim changes = db.ItemListVariazioniOfferte().Select("IDArtCodCassa = " & c.ID)
            Assert.Equal(byArticle, CInt(Assert.Single(changes)("IDOffertaTestata")))
        End Using
    End Sub

    <Fact>
    Public Sub AutoGenEAN_NextCodeOfThePrefixWithItsCheckDigit()
        Dim a = AddArticle()
        ' "29" plus seven random digits makes a nine-character prefix, which keeps runs apart. A
        ' three-digit counter takes it to twelve digits and the check digit to thirteen: prefix
        ' 291234567 yields 291234567001 plus its check digit, then 291234567002 plus its own.
        Dim prefix = "29" & New Random().Next(1000000, 9999999).ToString()
        Using db As New ArticoloCodiciCassa(Params())
            db.AutoGenEAN(a.ID, prefix, 13)
            db.AutoGenEAN(a.ID, prefix, 13)
            Dim codes = db.ItemList({"Codice", "CodStato"}, String.Format("Codice LIKE '{0}%'", prefix), "Codice").Rows.Cast(Of DataRow)().Select(Function(r) r("Codice").ToString()).ToArray()
            Dim first = prefix & "001", second = prefix & "002"
            Assert.Equal({first & TPCommon.BarCode.ComputeEANCheckDigit(first), second & TPCommon.BarCode.ComputeEANCheckDigit(second)}, codes)
            ' Asking for length 12 with this prefix is refused with ArgumentException before
            ' anything is saved.
            Assert.Throws(Of ArgumentException)(Sub() db.AutoGenEAN(a.ID, prefix, 12))
        End Using
    End Sub

    <Fact>
    Public Sub AutoGenPLUBreve_TakesTheLowestFreeNumber()
        Dim a = AddArticle()
        Using db As New ArticoloCodiciCassa(Params())
            db.AutoGenPLUBreve(a.ID)
            Dim item = db.GetItem(db.GetItemIDs("IDArt = " & a.ID)(0))
            Assert.Equal(ArticoloCodiciCassa.Tipo.PLU_BREVE, item.CodTipo)
            Assert.Equal(ArticoloCodiciCassa.CheckItemResult.OK, db.CheckItem(item))
            ' n must be the lowest free short number. The query counts distinct one- to five-digit
            ' codes without a leading zero that lie below n. The count equals n - 1 only when
            ' every number from 1 to n - 1 is taken: if 1 to 4 are used, n is 5 and the count is
            ' 4.
            Dim n = CInt(item.Codice)
            Assert.Equal(n - 1, CInt(Sql(String.Format("SELECT COUNT(DISTINCT Codice) FROM Articolo_CodiciCassa WHERE Codice REGEXP '^[1-9][0-9]{{0,4}}$' AND CAST(Codice AS UNSIGNED) < {0}", n))))
            ' An article ID of -5 makes the insert fail in the database.
            Assert.Throws(Of SqlException)(Sub() db.AutoGenPLUBreve(-5))
        End Using
    End Sub

End Class
