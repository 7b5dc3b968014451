Imports System.Data.SqlClient

' OfferteTestata and OfferteDettaglio through the SQL Server stand-in.
Public Class OfferteTests

    ''' <summary>
    ''' Stores are given as strings, and DataInizio carries a time of 15:30 that is dropped on
    ''' reading.
    ''' </summary>
    Private Shared Function NewHeader(ByVal ParamArray Stores As String()) As OfferteTestata.OffertaTestata
        Dim t As New OfferteTestata.OffertaTestata
        t.SetDefault()
        t.Codice = NewCode("OF")
        t.Descrizione = "Volantino"
        t.IDClusterPrezzi = DefaultCluster()
        t.IDPVAttivazione = Stores
        t.DataInizio = New Date(2026, 12, 1, 15, 30, 0)
        t.DataFine = New Date(2026, 12, 24)
        ' Weekdays combine as bit flags.
        t.CodGGAttivazione = OfferteTestata.GiorniSettimana.Sabato Or OfferteTestata.GiorniSettimana.Domenica
        Return t
    End Function

    ''' <summary>
    ''' IDEntitaAnag takes the article ID.
    ''' </summary>
    Private Shared Function NewLine(ByVal IDOffertaTestata As Long, ByVal IDArt As Integer) As OfferteDettaglio.OffertaDettaglio
        Dim d As New OfferteDettaglio.OffertaDettaglio
        d.SetDefault()
        d.IDOffertaTestata = IDOffertaTestata
        d.IDEntitaAnag = IDArt
        d.PrezzoVend = 1.49D
        d.ValRicompensa = 1D
        Return d
    End Function

    <Fact>
    Public Sub Testata_AddGetUpdDelWithStoresAndWeekdays()
        Using db As New OfferteTestata(Params())
            ' The blank store in the middle is dropped, so "3", "", "7" reads back as "3", "7".
            Dim t = NewHeader("3", "", "7")
            db.AddItem(t)
            Dim read = db.GetItem(t.ID)
            Assert.Equal({"3", "7"}, read.IDPVAttivazione)
            Assert.Equal(New Date(2026, 12, 1), read.DataInizio)
            Assert.Equal(OfferteTestata.GiorniSettimana.Sabato Or OfferteTestata.GiorniSettimana.Domenica, read.CodGGAttivazione)
            ' A new header is listed with the state description "Non attiva".
            Assert.Equal("Non attiva", db.ItemList(Nothing, "IDOffertaTestata = " & t.ID).Rows(0)("DescrStato"))
            Assert.Equal(t.ID, db.GetItemID(" " & t.Codice))
            Assert.Equal(t.Codice, db.GetItemCode(t.ID))
            Assert.Equal({t.ID}, db.GetItemIDs("Codice = '" & t.Codice & "'", Nothing))
            Assert.Equal(1, db.Count("Codice = '" & t.Codice & "'"))

            read.CodStato = OfferteTestata.Stato.Attiva
            read.IDPVAttivazione = {"9"}
            db.UpdItem(read)
            Assert.Equal({"9"}, db.GetItem(t.ID).IDPVAttivazione)
            ' t is stale once read has been saved, so updating it raises SqlException.
            Assert.Throws(Of SqlException)(Sub() db.UpdItem(t))

            db.DelItem(read)
            ' Deleting an active offer only moves it to DaDisattivare. A new offer is actually
            ' removed, so its code no longer resolves and GetItemCode gives an empty string.
            Assert.Equal(OfferteTestata.Stato.DaDisattivare, db.GetItem(t.ID).CodStato)
            Dim toDelete = NewHeader("1")
            db.AddItem(toDelete)
            db.DelItem(toDelete)
            Assert.Equal(-1L, db.GetItemID(toDelete.Codice))
            Assert.Equal("", db.GetItemCode(toDelete.ID))

            db.SetDataStampaAnticipataEtichette(t.ID)
            Dim printed = CDate(Sql("SELECT DataStampaAnticipataEtichette FROM OffertaTestata WHERE IDOffertaTestata = " & t.ID))
            ' The window of two minutes back and one minute forward allows for clock differences
            ' between the test and the server.
            Assert.InRange(printed, Now.AddMinutes(-2), Now.AddMinutes(1))
        End Using
    End Sub

    <Fact>
    Public Sub Testata_CheckItemRules()
        Using db As New OfferteTestata(Params())
            Dim saved = NewHeader("1")
            db.AddItem(saved)
            Dim t = NewHeader("1")
            ' Each later step adds one more fault while the earlier faults remain, and the result
            ' names the newest fault. This shows the checks run in the reverse order of this test:
            ' code present, code unique, description, period, stores, weekdays, then the loyalty
            ' fields.
            Assert.Equal(OfferteTestata.CheckItemResult.OK, db.CheckItem(t, True))
            ' A collection ID requires a card category, and a card category requires a collection
            ' ID.
            t.IDRaccoltaFid = 5
            Assert.Equal(OfferteTestata.CheckItemResult.CategoriaTessFidNecessaria, db.CheckItem(t, True))
            t.IDRaccoltaFid = -1
            t.IDCategoriaTessFid = 5
            Assert.Equal(OfferteTestata.CheckItemResult.RaccoltaFidNecessaria, db.CheckItem(t, True))
            t.CodGGAttivazione = OfferteTestata.GiorniSettimana.None
            Assert.Equal(OfferteTestata.CheckItemResult.GiorniAttivazioneObbligatorio, db.CheckItem(t, True))
            t.IDPVAttivazione = {}
            Assert.Equal(OfferteTestata.CheckItemResult.PuntiVenditaAttivazioneObbligatoro, db.CheckItem(t, True))
            t.DataFine = t.DataInizio.AddDays(-1)
            Assert.Equal(OfferteTestata.CheckItemResult.PeriodoOffertaNonValido, db.CheckItem(t, True))
            t.Descrizione = " "
            Assert.Equal(OfferteTestata.CheckItemResult.DescrizioneObbligatoria, db.CheckItem(t, True))
            t.Codice = saved.Codice
            Assert.Equal(OfferteTestata.CheckItemResult.CodiceNonUnivoco, db.CheckItem(t, True))
            saved.Descrizione = " "
            ' A saved header checked against itself is not counted as a duplicate code, so its
            ' blank description is reported instead.
            Assert.Equal(OfferteTestata.CheckItemResult.DescrizioneObbligatoria, db.CheckItem(saved, True))
            t.Codice = ""
            Assert.Equal(OfferteTestata.CheckItemResult.CodiceObbligatorio, db.CheckItem(t, True))
            ' With False the code checks are skipped, so the blank description is reported.
            Assert.Equal(OfferteTestata.CheckItemResult.DescrizioneObbligatoria, db.CheckItem(t, False))
        End Using
    End Sub

    <Fact>
    Public Sub Dettaglio_AddGetUpdDelAndTheHeaderResent()
        Dim a = AddArticle()
        Using dbT As New OfferteTestata(Params()), db As New OfferteDettaglio(Params())
            Dim t = NewHeader("1")
            t.CodStato = OfferteTestata.Stato.Attiva
            dbT.AddItem(t)
            Dim d = NewLine(t.ID, a.ID)
            db.AddItem(d)
            ' Adding a line to an active header moves the header to AttivaVariata.
            Assert.Equal(OfferteTestata.Stato.AttivaVariata, dbT.GetItem(t.ID).CodStato)

            Dim read = db.GetItem(d.ID)
            Assert.Equal(a.Codice, read.Codice)
            Assert.Equal(OfferteDettaglio.CodStato.Nuovo, read.CodStato)
            ' The database assigns a positive CodOffertaCasse to a new line.
            Assert.True(read.CodOffertaCasse > 0)
            Assert.Equal(d.ID, db.GetItemID(t.ID, OfferteDettaglio.CodTipoEntitaAnag.Articolo, a.ID))
            Assert.Equal({d.ID}, db.GetItemIDs("IDOffertaTestata = " & t.ID, Nothing))
            Assert.Equal(1, db.Count("IDOffertaTestata = " & t.ID))
            ' A second line for the same article in the same header fails.
            Assert.Throws(Of SqlException)(Sub() db.AddItem(NewLine(t.ID, a.ID)))

            ' ResetCodStato clears Nuovo, so the next update shows as Variato.
            db.ResetCodStato(d.ID)
            read = db.GetItem(d.ID)
            read.PrezzoVend = 1.29D
            db.UpdItem(read)
            Assert.Equal(OfferteDettaglio.CodStato.Variato, db.GetItem(d.ID).CodStato)
            Assert.Throws(Of SqlException)(Sub() db.UpdItem(d))

            Dim changes = db.ItemListVariazioniOfferte()
            ' The change list is keyed by header ID, a byte type code and the article ID.
            Assert.NotNull(changes.Rows.Find({t.ID, CByte(2), a.ID}))

            db.DelItem(read)
            ' DelItem only marks the line DaCancellare; the following ResetCodStato removes it.
            Assert.Equal(OfferteDettaglio.CodStato.DaCancellare, db.GetItem(d.ID).CodStato)
            db.ResetCodStato(d.ID)
            Assert.Equal(-1L, db.GetItem(d.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub Dettaglio_GridRowsAndCheckItem()
        Dim a = AddArticle()
        Using dbT As New OfferteTestata(Params()), db As New OfferteDettaglio(Params())
            Dim t = NewHeader("1")
            dbT.AddItem(t)
            Dim d = NewLine(t.ID, a.ID)
            db.AddItem(d)
            Dim grid = db.ItemList(Nothing, "IDOffertaTestata = " & t.ID)
            Dim row = grid.Rows(0)
            Assert.Equal(a.Descrizione, row("DescrEntitaAnag"))
            ' DataRow2Item and Item2DataRow convert between grid rows and items in both
            ' directions.
            Dim item = db.DataRow2Item(row)
            Assert.Equal(d.ID, item.ID)
            Assert.Equal(a.Codice, item.Codice)
            item.PrezzoVend = 0.99D
            db.Item2DataRow(item, row)
            Assert.Equal(0.99D, CDec(row("PrezzoVend")))
            db.UpdItem(item)

            Assert.Equal(OfferteDettaglio.CheckItemResult.OK, db.CheckItem(item))
            item.IDEntitaAnag = -1
            ' A missing article is an error for the default line type but not for
            ' ErogazioneBolliniSubTotale, which instead rejects a reward value of zero.
            Assert.Equal(OfferteDettaglio.CheckItemResult.IDEntitaAnagObbligatorio, db.CheckItem(item))
            item.CodTipo = OfferteDettaglio.Tipo.ErogazioneBolliniSubTotale
            Assert.Equal(OfferteDettaglio.CheckItemResult.OK, db.CheckItem(item))
            item.ValRicompensa = 0
            Assert.Equal(OfferteDettaglio.CheckItemResult.ValRicompensaZero, db.CheckItem(item))
        End Using
    End Sub

End Class
