Imports System.Data.SqlClient

' Bills of materials (ArticoloDistinteBase, ArticoloDistintaBaseComponenti, ArticoloDistinaBaseVendita)
' through the SQL Server stand-in.
Public Class DistinteBaseTests

    ''' <summary>
    ''' Saves a bill of materials with code "DB1" for the given article and returns it with ID and
    ''' TimeStamp filled in by AddItem.
    ''' </summary>
    Private Shared Function AddBom(ByVal IDArt As Integer) As ArticoloDistinteBase.ArticoloDistintaBase
        Dim d As New ArticoloDistinteBase.ArticoloDistintaBase
        d.SetDefault()
        d.IDArt = IDArt
        d.Codice = "DB1"
        d.Descrizione = "Impasto"
        Using db As New ArticoloDistinteBase(Params())
            db.AddItem(d)
        End Using
        Return d
    End Function

    <Fact>
    Public Sub DistinteBase_AddGetUpdDelAndCheck()
        Dim a = AddArticle()
        Using db As New ArticoloDistinteBase(Params())
            Dim d = AddBom(a.ID)
            Dim read = db.GetItem(d.ID)
            Assert.Equal("Impasto", read.Descrizione)
            ' Quantita comes back as 1, the value SetDefault leaves.
            Assert.Equal(1D, read.Quantita)
            Assert.Equal("DB1", db.GetItemCode(d.ID))
            Assert.Equal(d.TimeStamp, db.GetItemTimeStamp(d.ID))
            ' DescrEstesa joins code and description as "DB1 - Impasto", and ItemList rows are
            ' keyed on the ID.
            Assert.Equal("DB1 - Impasto", db.ItemList(Nothing, "IDArt = " & a.ID).Rows.Find(d.ID)("DescrEstesa"))

            ' Edits pass through a grid row: Item2DataRow writes Tempo into it and DataRow2Item
            ' reads it back. The current TimeStamp is then taken from read so the save is
            ' accepted, whereas the stale d is refused.
            Dim grid = db.ItemList(Nothing, "IDArtDistintaBase = " & d.ID)
            read.Tempo = 45
            db.Item2DataRow(read, grid.Rows(0))
            Dim fromGrid = db.DataRow2Item(grid.Rows(0))
            fromGrid.TimeStamp = read.TimeStamp
            db.UpdItem(fromGrid)
            Assert.Equal(45, db.GetItem(d.ID).Tempo)
            Assert.Throws(Of SqlException)(Sub() db.UpdItem(d))

            Assert.Equal(ArticoloDistinteBase.CheckItemResult.OK, db.CheckItem(read))
            read.Descrizione = ""
            Assert.Equal(ArticoloDistinteBase.CheckItemResult.DescrizioneObbligatoria, db.CheckItem(read))
            ' Description is still empty here, yet the result is IDArtErrato, so the article is
            ' checked before the description.
            read.IDArt = -1
            Assert.Equal(ArticoloDistinteBase.CheckItemResult.IDArtErrato, db.CheckItem(read))

            db.DelItem(fromGrid)
            ' Unlike cash and scale codes, a deleted bill of materials is gone at once: GetItem
            ' returns an item with ID -1.
            Assert.Equal(-1, db.GetItem(d.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub Componenti_LineNumbersGridRowsAndCheck()
        Dim a = AddArticle(), flour = AddArticle("Farina")
        Dim bom = AddBom(a.ID)
        ' The component master row is written directly. CodTipo 1 reads back as Tipo.Articolo with
        ' the description "Articolo", and PercScarto 2 is carried into the bill line.
        Sql(String.Format("INSERT INTO Componenti_DistintaBase (CodTipo, IDArt, Codice, Descrizione, PercScarto) VALUES (1, {0}, 'FAR', 'Farina 00', 2)", flour.ID))
        Dim comp = CInt(Sql("SELECT MAX(IDCompDistintaBase) FROM Componenti_DistintaBase"))
        Using db As New ArticoloDistintaBaseComponenti(Params())
            Dim c As New ArticoloDistintaBaseComponenti.ArticoloDistintaBaseComponente
            c.SetDefault()
            c.IDArtDistintaBase = bom.ID
            c.IDCompDistintaBase = comp
            c.Quantita = 0.5D
            db.AddItem(c)
            Dim second = c
            db.AddItem(second)
            Assert.Equal(1, db.GetItem(c.ID).NumRiga)
            Assert.Equal(2, db.GetItem(second.ID).NumRiga)
            ' Forcing NumRiga back to 1 repeats a line number in the same bill, and the database
            ' refuses it.
            second.NumRiga = 1
            Assert.Throws(Of SqlException)(Sub() db.AddItem(second))

            Dim read = db.GetItem(c.ID)
            ' GetItem fills Descrizione, CodTipo, PercScarto and DescrTipo from the component
            ' master, not from the bill line.
            Assert.Equal("Farina 00", read.Descrizione)
            Assert.Equal(ComponentiDistintaBase.Tipo.Articolo, read.CodTipo)
            Assert.Equal(2D, read.PercScarto)
            Assert.Equal("Articolo", read.DescrTipo)
            Assert.Equal(read.TimeStamp, db.GetItemTimeStamp(c.ID))
            Assert.Equal(2, db.Count("IDArtDistintaBase = " & bom.ID))
            Assert.Equal(2, db.GetItemIDs("IDArtDistintaBase = " & bom.ID, "NumRiga").Length)

            Dim schema = db.ItemListSchema()
            Dim row = schema.NewRow()
            db.Item2DataRow(read, row, Nothing)
            Dim fromGrid = db.DataRow2Item(row)
            fromGrid.Costo = 1.2D
            db.UpdItem(fromGrid)
            Assert.Equal(1.2D, CDec(db.ItemList(Nothing, "IDArtDistintaBase = " & bom.ID).Rows.Find(c.ID)("Costo")))
            ' read predates the cost update, so deleting it is refused. A freshly read copy
            ' deletes, and the line count drops from 2 to 1.
            Assert.Throws(Of SqlException)(Sub() db.DelItem(read))
            db.DelItem(db.GetItem(c.ID))
            Assert.Equal(1, db.Count("IDArtDistintaBase = " & bom.ID))

            Assert.Equal(ArticoloDistintaBaseComponenti.CheckItemResult.OK, db.CheckItem(read))
            read.Quantita = 0
            Assert.Equal(ArticoloDistintaBaseComponenti.CheckItemResult.QuantitaObbligatoria, db.CheckItem(read))
            ' Quantita is already 0, yet the component fault is reported, so the component is
            ' checked before the quantity.
            read.IDCompDistintaBase = -1
            Assert.Equal(ArticoloDistintaBaseComponenti.CheckItemResult.IDComponenteDistintaBaseErrato, db.CheckItem(read))
        End Using
    End Sub

    <Fact>
    Public Sub Kit_AddUpdDelAndRefusals()
        Dim kit = AddArticle("Confezione regalo"), part = AddArticle("Vino")
        Using db As New ArticoloDistinaBaseVendita(Params())
            Dim c As New ArticoloDistinaBaseVendita.Componente
            c.SetDefault()
            c.IDArt = kit.ID
            c.IDArtComponente = part.ID
            ' GetItemID looks a line up by NumRiga alone, so a random number keeps this run's line
            ' apart from others.
            c.NumRiga = New Random().Next(1000, 99999999)
            c.Quantita = 2D
            db.AddItem(c)
            Dim read = db.GetItem(c.ID)
            Assert.Equal(2D, read.Quantita)
            Assert.Equal(c.ID, db.GetItemID(c.NumRiga))
            ' IDs here are Long, and an unknown line number gives -1L.
            Assert.Equal(-1L, db.GetItemID(-7))

            ' Only the component changes to the kit itself. NumRiga moves on by one so the line
            ' number is not what gets the save refused.
            Dim self = c
            self.IDArtComponente = kit.ID
            self.NumRiga += 1
            Assert.Throws(Of SqlException)(Sub() db.AddItem(self))
            ' An unchanged copy of c, with the same line number and the same part, is refused as
            ' well.
            Dim dup = c
            Assert.Throws(Of SqlException)(Sub() db.AddItem(dup))

            Dim grid = db.ItemList(Nothing, "IDArt = " & kit.ID)
            Assert.Equal("Vino", grid.Rows.Find(c.ID)("Descrizione"))
            ' In this class DataRow2Item and Item2DataRow are Shared, so they are called on the
            ' type rather than on db.
            Dim fromGrid = ArticoloDistinaBaseVendita.DataRow2Item(grid.Rows(0))
            fromGrid.Quantita = 3D
            ArticoloDistinaBaseVendita.Item2DataRow(fromGrid, grid.Rows(0))
            db.UpdItem(fromGrid)
            Assert.Equal(3D, db.GetItem(c.ID).Quantita)
            ' Once the kit has a component line, its article reports HasDiBa.
            Assert.True(New Articoli(Params()).GetItem(kit.ID).HasDiBa)

            ' read predates the quantity update, so deleting it is refused; a fresh read deletes,
            ' and GetItem then returns ID -1L.
            Assert.Throws(Of SqlException)(Sub() db.DelItem(read))
            db.DelItem(db.GetItem(c.ID))
            Assert.Equal(-1L, db.GetItem(c.ID).ID)
        End Using
    End Sub

End Class
