Imports System.Data.SqlClient

' The tests share one database, and some change every article's state: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The settings of stubs/start-database.sh, and the data a test inserts itself.
Public Module TestDatabase

    Private Function Setting(ByVal Name As String, ByVal DefaultValue As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(Name)
        Return If(String.IsNullOrEmpty(value), DefaultValue, value)
    End Function

    Public Function Params() As TPCommonDB.MSSqlServer.DBParameters
        Dim p As New TPCommonDB.MSSqlServer.DBParameters()
        p.Server = "127.0.0.1," & Setting("ZV_TDS_PORT", "14330")
        p.Database = Setting("ZV_DB_NAME", "zenravia")
        p.User = Setting("ZV_DB_USER", "zenravia")
        p.Password = Setting("ZV_DB_PASSWORD", "zenravia")
        Return p
    End Function

    ''' <summary>Runs SQL through the stand-in and returns the first column of the first row.</summary>
    Public Function Sql(ByVal Text As String) As Object
        Using conn As SqlConnection = New TPCommonDB.MSSqlServer().OpenDBConn(Params())
            Using cmd As New SqlCommand(Text, conn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>A code no other test uses.</summary>
    Public Function NewCode(Optional ByVal Prefix As String = "T") As String
        Return Prefix & Guid.NewGuid().ToString("N").Substring(0, 12).ToUpperInvariant()
    End Function

End Module

' Articles and lookup rows the tests build on.
Public Module TestData

    ''' <summary>Inserts a row into a lookup table with a new code and returns its ID.</summary>
    Public Function Lookup(ByVal Table As String, ByVal IDColumn As String, Optional ByVal Extra As String = "", Optional ByVal ExtraValues As String = "") As Integer
        Dim code = NewCode("L")
        Sql(String.Format("INSERT INTO {0} (Codice, Descrizione{1}) VALUES ('{2}', 'Descr {2}'{3})", Table, Extra, code, ExtraValues))
        Return CInt(Sql(String.Format("SELECT {0} FROM {1} WHERE Codice = '{2}'", IDColumn, Table, code)))
    End Function

    ''' <summary>A complete new article, not yet saved.</summary>
    Public Function NewArticle(Optional ByVal Descrizione As String = "Articolo di prova") As Articoli.Articolo
        Dim a As New Articoli.Articolo
        a.SetDefault()
        a.Codice = NewCode("A")
        a.Descrizione = Descrizione
        a.DescrBreve = Descrizione
        a.IDUnitaMisuraConf = Lookup("UnitaMisura", "IDUnitaMisura", ", Sigla", ", 'PZ'")
        a.IDAliquotaIVA = Lookup("AliquotaIVA", "IDAliquotaIVA", ", Aliquota", ", 22")
        a.IDRepartoCassa = Lookup("RepartoCassa", "IDRepartoCassa")
        Return a
    End Function

    ''' <summary>Saves a new article with Articoli.AddItem and returns it as saved.</summary>
    Public Function AddArticle(Optional ByVal Descrizione As String = "Articolo di prova") As Articoli.Articolo
        Dim a = NewArticle(Descrizione)
        Using db As New Articoli(Params())
            db.AddItem(a)
        End Using
        Return a
    End Function

    Public Function ArticleState(ByVal IDArt As Integer) As Object
        Return Sql("SELECT CodStato FROM Articolo WHERE IDArt = " & IDArt)
    End Function

End Module

' Codes, prices and offers the tests build on.
Public Module TestData2

    ''' <summary>Codes and descriptions of a domain of Decodifica, as callers load their lookup tables.</summary>
    Public Function LookupTable(ByVal Dominio As String) As DataTable
        Return Table("SELECT Codice, Descrizione FROM Decodifica WHERE Dominio = '" & Dominio & "'", "Codice")
    End Function

    ''' <summary>The rows of a query, keyed on one column, as a caller loads a lookup table.</summary>
    Public Function Table(ByVal Text As String, ByVal Key As String) As DataTable
        Using conn As SqlConnection = New TPCommonDB.MSSqlServer().OpenDBConn(Params())
            Return New TPCommonDB.MSSqlServer().GetDataTable(Text, conn, Key)
        End Using
    End Function

    Public Function DefaultCluster() As Integer
        Return CInt(Sql("SELECT IDClusterPrezzi FROM ClusterPrezzi WHERE FLDefault = 1"))
    End Function

    ''' <summary>A till code of the article, saved with ArticoloCodiciCassa.AddItem.</summary>
    Public Function AddCodiceCassa(ByVal IDArt As Integer, Optional ByVal Codice As String = Nothing, Optional ByVal Tipo As ArticoloCodiciCassa.Tipo = ArticoloCodiciCassa.Tipo.ALFANUM) As ArticoloCodiciCassa.ArticoloCodiceCassa
        Dim c As New ArticoloCodiciCassa.ArticoloCodiceCassa
        c.SetDefault()
        c.IDArt = IDArt
        c.Codice = If(Codice, NewCode("C"))
        c.CodTipo = Tipo
        Using db As New ArticoloCodiciCassa(Params())
            db.AddItem(c)
        End Using
        Return c
    End Function

    ''' <summary>An offer header in the given state, in force today in the default cluster, with one line.</summary>
    Public Function AddOfferLine(ByVal CodStato As Integer, ByVal CodTipoEntitaAnag As Integer, ByVal IDEntitaAnag As Integer, Optional ByVal PrezzoVend As Decimal = 0) As Integer
        Dim code = NewCode("O")
        Sql(String.Format("INSERT INTO OffertaTestata (Codice, Descrizione, CodStato, IDClusterPrezzi, DataInizio, DataFine) VALUES ('{0}', 'Offerta {0}', {1}, {2}, CURDATE() - INTERVAL 1 DAY, CURDATE() + INTERVAL 1 DAY)", code, CodStato, DefaultCluster()))
        Dim offer = CInt(Sql(String.Format("SELECT IDOffertaTestata FROM OffertaTestata WHERE Codice = '{0}'", code)))
        Sql(String.Format(Globalization.CultureInfo.InvariantCulture, "INSERT INTO OffertaDettaglio (IDOffertaTestata, CodStato, CodTipoEntitaAnag, IDEntitaAnag, PrezzoVend) VALUES ({0}, 0, {1}, {2}, {3})", offer, CodTipoEntitaAnag, IDEntitaAnag, PrezzoVend))
        Return offer
    End Function

End Module
