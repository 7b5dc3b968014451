Imports System.Data.SqlClient

' ArticoliForn and ArticoliFornPV through the SQL Server stand-in.
Public Class FornitoriTests

    ''' <summary>
    ''' Builds an unsaved supplier code with a code from NewCode and six pieces per carton; both
    ''' come back in the checks below.
    ''' </summary>
    Private Shared Function NewCodeForn(ByVal IDFornitore As Integer, ByVal IDArt As Integer) As ArticoliForn.ArticoloForn
        Dim f As New ArticoliForn.ArticoloForn
        f.SetDefault()
        f.IDFornitore = IDFornitore
        f.IDArt = IDArt
        f.CodArtForn = NewCode("F")
        f.Descrizione = "Cartone da 6"
        f.PezziCartone = 6
        Return f
    End Function

    <Fact>
    Public Sub ArticoliForn_AddGetUpdDelAndLookups()
        Dim a = AddArticle(), forn = Lookup("Fornitore", "IDFornitore")
        Using db As New ArticoliForn(Params())
            Dim f = NewCodeForn(forn, a.ID)
            db.AddItem(f)
            Dim read = db.GetItem(f.ID)
            Assert.Equal(6, read.PezziCartone)
            ' GetItem adds CodArt, the code of the linked article.
            Assert.Equal(a.Codice, read.CodArt)
            Assert.Equal(f.ID, db.GetItemID(forn, f.CodArtForn))
            Assert.Equal(a.ID, db.GetItemIDArt(forn, f.CodArtForn))
            Assert.Equal(a.ID, db.GetItemIDArt(f.ID))
            Assert.Equal(f.CodArtForn, db.GetItemCode(f.ID))
            Assert.Equal({f.ID}, db.GetItemIDs("IDArt = " & a.ID, Nothing))
            Assert.Equal(1, db.Count("IDArt = " & a.ID))
            ' ItemExist matches on article code, supplier code and the supplier's own article code
            ' together; a different supplier article code gives False.
            Assert.True(db.ItemExist(a.Codice, read.CodForn, f.CodArtForn))
            Assert.False(db.ItemExist(a.Codice, read.CodForn, "nope"))
            Dim dup = NewCodeForn(forn, a.ID)
            dup.CodArtForn = f.CodArtForn
            ' The same supplier article code twice for one supplier is refused by the database.
            Assert.Throws(Of SqlException)(Sub() db.AddItem(dup))

            read.PezziCartone = 12
            db.UpdItem(read)
            Assert.Equal(12, db.GetItem(f.ID).PezziCartone)
            ' f keeps its insert TimeStamp, older than the update, so it is refused.
            Assert.Throws(Of SqlException)(Sub() db.UpdItem(f))

            ' SetExportFlag shows up as FLEsportato in the list.
            db.SetExportFlag(f.ID)
            Assert.True(CBool(db.ItemList(Nothing, "IDArtForn = " & f.ID).Rows(0)("FLEsportato")))
            db.DelItem(db.GetItem(f.ID))
            ' After the delete, lookups give -1L for the ID and an empty string for the code.
            Assert.Equal(-1L, db.GetItemID(forn, f.CodArtForn))
            Assert.Equal("", db.GetItemCode(f.ID))
        End Using
    End Sub

    <Fact>
    Public Sub ArticoliForn_NewestCodeOrderableAtTheStore()
        Dim a = AddArticle(), forn = Lookup("Fornitore", "IDFornitore"), pv = Lookup("PuntoVendita", "IDPV")
        Using db As New ArticoliForn(Params()), dbPV As New ArticoliFornPV(Params())
            Dim older = NewCodeForn(forn, a.ID), newer = NewCodeForn(forn, a.ID)
            db.AddItem(older)
            ' The pause keeps the two insert times apart, so newer is clearly the latest for
            ' GetLastItemID.
            Threading.Thread.Sleep(5)
            db.AddItem(newer)
            Assert.Equal(newer.ID, db.GetLastItemID(a.ID))
            Assert.Equal(newer.ID, db.GetLastItemID(pv, forn, a.ID))
            ' Once newer is not orderable at the store, the store lookup falls back to older. A
            ' supplier of -1 lets any supplier match.
            dbPV.SetInfoOrdinabilità(newer.ID, pv, False)
            Assert.Equal(older.ID, db.GetLastItemID(pv, -1, a.ID))
            ' A past date on older as well leaves no orderable code at the store, so -1L. A store
            ' of -1 skips the store rules and gives newer again.
            dbPV.SetInfoOrdinabilità(older.ID, pv, True, Today.AddDays(-1))
            Assert.Equal(-1L, db.GetLastItemID(pv, forn, a.ID))
            Assert.Equal(newer.ID, db.GetLastItemID(-1, forn, a.ID))
        End Using
    End Sub

    <Fact>
    Public Sub ArticoliForn_CheckItemAndGridRows()
        Dim a = AddArticle(), other = AddArticle(), forn = Lookup("Fornitore", "IDFornitore")
        Using db As New ArticoliForn(Params())
            Dim f = NewCodeForn(forn, a.ID)
            db.AddItem(f)
            Dim clash = NewCodeForn(forn, other.ID)
            ' A fresh code is OK. Reusing f's code on another article gives
            ' CodiceAssociatoAltroArticolo, but on the same article it is OK again.
            Assert.Equal(ArticoliForn.CheckItemResult.OK, db.CheckItem(clash))
            clash.CodArtForn = f.CodArtForn
            Assert.Equal(ArticoliForn.CheckItemResult.CodiceAssociatoAltroArticolo, db.CheckItem(clash))
            clash.IDArt = a.ID
            Assert.Equal(ArticoliForn.CheckItemResult.OK, db.CheckItem(clash))
            clash.CodArtForn = " "
            Assert.Equal(ArticoliForn.CheckItemResult.CodiceObbligatorio, db.CheckItem(clash))
            clash.IDFornitore = -1
            ' The code is still blank, yet FornitoreObbligatorio is returned, so the supplier is
            ' checked before the code.
            Assert.Equal(ArticoliForn.CheckItemResult.FornitoreObbligatorio, db.CheckItem(clash))

            ' NumRigaListino is set outside the class. The grid round trip and UpdItem leave it at
            ' 7, and only ResetNumeroRigaListino for the supplier zeroes it.
            Sql("UPDATE Fornitore_Articoli SET NumRigaListino = 7 WHERE IDArtForn = " & f.ID)
            Dim schema = db.ItemListSchema()
            Dim row = schema.NewRow()
            db.Item2DataRow(db.GetItem(f.ID), row)
            Dim fromGrid = db.DataRow2Item(row, -1L)
            fromGrid.Descrizione = "Cartone da 12"
            db.UpdItem(fromGrid)
            Assert.Equal("Cartone da 12", db.GetItem(f.ID).Descrizione)
            Assert.Equal(7, CInt(Sql("SELECT NumRigaListino FROM Fornitore_Articoli WHERE IDArtForn = " & f.ID)))
            db.ResetNumeroRigaListino(forn)
            Assert.Equal(0, CInt(Sql("SELECT NumRigaListino FROM Fornitore_Articoli WHERE IDArtForn = " & f.ID)))
        End Using
    End Sub

    <Fact>
    Public Sub ArticoliFornPV_AddUpdAndRefillable()
        Dim a = AddArticle(), forn = Lookup("Fornitore", "IDFornitore"), pv = Lookup("PuntoVendita", "IDPV")
        Using dbF As New ArticoliForn(Params()), db As New ArticoliFornPV(Params())
            Dim f = NewCodeForn(forn, a.ID)
            dbF.AddItem(f)
            Dim item As New ArticoliFornPV.ArticoloFornPV
            item.SetDefault()
            item.IDArtForn = f.ID
            item.IDPV = pv
            item.Ordinabile = True
            db.AddItem(item)
            Assert.Equal(item.ID, db.GetItemID(f.ID, pv))
            ' A row saved with Ordinabile set makes the code refillable at that store.
            Assert.True(db.ItemRefillable(f.ID, pv))

            Dim read = db.GetItem(f.ID, pv)
            Assert.Equal(f.CodArtForn, read.CodArtForn)
            ' A DataNPO of today still counts as refillable; yesterday's date, set below, does
            ' not.
            read.DataNPO = Today
            db.UpdItem(read)
            Assert.True(db.ItemRefillable(f.ID, pv))
            ' item holds its insert TimeStamp, older than the update, so it is refused.
            Assert.Throws(Of SqlException)(Sub() db.UpdItem(item))

            db.SetInfoOrdinabilità(f.ID, pv, True, Today.AddDays(-1))
            Assert.False(db.ItemRefillable(f.ID, pv))
            ' DataNPOTesto shows the date as dd/MM/yyyy.
            Assert.Equal(Today.AddDays(-1).ToString("dd/MM/yyyy"), db.ItemList(Nothing, "IDArtFornPV = " & item.ID).Rows(0)("DataNPOTesto"))
            ' Marking it orderable without a date makes it refillable again. ResetOrdinabilita for
            ' supplier and store undoes that, and an unknown store is never refillable.
            db.SetInfoOrdinabilità(f.ID, pv, True)
            Assert.True(db.ItemRefillable(f.ID, pv))
            db.ResetOrdinabilita(forn, pv)
            Assert.False(db.ItemRefillable(f.ID, pv))
            Assert.False(db.ItemRefillable(f.ID, -5))
            ' ItemListSchema gives the columns only, with no rows.
            Assert.Equal(0, db.ItemListSchema().Rows.Count)
        End Using
    End Sub

End Class
