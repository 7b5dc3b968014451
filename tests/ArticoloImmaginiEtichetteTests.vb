Imports System.Data.SqlClient

' ArticoloImmaginiEComm and ArticoloInformazioniEtichettaProdotto through the SQL Server stand-in.
Public Class ArticoloImmaginiEtichetteTests

    <Fact>
    Public Sub ImmaginiEComm_AddUpdGetListDel()
        Dim a = AddArticle()
        Using db As New ArticoloImmaginiEComm(Params())
            Dim img As New ArticoloImmaginiEComm.ArticoloImmagineEComm
            img.SetDefault()
            img.IDArt = a.ID
            img.PathImmagine = "img\fronte.jpg"
            db.AddItem(img)
            Assert.True(img.ID > 0)

            img.FLImgToEComm = True
            db.UpdItem(img)
            Dim read = db.GetItem(img.ID)
            Assert.Equal("img\fronte.jpg", read.PathImmagine)
            Assert.True(read.FLImgToEComm)

            Dim list = db.ItemList(Nothing, "IDArt = " & a.ID)
            ' ItemList keys rows by image ID and adds the article's code as CodArt.
            Assert.Equal(a.Codice, list.Rows.Find(img.ID)("CodArt"))

            Dim stale = read
            ' A TimeStamp one below the stored one is outdated, so DelItem must refuse it with an
            ' SqlException.
            stale.TimeStamp = CLng(read.TimeStamp) - 1
            Assert.Throws(Of SqlException)(Sub() db.DelItem(stale))
            db.DelItem(read)
            ' Reading a deleted ID gives an item whose ID is -1 instead of throwing.
            Assert.Equal(-1L, db.GetItem(img.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub InformazioniEtichetta_AddItemsSavesTheGridTwice()
        Dim a = AddArticle()
        Using db As New ArticoloInformazioniEtichettaProdotto(Params())
            Dim info As New ArticoloInformazioniEtichettaProdotto.ArticoloInformazioneEtichettaProdotto
            info.SetDefault()
            info.IDArt = a.ID
            info.Codice = 1
            info.ValoreInfo1 = "Conservare in luogo fresco"
            db.AddItem(info)

            Dim grid = db.ItemList(Nothing, "IDArt = " & a.ID)
            grid.Rows(0)("ValoreInfo2") = " e asciutto "
            ' The same grid is saved twice, first with -1 and then with the article's ID, and this
            ' must still leave one row for the article.
            db.AddItems(grid, -1)
            db.AddItems(grid, a.ID)

            Dim read = db.ItemList(Nothing, "IDArt = " & a.ID)
            Assert.Equal(1, read.Rows.Count)
            ' Rows are keyed by IDArt and the Short Codice, and the padded ValoreInfo2 comes back
            ' trimmed.
            Dim item = db.DataRow2Item(read.Rows.Find({a.ID, 1S}), -1)
            Assert.Equal("e asciutto", item.ValoreInfo2)
            Assert.Equal(a.ID, item.IDArt)
        End Using
    End Sub

End Class
