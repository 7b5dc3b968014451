' Promozioni, TipiOfferta and ClusterPrezzi through the SQL Server stand-in.
Public Class LookupTablesTests

    <Fact>
    Public Sub Promozioni_FindsByCodeAndListsWithFilterAndSort()
        Dim codeB = NewCode("PB"), codeA = NewCode("PA")
        Sql(String.Format("INSERT INTO Promozione (Codice, Descrizione) VALUES ('{0}', 'Beta'), ('{1}', 'Alfa')", codeB, codeA))

        Using db As New Promozioni(Params())
            ' Surrounding spaces are trimmed before the lookup, and an unknown code returns -1.
            Dim id = db.GetItemID(" " & codeA & " ")
            Assert.NotEqual(-1, id)
            Assert.Equal(-1, db.GetItemID(NewCode()))

            ' The list is sorted by Descrizione, so Alfa comes before Beta whatever the insert
            ' order; it is keyed by IDPromo.
            Dim list = db.ItemList(Nothing, String.Format("Codice IN ('{0}', '{1}')", codeA, codeB), "Descrizione")
            Assert.Equal({"Alfa", "Beta"}, list.Rows.Cast(Of DataRow).Select(Function(r) r("Descrizione").ToString()).ToArray())
            Assert.Equal(id, CInt(list.Rows.Find(id)("IDPromo")))
        End Using
    End Sub

    <Fact>
    Public Sub TipiOfferta_FindsByCodeAndListsWithFilterAndSort()
        Dim codeB = NewCode("TB"), codeA = NewCode("TA")
        Sql(String.Format("INSERT INTO TipoOfferta (Codice, Descrizione) VALUES ('{0}', 'Zeta'), ('{1}', 'Eta')", codeB, codeA))

        Using db As New TipiOfferta(Params())
            Dim id = db.GetItemID(codeB)
            Assert.NotEqual(-1, id)

            ' Only the two named columns are loaded, and the DESC sort puts Zeta first, so the
            ' first row belongs to codeB.
            Dim list = db.ItemList({"IDTipoOfferta", "Descrizione"}, String.Format("Codice IN ('{0}', '{1}')", codeA, codeB), "Descrizione DESC")
            Assert.Equal({"Zeta", "Eta"}, list.Rows.Cast(Of DataRow).Select(Function(r) r("Descrizione").ToString()).ToArray())
            Assert.Equal(id, CInt(list.Rows(0)("IDTipoOfferta")))
        End Using
    End Sub

    <Fact>
    Public Sub ClusterPrezzi_GetItemIDsAppliesFilterAndSort()
        Dim code = NewCode("C")
        Sql(String.Format("INSERT INTO ClusterPrezzi (Codice, Descrizione) VALUES ('{0}1', 'x'), ('{0}2', 'y')", code))
        ' The second cluster is expected at first + 1, so the two-row insert must receive
        ' consecutive IDs.
        Dim first = CInt(Sql(String.Format("SELECT IDClusterPrezzi FROM ClusterPrezzi WHERE Codice = '{0}1'", code)))

        Using db As New ClusterPrezzi(Params())
            Dim ids = db.GetItemIDs(String.Format("Codice LIKE '{0}%'", code), "IDClusterPrezzi DESC")
            Assert.Equal({first + 1, first}, ids.ToArray())
            Assert.DoesNotContain(first, db.GetItemIDs("IDClusterPrezzi <> " & first, Nothing))
            ' A filter that matches nothing gives an empty list.
            Assert.Empty(db.GetItemIDs("1 = 0", Nothing))
        End Using
    End Sub

End Class
