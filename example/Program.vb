' The library's example: adds two articles, reads one back and lists them, through the database that
' stubs/start-database.sh starts (same settings as the tests: ZV_TDS_PORT, ZV_DB_NAME, ZV_DB_USER, ZV_DB_PASSWORD).
Module Program

    ''' <summary>
    ''' Returns the environment variable, or DefaultValue when it is unset or empty, so an empty
    ''' variable cannot blank out a setting.
    ''' </summary>
    Private Function Setting(ByVal Name As String, ByVal DefaultValue As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(Name)
        Return If(String.IsNullOrEmpty(value), DefaultValue, value)
    End Function

    Sub Main()
        Dim params As New TPCommonDB.MSSqlServer.DBParameters()
        params.Server = "127.0.0.1," & Setting("ZV_TDS_PORT", "14330")
        params.Database = Setting("ZV_DB_NAME", "zenravia")
        params.User = Setting("ZV_DB_USER", "zenravia")
        params.Password = Setting("ZV_DB_PASSWORD", "zenravia")

        ' The time-of-day suffix gives each run new article codes. For example, it is 143005123 at
        ' 14:30:05.123.
        Dim suffix As String = Date.Now.ToString("HHmmssfff")
        Using db As New Articoli(params)
            Dim ids As New List(Of Integer)
            For Each descrizione As String In {"Acqua minerale 1,5 l", "Pane casereccio"}
                Dim item As New Articoli.Articolo
                item.SetDefault()
                ' ids.Count is read before this item's ID is added, so the codes come out as
                ' EX0-suffix and then EX1-suffix.
                item.Codice = "EX" & ids.Count & "-" & suffix
                item.Descrizione = descrizione
                db.AddItem(item)
                ' The ID is read from the item after AddItem, and the collected IDs drive both the
                ' read-back and the list filter below.
                ids.Add(item.ID)
                Console.WriteLine("Added article {0} with ID {1}", item.Codice, item.ID)
            Next

            Dim read As Articoli.Articolo = db.GetItem(ids(0))
            Console.WriteLine("GetItem({0}): {1} - {2}, state {3}", read.ID, read.Codice, read.Descrizione, read.CodStato)

            ' The filter is built from the collected IDs, for example IDArt IN (17,18), and the
            ' rows come back sorted by Descrizione.
            Dim list As DataTable = db.ItemList({"IDArt", "Codice", "Descrizione"}, "IDArt IN (" & String.Join(",", ids) & ")", "Descrizione")
            For Each row As DataRow In list.Rows
                Console.WriteLine("ItemList: {0} {1} {2}", row("IDArt"), row("Codice"), row("Descrizione"))
            Next
        End Using
    End Sub

End Module
