Imports System.Data.SqlClient

' Lots and price histories (ArticoloStoricoLotti, ArticoloStoricoPrezziAcq, ArticoloStoricoPrezziVend)
' through the SQL Server stand-in.
Public Class LottiStoriciTests

    ''' <summary>
    ''' Every lot shares the document type, document 42 and the date, so two lots of one article
    ''' differ only by their code.
    ''' </summary>
    Private Shared Function NewLot(ByVal IDArt As Integer, ByVal Codice As String) As ArticoloStoricoLotti.Lotto
        Dim l As New ArticoloStoricoLotti.Lotto
        l.SetDefault()
        l.IDArt = IDArt
        l.CodTipoDoc = ArticoloStoricoLotti.TipoDoc.Acquisto
        l.IDDoc = 42
        l.Codice = Codice
        l.Data = New Date(2026, 6, 10)
        Return l
    End Function

    <Fact>
    Public Sub Lotti_AddGetUpdDelWithStockColumn()
        Dim a = AddArticle()
        Using db As New ArticoloStoricoLotti(Params())
            Dim l = NewLot(a.ID, "L1")
            db.AddItem(l)
            ' A second lot with the same code for the same article fails in the database, and so
            ' does a blank code.
            Assert.Throws(Of SqlException)(Sub() db.AddItem(NewLot(a.ID, "L1")))
            Assert.Throws(Of SqlException)(Sub() db.AddItem(NewLot(a.ID, " ")))
            ' ON DUPLICATE KEY UPDATE lets the document header already exist; it supplies the
            ' DocNumero that is read back with the lot.
            Sql(String.Format("INSERT INTO DocTestata (CodTipoDoc, IDDoc, DocNumero) VALUES (1, 42, 'F-42') ON DUPLICATE KEY UPDATE DocNumero = 'F-42'"))
            ' The stock column is derived from these two: 120 in minus 45 out gives 75.
            Sql("UPDATE Articolo_StoricoLotti SET QtaEntrata = 120, QtaUscita = 45 WHERE IDLotto = " & l.ID)

            Dim read = db.GetItem(l.ID)
            Assert.Equal("L1", read.Codice)
            Assert.Equal("F-42", read.DocNumero)
            Assert.Equal(a.Codice, read.CodArt)
            Assert.Equal(l.ID, db.GetItemID("L1", a.ID))
            Assert.Equal(l.ID, db.GetItemID("L1", a.ID, ArticoloStoricoLotti.TipoDoc.Acquisto, 42))
            Assert.Equal({l.ID}, db.GetItemIDs("IDArt = " & a.ID))
            Assert.Equal(75D, CDec(db.ItemList(Nothing, "IDArt = " & a.ID).Rows.Find(l.ID)("QtaGiacenza")))
            ' QtaGiacenza appears only when all columns are requested.
            Assert.False(db.ItemList({"IDLotto", "Codice"}, "IDArt = " & a.ID).Columns.Contains("QtaGiacenza"))

            read.Nota = "controllato"
            db.UpdItem(read)
            Assert.Equal("controllato", db.GetItem(l.ID).Nota)
            ' l still holds its state from before read was updated, and saving it raises
            ' SqlException.
            Assert.Throws(Of SqlException)(Sub() db.UpdItem(l))
            db.DelItem(db.GetItem(l.ID))
            ' A lot that no longer exists reads back as an item with ID -1.
            Assert.Equal(-1L, db.GetItem(l.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub Lotti_GeneratedCodeExpiryAndTransferFallback()
        Dim a = NewArticle()
        ' With automatic codes, an empty lot code becomes the prefix followed by the lot ID.
        a.FLAutoGenLotto = True
        a.PrefissoLotto = "P"
        a.GGConservazioneLotto = 5
        a.GGConservazioneLottoATM = 12
        Using dbArt As New Articoli(Params())
            dbArt.AddItem(a)
        End Using
        Using db As New ArticoloStoricoLotti(Params())
            Dim l = NewLot(a.ID, "")
            l.ConservazioneATM = True
            db.AddItem(l)
            Dim read = db.GetItem(l.ID)
            Assert.Equal("P" & l.ID, read.Codice)
            ' ConservazioneATM selects the 12 ATM days instead of 5, so 10 June plus 12 days gives
            ' 22 June.
            Assert.Equal(New Date(2026, 6, 22), read.DataScadenza)

            ' The transfer line refers to the same lot under another code, TR-1.
            Sql(String.Format("INSERT INTO DocTrasfMerciRighe (IDDocTrasfMerciTestata, IDArt, Lotto, IDLotto) VALUES (900, {0}, 'TR-1', {1})", a.ID, l.ID))
            ' The transfer code is found only with the transfer document type and its document
            ' 900; the purchase type and a blank code both give -1.
            Assert.Equal(l.ID, db.GetItemID("TR-1", a.ID, ArticoloStoricoLotti.TipoDoc.TrasfMerci, 900))
            Assert.Equal(-1L, db.GetItemID("TR-1", a.ID, ArticoloStoricoLotti.TipoDoc.Acquisto, 900))
            Assert.Equal(-1L, db.GetItemID(" ", a.ID, ArticoloStoricoLotti.TipoDoc.TrasfMerci, 900))
        End Using
    End Sub

    <Fact>
    Public Sub StoricoPrezziAcq_AddUpdateListAndGridRow()
        Dim a = AddArticle(), cluster = DefaultCluster()
        Using db As New ArticoloStoricoPrezziAcq(Params())
            Dim s As New ArticoloStoricoPrezziAcq.ArticoloStoricoPrezzoAcq
            s.SetDefault()
            s.IDClusterPrezzi = cluster
            s.IDArt = a.ID
            ' The milliseconds survive the round trip, as the Data comparison below checks.
            s.Data = New Date(2026, 7, 1, 10, 15, 30, 250)
            s.CodCausale = ArticoloStoricoPrezziAcq.Causale.DocumentoAcquisto
            s.PrezzoAcq = 5D
            ' The discount is kept as text; 5 less 10 percent and then 5 percent is 4.275.
            s.ScontoPerc = "10+5"
            s.CodArtForn = "A-7"
            s.PrezzoAcqNetto = 4.275D
            db.AddItem(s)
            Dim first = s.TimeStamp
            s.PrezzoAcqNetto = 4.3D
            db.UpdItem(s)
            ' UpdItem writes the new TimeStamp back into s.
            Assert.NotEqual(first, s.TimeStamp)

            Dim list = db.ItemList(Nothing, "IDArt = " & a.ID)
            Dim row = Assert.Single(list.Rows.Cast(Of DataRow)())
            Assert.Equal(4.3D, CDec(row("PrezzoAcqNetto")))
            Assert.Equal("10+5", row("ScontoPerc"))
            Assert.Equal("Documento acquisto", row("DescrCausale"))
            Assert.Equal(s.Data, CDate(row("Data")))

            Dim schema = db.ItemListSchema()
            Dim newRow = schema.NewRow()
            ' Item2DataRow fills DescrCausale from the lookup table passed in.
            ArticoloStoricoPrezziAcq.Item2DataRow(s, newRow, LookupTable("CausaleStoricoPrzAcq"), Nothing)
            Assert.Equal("Documento acquisto", newRow("DescrCausale"))
            Assert.Equal("A-7", newRow("CodArtForn"))
        End Using
    End Sub

    <Fact>
    Public Sub StoricoPrezziVend_AddUpdateAndList()
        Dim a = AddArticle(), cluster = DefaultCluster()
        Using db As New ArticoloStoricoPrezziVend(Params())
            Dim s As New ArticoloStoricoPrezziVend.ArticoloStoricoPrezzoVend
            s.SetDefault()
            s.IDClusterPrezzi = cluster
            s.IDArt = a.ID
            s.Data = New Date(2026, 7, 2)
            s.CodCausale = ArticoloStoricoPrezziVend.Causale.FlussoCeDi
            s.PrezzoVendIvato = 2.49D
            db.AddItem(s)
            s.PrezzoVendIvato = 2.59D
            db.UpdItem(s)
            Dim second = s
            ' A Data just 3 milliseconds later is enough to make a second, separate row for the
            ' same article and cluster.
            second.Data = s.Data.AddMilliseconds(3)
            db.AddItem(second)

            ' The exact date filter matches only the first row, which kept its update to 2.59.
            Dim list = db.ItemList(Nothing, "IDArt = " & a.ID & " AND Data = '20260702' AND CodCausale = 3", "IDArt, IDClusterPrezzi")
            Assert.Equal(2.59D, CDec(Assert.Single(list.Rows.Cast(Of DataRow)())("PrezzoVendIvato")))
            Assert.Equal(2, db.ItemList(Nothing, "IDArt = " & a.ID).Rows.Count)
            Dim newRow = db.ItemListSchema().NewRow()
            ArticoloStoricoPrezziVend.Item2DataRow(s, newRow, LookupTable("CausaleStoricoPrzVend"), Nothing)
            Assert.Equal("Flusso CeDi", newRow("DescrCausale"))
        End Using
    End Sub

End Class
