' ArtEtichetteCodaStampa through the SQL Server stand-in.
Public Class EtichetteCodaStampaTests

    ''' <summary>
    ''' Returns the ID of a LayoutEtichetta row whose CodTipo is the value given, so each label kind
    ''' gets its own layout.
    ''' </summary>
    Private Shared Function Layout(ByVal CodTipo As Integer) As Integer
        Return Lookup("LayoutEtichetta", "IDLayoutEtichetta", ", CodTipo", ", " & CodTipo)
    End Function

    <Fact>
    Public Sub ShelfLabel_QueuedWithReasonsCountedAndReset()
        Dim a = NewArticle()
        a.IDLayoutEtichettaStandard = Layout(1)
        a.NumEtichetteStandard = 2
        Using dbArt As New Articoli(Params())
            dbArt.AddItem(a)
        End Using
        Dim c = AddCodiceCassa(a.ID)
        ' Flagging the article's cash code directly gives the queue a second, code-level shelf
        ' entry next to the article-level one.
        Sql("UPDATE Articolo_CodiciCassa SET FLEtichettaScaffale = 1 WHERE IDArtCodCassa = " & c.ID)
        Using db As New ArtEtichetteCodaStampa(Params())
            Dim before = db.Count(ArtEtichetteCodaStampa.TipoEtichetta.Scaffale)
            ' Called with no reason, the flag leaves the shelf count unchanged.
            db.SetFlagEtichettaScaffale(a.ID)
            Assert.Equal(before, db.Count(ArtEtichetteCodaStampa.TipoEtichetta.Scaffale))

            db.SetFlagEtichettaScaffale(a.ID, VarPrzVendInc:=True, CodTerminale:="T1")
            db.SetFlagEtichettaScaffale(a.ID, ArtNuovo:=True)
            ' After the two calls with reasons, the shelf count is two higher: the article row
            ' plus the code row flagged above.
            Assert.Equal(before + 2, db.Count(ArtEtichetteCodaStampa.TipoEtichetta.Scaffale))

            Dim queue = db.ItemList(Nothing, "IDArt = " & a.ID, "IDArtCodCassa")
            ' The queue key has five parts. The article-level row has -1 in the three parts
            ' between IDArt and the layout.
            Dim article = queue.Rows.Find({a.ID, -1, -1, -1, a.IDLayoutEtichettaStandard})
            ' Two labels, taken from the article's NumEtichetteStandard.
            Assert.Equal(2, CInt(article("NumEtichetteStampare")))
            ' Reasons build up in one flag string and in its description text. "Articolo nuovo" is
            ' listed first although it was set second. The terminal "T1" from the first call
            ' survives the second call, which passed none.
            Assert.Equal("1000010000000000000", article("CodCausaleEtichetteStampare").ToString().Substring(0, 19))
            Assert.Equal("Articolo nuovo, Prezzo aumentato", article("DescrCausaleEtichetteStampare"))
            Assert.Equal("T1", article("EtichetteCodTerm"))
            Assert.True(CBool(queue.Rows(1)("FLEtichettaCodiceCassa")))

            ' Setting 5 changes the article row. Setting 0 with the code's ID drops the code row,
            ' so the count falls by one.
            db.UpdNumEtichetteStampare(a.ID, 5)
            db.UpdNumEtichetteStampare(a.ID, 0, c.ID)
            Assert.Equal(before + 1, db.Count(ArtEtichetteCodaStampa.TipoEtichetta.Scaffale))
            Assert.Equal(5, CInt(db.ItemList(Nothing, "IDArt = " & a.ID).Rows(0)("NumEtichetteStampare")))
            ' A layout of -1 takes the article row out of the shelf count too.
            db.UpdIDLayoutEtichettaStampare(a.ID, -1)
            Assert.Equal(before, db.Count(ArtEtichetteCodaStampa.TipoEtichetta.Scaffale))

            ' After manual queueing, the article-level and code-level resets together bring the
            ' count back, and the reason string back to twenty zeros.
            db.SetFlagEtichettaScaffale(a.ID, AccodamentoManuale:=True)
            db.ResetFlagStampaEtichetteScaffale(a.ID)
            db.ResetFlagStampaEtichetteScaffaleCodiceCassa(c.ID)
            Assert.Equal(before, db.Count(ArtEtichetteCodaStampa.TipoEtichetta.Scaffale))
            Assert.Equal("00000000000000000000", Sql("SELECT CodCausaleEtichetteStampare FROM Articolo WHERE IDArt = " & a.ID))
        End Using
    End Sub

    <Fact>
    Public Sub ProductLabels_ArticleAndLot()
        Dim a = NewArticle()
        a.IDLayoutEtichettaProdotto = Layout(3)
        a.IDLayoutEtichettaLotto = Layout(4)
        Using dbArt As New Articoli(Params())
            dbArt.AddItem(a)
        End Using
        Using db As New ArtEtichetteCodaStampa(Params())
            Dim before = db.Count(ArtEtichetteCodaStampa.TipoEtichetta.Prodotto)
            ' Passing 0 still queues a single product label, flagged FLEtichettaProdotto.
            db.SetFlagEtichettaProdotto(a.ID, 0)
            Assert.Equal(before + 1, db.Count(ArtEtichetteCodaStampa.TipoEtichetta.Prodotto))
            Dim row = db.ItemList(Nothing, "IDArt = " & a.ID).Rows(0)
            Assert.Equal(1, CInt(row("NumEtichetteStampare")))
            Assert.True(CBool(row("FLEtichettaProdotto")))

            ' The lot call switches the queued layout to the article's lot layout and records lot
            ' 77.
            db.SetFlagEtichettaProdottoLotto(a.ID, 3, 77)
            row = db.ItemList(Nothing, "IDArt = " & a.ID).Rows(0)
            Assert.Equal(a.IDLayoutEtichettaLotto, CInt(row("IDLayoutEtichettaStampare")))
            Assert.Equal(77L, CLng(row("IDLotto")))

            ' The count and the layout of a product label are changed by their own methods; a
            ' reset removes it from the product count.
            db.UpdNumEtichetteProdottoStampare(a.ID, 4)
            db.UpdIDLayoutEtichettaProdottoStampare(a.ID, a.IDLayoutEtichettaProdotto)
            Assert.Equal(4, CInt(db.ItemList(Nothing, "IDArt = " & a.ID).Rows(0)("NumEtichetteStampare")))
            db.ResetFlagStampaEtichetteProdotto(a.ID)
            Assert.Equal(before, db.Count(ArtEtichetteCodaStampa.TipoEtichetta.Prodotto))
        End Using
    End Sub

    <Fact>
    Public Sub ItemListOfferta_LabelsOfTheOfferLines()
        Dim a = AddArticle("Biscotti")
        Dim c = AddCodiceCassa(a.ID)
        ' Sets the list price to 3.5 so that the offer price of 2.99 can be told apart from it in
        ' the label row.
        Sql("UPDATE Articolo_PrezzoVendCluster SET PrezzoVendIvato = 3.5 WHERE IDArt = " & a.ID)
        Dim offer = AddOfferLine(1, 1, c.ID, 2.99D)
        Using db As New ArtEtichetteCodaStampa(Params())
            ' With no offer IDs, ItemListOfferta returns Nothing rather than an empty table.
            ' Otherwise it takes the offer IDs as strings.
            Assert.Null(db.ItemListOfferta({}))
            Dim row = Assert.Single(db.ItemListOfferta({offer.ToString()}).Rows.Cast(Of DataRow)())
            Assert.Equal(c.Codice, row("CodiceCassa"))
            Assert.Equal(3.5D, CDec(row("PrezzoVendIvato")))
            Assert.Equal(2.99D, CDec(row("PrezzoVendOfferta")))
            Assert.Equal(1, CInt(row("NumEtichetteStampare")))
        End Using
    End Sub

End Class
