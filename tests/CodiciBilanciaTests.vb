Imports System.Data.SqlClient

' ArticoloCodiciBilancia through the SQL Server stand-in.
Public Class CodiciBilanciaTests

    ''' <summary>
    ''' Builds an unsaved scale code. SetDefault runs first so the assignments after it win. The
    ''' code is a random number from 10000 to 99998, because Next excludes its upper bound. That
    ''' keeps repeated runs on the same database from easily reusing a code on a counter, which
    ''' matters because a repeated code on one counter is refused further down.
    ''' </summary>
    Private Shared Function NewScaleCode(ByVal IDArt As Integer, ByVal IDBancoBilancia As Integer) As ArticoloCodiciBilancia.ArticoloCodiceBilancia
        Dim b As New ArticoloCodiciBilancia.ArticoloCodiceBilancia
        b.SetDefault()
        b.IDArt = IDArt
        b.IDBancoBilancia = IDBancoBilancia
        b.Codice = New Random().Next(10000, 99999).ToString()
        b.Descrizione = "Prosciutto"
        b.Tara = 0.015D
        Return b
    End Function

    ''' <summary>
    ''' Inserts a counter with Numero 3 and takes the highest IDBancoBilancia as its ID, so it
    ''' relies on no other insert landing in between. Numero and Descrizione come back joined as "3
    ''' - Gastronomia" in the grid test.
    ''' </summary>
    Private Shared Function AddBanco() As Integer
        Sql("INSERT INTO BancoBilancia (Numero, Descrizione) VALUES (3, 'Gastronomia')")
        Return CInt(Sql("SELECT MAX(IDBancoBilancia) FROM BancoBilancia"))
    End Function

    <Fact>
    Public Sub AddGetUpdDel_RoundTripWithStateRulesAndDuplicates()
        Dim a = AddArticle(), banco = AddBanco()
        Using db As New ArticoloCodiciBilancia(Params())
            Dim b = NewScaleCode(a.ID, banco)
            ' AddItem fills b.ID, which every later lookup in this test uses.
            db.AddItem(b)
            Dim read = db.GetItem(b.Codice, banco)
            Assert.Equal(b.ID, read.ID)
            Assert.Equal(0.015D, read.Tara)
            Assert.Equal(ArticoloCodiciBilancia.CodStato.Nuovo, read.CodStato)
            ' CheckUniqueItemCod answers False once the code is taken on that counter.
            Assert.False(db.CheckUniqueItemCod(b.Codice, banco))

            ' A second code with the same Codice on the same counter gets past no client check
            ' here: the database itself throws SqlException.
            Dim dup = NewScaleCode(a.ID, banco)
            dup.Codice = b.Codice
            Assert.Throws(Of SqlException)(Sub() db.AddItem(dup))

            ' Clearing the Nuovo state first lets the update below show up as Variato.
            db.ResetCodStato(b.ID)
            read = db.GetItem(b.ID)
            read.Descrizione = "Prosciutto crudo"
            db.UpdItem(read)
            Assert.Equal(ArticoloCodiciBilancia.CodStato.Variato, db.GetItem(b.ID).CodStato)
            ' b still holds the TimeStamp from its insert, and the update above has moved the row
            ' on, so saving b is refused.
            Assert.Throws(Of SqlException)(Sub() db.UpdItem(b))

            ' DelItem does not remove the row; it only marks it DaCancellare. GetItemID reports -1
            ' only after ResetCodStato runs on the marked code.
            db.DelItem(read)
            Assert.Equal(ArticoloCodiciBilancia.CodStato.DaCancellare, db.GetItem(b.ID).CodStato)
            db.ResetCodStato(b.ID)
            Assert.Equal(-1, db.GetItemID(b.Codice, banco))
        End Using
    End Sub

    <Fact>
    Public Sub GridRowRoundTrip_KeepsTheArticle()
        Dim a = AddArticle(), banco = AddBanco()
        Using db As New ArticoloCodiciBilancia(Params())
            Dim b = NewScaleCode(a.ID, banco)
            db.AddItem(b)
            Dim schema = db.ItemListSchema()
            Dim row = schema.NewRow()
            Dim banchi = Table("SELECT * FROM BancoBilancia", "IDBancoBilancia")
            ' Item2DataRow resolves the descriptions from the three lookup tables passed in: code
            ' type, record state and counters, the last one keyed on IDBancoBilancia.
            db.Item2DataRow(db.GetItem(b.ID), row, LookupTable("TipoCodiceBilancia"), LookupTable("StatoAnagrafica"), banchi)
            Assert.Equal("3 - Gastronomia", row("DescrBancoBilancia"))
            Assert.Equal("Vendita a peso", row("DescrTipo"))

            ' Takes the row back out of ItemList and converts it to an item. IDArt must survive
            ' this trip, or UpdItem would save the code without its article.
            Dim fromGrid = db.DataRow2Item(db.ItemList(Nothing, "IDArtCodBilancia = " & b.ID).Rows(0))
            Assert.Equal(a.ID, fromGrid.IDArt)
            fromGrid.Descrizione = "Salame"
            db.UpdItem(fromGrid)
            Dim read = db.GetItem(b.ID)
            Assert.Equal("Salame", read.Descrizione)
            Assert.Equal(a.ID, read.IDArt)
        End Using
    End Sub

    <Fact>
    Public Sub ListsCountsCheckAndOffers()
        Dim a = AddArticle(), banco = AddBanco()
        Using db As New ArticoloCodiciBilancia(Params())
            Dim b = NewScaleCode(a.ID, banco)
            db.AddItem(b)
            Assert.Equal({b.ID}, db.GetItemIDs("IDArt = " & a.ID, Nothing))
            Assert.Equal(a.ID, db.GetItemIDArt(b.Codice))
            ' Count can filter on CodArt, a column that belongs to the article rather than to the
            ' scale code.
            Assert.Equal(1, db.Count("CodArt = '" & a.Codice & "'"))
            ' ItemList rows are keyed on the pair (Codice, IDBancoBilancia), so Find needs both.
            Assert.Equal(a.Codice, db.ItemList(Nothing, "IDArt = " & a.ID).Rows.Find({b.Codice, banco})("CodArt"))

            Assert.Equal(ArticoloCodiciBilancia.CheckItemResult.OK, db.CheckItem(b))
            b.IDBancoBilancia = -1
            ' Each step below adds a fault and keeps the ones before it. At the CodiceNonNumerico
            ' check the counter is still -1, so code faults are reported before a missing counter,
            ' and an empty code is reported before a non-numeric one.
            Assert.Equal(ArticoloCodiciBilancia.CheckItemResult.BancoBilanciaObbligatorio, db.CheckItem(b))
            b.Codice = "12A"
            Assert.Equal(ArticoloCodiciBilancia.CheckItemResult.CodiceNonNumerico, db.CheckItem(b))
            b.Codice = ""
            Assert.Equal(ArticoloCodiciBilancia.CheckItemResult.CodiceObbligatorio, db.CheckItem(b))

            Dim offer = AddOfferLine(3, 2, a.ID)
            ' ItemListOfferta takes the offer returned by AddOfferLine and lists the scale codes
            ' it reaches. ItemListVariazioniOfferte has exactly one row for this article.
            Assert.Single(db.ItemListOfferta(offer).Rows.Cast(Of DataRow)())
            Assert.Single(db.ItemListVariazioniOfferte().Select("IDArt = " & a.ID))
        End Using
    End Sub

End Class
