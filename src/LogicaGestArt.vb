' Manages article prices per price cluster. It compares the five gross sale tiers, records sale
' and purchase price history, applies sale prices scheduled for today, and loads, recalculates,
' backs up and saves the data behind the price-management grids. It also reports whether articles
' or offers are waiting to be processed. Data comes from stored procedures and data-access objects
' into DataTables and DataSets, is edited in memory, and is written back one record at a time
' through AddItem and UpdItem. CheckVarPrzVend decides whether a sale-history row is written, and
' a changed base gross price can mark the article Variato, queue a shelf label and spread the
' record to the article's group through PropagaPrezziGruppoArticoli. Database access uses
' _DBParams, which only the parameterised constructor sets.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports TPCommon
Imports TPCommonDB

Public Class LogicaGestArt

    ''' <summary>
    ''' Connection parameters passed to every data-access object and to OpenDBConn in this class.
    ''' They are Nothing when the parameterless constructor was used.
    ''' </summary>
    Private _DBParams As MSSqlServer.DBParameters

#Region "Check Variazioni Prezzi Vendita"

    ''' <summary>
    ''' Returns True when some non-zero tier of PrezziNew differs from the same tier of PrezziOld. A
    ''' zero in PrezziNew means "no value" and is never compared. Example: new {10,0,5,0,0} against
    ''' old {12,3,5,0,0} stops at tier 0 with True, VarPrzBaseDec True and VarPrzBaseInc False. New
    ''' {10,0,0,0,0} against old {10,4,0,0,0} returns False, because tier 1 is zero in the new
    ''' array. When PrezziNew(0) is zero, the two ByRef flags keep the values the caller passed in.
    ''' </summary>
    Private Function CheckVarPrzVend(ByVal PrezziNew() As Decimal, ByVal PrezziOld() As Decimal, Optional ByRef VarPrzBaseDec As Boolean = False, Optional ByRef VarPrzBaseInc As Boolean = False) As Boolean
        Dim PrzNewOldDiff As Boolean = False

        ' PrezziOld needs at least as many elements as PrezziNew, or indexing it throws.
        For i As Integer = 0 To PrezziNew.GetUpperBound(0)
            If Not PrezziNew(i) = Decimal.Zero Then
                PrzNewOldDiff = PrezziNew(i) <> PrezziOld(i)
                ' Only tier 0, the base price, sets the direction flags: Dec when the old value is
                ' higher, Inc when it is lower, and both False when they are equal.
                If i.Equals(0) Then
                    VarPrzBaseDec = PrezziOld(i) > PrezziNew(i)
                    VarPrzBaseInc = PrezziOld(i) < PrezziNew(i)
                End If
                ' PrzNewOldDiff is overwritten on every non-zero tier, so the loop has to stop at
                ' the first difference or a later equal tier would reset the result to False.
                If PrzNewOldDiff Then
                    Exit For
                End If
            End If
        Next

        Return PrzNewOldDiff
    End Function

#End Region

#Region "Storico Prezzi Vendita"

    ''' <summary>
    ''' Writes one sale-history row holding all five gross tiers, stamped with the current time and
    ''' the given reason. PrezziNew must have at least five elements. The row goes to the database
    ''' first. When StoricoPrezziVend is supplied, the same record is also added to that in-memory
    ''' table, and Item2DataRow fills the row using the reason and cluster lookup tables.
    ''' </summary>
    Private Sub UpdStoricoPrzVend(ByVal IDClusterPrezzi As Integer, ByVal IDArt As Integer, ByVal Causale As ArticoloStoricoPrezziVend.Causale, ByVal PrezziNew() As Decimal,
                                  ByRef StoricoPrezziVend As DataTable, ByVal CausaliStoricoPrezziVend As DataTable, ByVal ClustersPuntiVendita As DataTable)

        Dim ArtStorPrzVend As New ArticoloStoricoPrezziVend.ArticoloStoricoPrezzoVend
        Dim ArtStorPrzVendDtb As DataRow

        ArtStorPrzVend.SetDefault()
        ArtStorPrzVend.IDClusterPrezzi = IDClusterPrezzi
        ArtStorPrzVend.IDArt = IDArt
        ArtStorPrzVend.Data = Now
        ArtStorPrzVend.CodCausale = Causale
        ArtStorPrzVend.PrezzoVendIvato = PrezziNew(0)
        ArtStorPrzVend.PrezzoVendIvato2 = PrezziNew(1)
        ArtStorPrzVend.PrezzoVendIvato3 = PrezziNew(2)
        ArtStorPrzVend.PrezzoVendIvato4 = PrezziNew(3)
        ArtStorPrzVend.PrezzoVendIvato5 = PrezziNew(4)

        ' The database write happens whether or not a table was passed; the callers in this class
        ' that pass Nothing rely only on this write.
        Using dbAnag As New ArticoloStoricoPrezziVend(_DBParams)
            dbAnag.AddItem(ArtStorPrzVend)
        End Using

        ' When Nothing is passed for the table, the two lookup tables are never read.
        If Not StoricoPrezziVend Is Nothing Then
            ArtStorPrzVendDtb = StoricoPrezziVend.NewRow()
            ArticoloStoricoPrezziVend.Item2DataRow(ArtStorPrzVend, ArtStorPrzVendDtb, CausaliStoricoPrezziVend, ClustersPuntiVendita)
            StoricoPrezziVend.Rows.Add(ArtStorPrzVendDtb)
        End If

    End Sub

    ''' <summary>
    ''' Compares one new grid row with its old row and writes sale history only when CheckVarPrzVend
    ''' finds a changed non-zero tier. PrezziOld must be a real row with the same five
    ''' PrezzoVendIvato columns; Nothing would fail on the first column read.
    ''' </summary>
    Private Sub UpdStoricoPrzVend(ByVal PrezziNew As DataRow, ByVal PrezziOld As DataRow, ByVal Causale As ArticoloStoricoPrezziVend.Causale,
                                  ByRef StoricoPrezziVend As DataTable, ByVal CausaliStoricoPrezziVend As DataTable, ByVal ClustersPuntiVendita As DataTable)
        Dim IDClusterPrezzi As Integer
        Dim IDArt As Integer
        Dim IDArtPrezziVendCluster As Long
        Dim PrezziVendNew() As Decimal
        Dim PrezziVendOld() As Decimal

        IDClusterPrezzi = PrezziNew("IDClusterPrezzi")
        IDArt = PrezziNew("IDArt")
        IDArtPrezziVendCluster = PrezziNew("IDArtPrezzoVendCluster")

        ' Tier order 1..5 must match the order used by the other overload and by CheckVarPrzVend,
        ' where index 0 is the base price.
        PrezziVendNew = New Decimal() {PrezziNew("PrezzoVendIvato"),
                                       PrezziNew("PrezzoVendIvato2"),
                                       PrezziNew("PrezzoVendIvato3"),
                                       PrezziNew("PrezzoVendIvato4"),
                                       PrezziNew("PrezzoVendIvato5")}
        PrezziVendOld = New Decimal() {PrezziOld("PrezzoVendIvato"),
                                       PrezziOld("PrezzoVendIvato2"),
                                       PrezziOld("PrezzoVendIvato3"),
                                       PrezziOld("PrezzoVendIvato4"),
                                       PrezziOld("PrezzoVendIvato5")}

        ' The direction flags are not needed here, so the optional ByRef arguments are left at
        ' their defaults.
        If CheckVarPrzVend(PrezziVendNew, PrezziVendOld) Then
            UpdStoricoPrzVend(IDClusterPrezzi, IDArt, Causale, PrezziVendNew, StoricoPrezziVend, CausaliStoricoPrezziVend, ClustersPuntiVendita)
        End If

    End Sub

    ''' <summary>
    ''' Walks every row of the edited cluster price table and pairs it with the row of the same key
    ''' in the snapshot taken before editing, then hands each pair to the row overload.
    ''' </summary>
    Public Sub UpdStoricoPrzVend(ByVal PrezziVendCluster As DataTable, ByVal PrezziVendClusterOld As DataTable, ByVal Causale As ArticoloStoricoPrezziVend.Causale,
                                 ByRef StoricoPrezziVend As DataTable, ByVal CausaliStoricoPrezziVend As DataTable, ByVal ClustersPuntiVendita As DataTable)

        Dim PrezzoVendClusterRowOld As DataRow

        For Each PrezzoVendClusterRowNew As DataRow In PrezziVendCluster.Rows
            ' Find needs PrezziVendClusterOld to have a primary key of exactly (IDClusterPrezzi,
            ' IDArt) in that order. It returns Nothing for a row added after the snapshot, which
            ' the row overload cannot accept.
            PrezzoVendClusterRowOld = PrezziVendClusterOld.Rows.Find(New Object() {PrezzoVendClusterRowNew("IDClusterPrezzi"), PrezzoVendClusterRowNew("IDArt")})
            UpdStoricoPrzVend(PrezzoVendClusterRowNew, PrezzoVendClusterRowOld, Causale, StoricoPrezziVend, CausaliStoricoPrezziVend, ClustersPuntiVendita)
        Next

    End Sub

#End Region

#Region "Storico Prezzi Acquisto"

    ''' <summary>
    ''' Builds and stores one purchase-history record from values already parsed by the caller.
    ''' Ventilazioni and PrezzoAcqNetto are taken as given; no price arithmetic happens here.
    ''' </summary>
    Private Sub UpdStoricoPrzAcq(ByVal IDClusterPrezzi As Integer, ByVal IDArt As Integer,
                                 ByVal IDFornitore As Integer, ByVal CodArtForn As String,
                                 ByVal Causale As ArticoloStoricoPrezziAcq.Causale, ByVal Data As DateTime,
                                 ByVal PrezzoAcq As Decimal, ByVal CostoAggVal As Decimal, ByVal CostoAggPerc As Decimal,
                                 ByVal ScontoVal As Decimal, ByVal ScontoPerc As String, ByVal ScontoMerce As String,
                                 ByVal Ventilazioni As Decimal, ByVal PrezzoAcqNetto As Decimal)
        Dim ArticoloStorPrzAcq As New ArticoloStoricoPrezziAcq.ArticoloStoricoPrezzoAcq

        ArticoloStorPrzAcq.SetDefault()
        ArticoloStorPrzAcq.IDClusterPrezzi = IDClusterPrezzi
        ArticoloStorPrzAcq.IDArt = IDArt

        ArticoloStorPrzAcq.Data = Data
        ArticoloStorPrzAcq.IDFornitore = IDFornitore
        ArticoloStorPrzAcq.CodArtForn = CodArtForn
        ArticoloStorPrzAcq.CodCausale = Causale

        ArticoloStorPrzAcq.PrezzoAcq = PrezzoAcq
        ArticoloStorPrzAcq.CostoAggVal = CostoAggVal
        ArticoloStorPrzAcq.CostoAggPerc = CostoAggPerc
        ArticoloStorPrzAcq.ScontoVal = ScontoVal
        ArticoloStorPrzAcq.ScontoPerc = ScontoPerc
        ArticoloStorPrzAcq.ScontoMerce = ScontoMerce
        ArticoloStorPrzAcq.Ventilazioni = Ventilazioni
        ArticoloStorPrzAcq.PrezzoAcqNetto = PrezzoAcqNetto

        ' Each call opens and disposes its own data-access object, so each history row is an
        ' independent write.
        Using dbTableStorPrzAcq As New ArticoloStoricoPrezziAcq(_DBParams)
            dbTableStorPrzAcq.AddItem(ArticoloStorPrzAcq)
        End Using

    End Sub

    ''' <summary>
    ''' Writes purchase history for each cluster row whose PrezzoAcq column changed since the
    ''' snapshot. The detailed price components come from the row's pipe-separated InfoPrezzoAcq
    ''' text, or default to zero and empty values when that text is blank.
    ''' </summary>
    Public Sub UpdStoricoPrzAcq(ByVal PrezziVendCluster As DataTable, ByVal PrezziVendClusterOld As DataTable,
                                ByVal Causale As ArticoloStoricoPrezziAcq.Causale, ByVal Data As DateTime)

        Dim PrezzoVendClusterRowOld As DataRow
        Dim IDClusterPrezzi As Integer
        Dim IDArt As Integer
        Dim IDFornitore As Integer
        Dim CodArtForn As String
        Dim InfoPrezzoAcq As String
        Dim PrezzoAcqNew As Decimal
        Dim PrezzoAcqOld As Decimal
        Dim PrezzoAcq As Decimal
        Dim CostoAggVal As Decimal
        Dim CostoAggPerc As Decimal
        Dim ScontoVal As Decimal
        Dim ScontoPerc As String
        Dim ScontoMerce As String
        Dim ArrInfoPrzAcq() As String


        For Each PrezzoVendClusterRowNew As DataRow In PrezziVendCluster.Rows

            IDClusterPrezzi = PrezzoVendClusterRowNew("IDClusterPrezzi")
            IDArt = PrezzoVendClusterRowNew("IDArt")
            ' Trim makes a whitespace-only value count as empty below. Null (DBNull) becomes an
            ' empty string through ToString.
            InfoPrezzoAcq = PrezzoVendClusterRowNew("InfoPrezzoAcq").ToString.Trim
            PrezzoAcqNew = PrezzoVendClusterRowNew("PrezzoAcq")
            ' Same (IDClusterPrezzi, IDArt) primary-key requirement on the snapshot table as the
            ' sale-history path.
            PrezzoVendClusterRowOld = PrezziVendClusterOld.Rows.Find(New Object() {PrezzoVendClusterRowNew("IDClusterPrezzi"), PrezzoVendClusterRowNew("IDArt")})


            ' Without detail text, the gross purchase price equals the column value, there is no
            ' supplier (-1) and there are no costs or discounts.
            If String.IsNullOrEmpty(InfoPrezzoAcq) Then
                PrezzoAcq = PrezzoAcqNew
                CostoAggVal = 0
                CostoAggPerc = 0
                ScontoVal = 0
                ScontoPerc = String.Empty
                ScontoMerce = String.Empty
                IDFornitore = -1
                CodArtForn = String.Empty
            Else
                ' Fields by position: 0 price, 1 extra cost value, 2 extra cost percent, 3
                ' discount value, 4 discount percent text, 5 goods discount text, 8 supplier ID, 9
                ' supplier article code. Fields 6 and 7 are not read here. The text needs at least
                ' ten fields or indexing throws.
                ArrInfoPrzAcq = InfoPrezzoAcq.Split("|")
                ' Invariant culture fixes "." as the decimal separator whatever the machine locale
                ' is. For example, "12.5" parses to 12.5.
                PrezzoAcq = Decimal.Parse(ArrInfoPrzAcq(0), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)
                CostoAggVal = Decimal.Parse(ArrInfoPrzAcq(1), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)
                CostoAggPerc = Decimal.Parse(ArrInfoPrzAcq(2), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)
                ScontoVal = Decimal.Parse(ArrInfoPrzAcq(3), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)
                ScontoPerc = ArrInfoPrzAcq(4)
                ScontoMerce = ArrInfoPrzAcq(5)

                ' An empty supplier field maps to -1, the same no-supplier value as the blank-info
                ' branch.
                If Not String.IsNullOrEmpty(ArrInfoPrzAcq(8)) Then
                    IDFornitore = Integer.Parse(ArrInfoPrzAcq(8))
                Else
                    IDFornitore = -1
                End If

                CodArtForn = ArrInfoPrzAcq(9)
            End If

            ' The snapshot row must exist here too; the comparison uses only the PrezzoAcq column,
            ' never the parsed detail price.
            PrezzoAcqOld = PrezzoVendClusterRowOld("PrezzoAcq")

            ' Ventilazioni is written as 0 and PrezzoAcqNetto as the column value. The parsed
            ' field 0 goes to PrezzoAcq, so the two can differ.
            If PrezzoAcqNew <> PrezzoAcqOld Then
                UpdStoricoPrzAcq(IDClusterPrezzi, IDArt, IDFornitore, CodArtForn, Causale, Data, PrezzoAcq, CostoAggVal, CostoAggPerc, ScontoVal, ScontoPerc, ScontoMerce, 0, PrezzoAcqNew)
            End If
        Next

    End Sub

#End Region

#Region " Applicazione Prezzi Vendita Futuri "

    ''' <summary>
    ''' Applies sale prices scheduled for today. It reads today's history rows with reason
    ''' FlussoCeDi, ordered by article then cluster. For each row it copies the non-zero scheduled
    ''' tiers into the article's cluster record and recomputes each net price. It then updates
    ''' article state or shelf labels depending on whether the cluster is the local one.
    ''' </summary>
    Public Sub CheckApplicazionePrezziVendFuturi(ByVal IDClusterPrezziLocale As Integer)

        Dim Art As New Articoli.Articolo
        Dim PrzVendClu As New ArtPrezziVendCluster.ArtPrezzoVendCluster
        Dim FilterStoricoPrezziVend As String
        Dim SortStoricoPrezziVend As String
        Dim DtbStoricoPrezziVend As DataTable
        Dim IDArt As Integer
        Dim IDClusterPrezzi As Integer

        Using dbAnag As New Articoli(_DBParams), dbEtichetteCodaStampa As New ArtEtichetteCodaStampa(_DBParams),
            dbPrezziVend As New ArtPrezziVendCluster(_DBParams), dbStoricoPrezziVend As New ArticoloStoricoPrezziVend(_DBParams)

            ' ToString("D") writes the enum as its number, and the date is compared as a yyyyMMdd
            ' string, so only rows stamped with today's date match.
            FilterStoricoPrezziVend = "Data" & " = '" &
                                      Now.Date.ToString("yyyyMMdd") & "' AND " &
                                      "CodCausale" & " = " & ArticoloStoricoPrezziVend.Causale.FlussoCeDi.ToString("D")

            SortStoricoPrezziVend = "IDArt" & "," & "IDClusterPrezzi"

            DtbStoricoPrezziVend = dbStoricoPrezziVend.ItemList(Nothing, FilterStoricoPrezziVend, SortStoricoPrezziVend)

            For Each StoricoPrezzoVendRow As DataRow In DtbStoricoPrezziVend.Rows

                IDArt = StoricoPrezzoVendRow("IDArt")
                IDClusterPrezzi = StoricoPrezzoVendRow("IDClusterPrezzi")

                Dim VarPrezziVendBaseAbbass As Boolean = False
                Dim VarPrezziVendBaseAument As Boolean = False

                ' The current stored cluster record is the baseline the schedule is compared
                ' against.
                PrzVendClu = dbPrezziVend.GetItem(IDArt, IDClusterPrezzi)

                Dim ArrPrzAttuali() As Decimal = {PrzVendClu.PrezzoVendIvato,
                                                  PrzVendClu.PrezzoVendIvato2,
                                                  PrzVendClu.PrezzoVendIvato3,
                                                  PrzVendClu.PrezzoVendIvato4,
                                                  PrzVendClu.PrezzoVendIvato5}

                Dim ArrPrzStorico() As Decimal = {StoricoPrezzoVendRow("PrezzoVendIvato"),
                                                  StoricoPrezzoVendRow("PrezzoVendIvato2"),
                                                  StoricoPrezzoVendRow("PrezzoVendIvato3"),
                                                  StoricoPrezzoVendRow("PrezzoVendIvato4"),
                                                  StoricoPrezzoVendRow("PrezzoVendIvato5")}

                ' The scheduled prices are passed as "new" and the current ones as "old". Zero
                ' scheduled tiers are therefore ignored, and Abbass means the current base is
                ' above the scheduled one. Example: current {10,8,…} and schedule {10,7,0,0,0}
                ' give True with both flags False, because only tier 2 moved.
                If CheckVarPrzVend(ArrPrzStorico, ArrPrzAttuali, VarPrezziVendBaseAbbass, VarPrezziVendBaseAument) Then

                    ' Aggiorna Articolo_PrezzoVendCluster
                    Art = dbAnag.GetItem(IDArt)

                    ' Each tier is copied only when non-zero, so a zero in the schedule keeps
                    ' the current price.
                    If Not ArrPrzStorico(0) = Decimal.Zero Then
                        PrzVendClu.PrezzoVendIvato = ArrPrzStorico(0)
                        ' The net price is derived from the new gross one using the article's VAT
                        ' rate at 2 decimals, which keeps each net/gross pair in step.
                        PrzVendClu.PrezzoVend = MenoIVA(ArrPrzStorico(0), Art.AliquotaIVA, 2)
                    End If

                    If Not ArrPrzStorico(1) = Decimal.Zero Then
                        PrzVendClu.PrezzoVendIvato2 = ArrPrzStorico(1)
                        PrzVendClu.PrezzoVend2 = MenoIVA(ArrPrzStorico(1), Art.AliquotaIVA, 2)
                    End If

                    If Not ArrPrzStorico(2) = Decimal.Zero Then
                        PrzVendClu.PrezzoVendIvato3 = ArrPrzStorico(2)
                        PrzVendClu.PrezzoVend3 = MenoIVA(ArrPrzStorico(2), Art.AliquotaIVA, 2)
                    End If

                    If Not ArrPrzStorico(3) = Decimal.Zero Then
                        PrzVendClu.PrezzoVendIvato4 = ArrPrzStorico(3)
                        PrzVendClu.PrezzoVend4 = MenoIVA(ArrPrzStorico(3), Art.AliquotaIVA, 2)
                    End If

                    If Not ArrPrzStorico(4) = Decimal.Zero Then
                        PrzVendClu.PrezzoVendIvato5 = ArrPrzStorico(4)
                        PrzVendClu.PrezzoVend5 = MenoIVA(ArrPrzStorico(4), Art.AliquotaIVA, 2)
                    End If

                    ' The whole record is saved, so tiers that were zero in the schedule keep
                    ' their current values.
                    dbPrezziVend.AddItem(PrzVendClu)

                    ' Aggiorna Articolo
                    If IDClusterPrezzi = IDClusterPrezziLocale Then

                        ' For the local cluster, only articles in state Nessuno are touched; any
                        ' other state is left as it is.
                        If Art.CodStato = Articoli.CodStato.Nessuno Then

                            ' A changed base price queues a shelf label carrying the down/up
                            ' flags, and the article state is not changed on this path.
                            If VarPrezziVendBaseAbbass OrElse VarPrezziVendBaseAument Then
                                dbEtichetteCodaStampa.SetFlagEtichettaScaffale(Art.ID, 0, False, False, False, False, VarPrezziVendBaseAbbass, VarPrezziVendBaseAument, False, Nothing, False)
                            Else
                                ' Only an alternative tier changed, so no label is queued and the
                                ' article is marked Variato instead.
                                Art.CodStato = Articoli.CodStato.Variato
                                dbAnag.UpdItem(Art)
                            End If

                        End If

                    Else

                        ' For clusters other than the local one, no label is queued, whatever tier
                        ' changed.
                        If Art.CodStato = Articoli.CodStato.Nessuno Then
                            Art.CodStato = Articoli.CodStato.Variato
                            dbAnag.UpdItem(Art)
                        End If

                    End If

                End If
            Next

        End Using

    End Sub

#End Region

#Region " Popolamento Grid Gestione Listino Vend "

    Public Sub CopiaPrezziVenditaGruppoArticoli(ByVal IDArt As Integer, ByVal IDArtGruppo As Integer, ByRef PrezziVendCluster As DataSet)

        ' The DataSet form does its work on Tables(0) only, through the DataTable overload.
        CopiaPrezziVenditaGruppoArticoli(IDArt, IDArtGruppo, PrezziVendCluster.Tables(0))
        For Each GrdPrzVendArtRowMain As DataRow In PrezziVendCluster.Tables(0).Rows
            For i As Integer = 1 To PrezziVendCluster.Tables.Count - 1
                PrezziVendCluster.Tables(i).Rows.Find(New Object() {GrdPrzVendArtRowMain("IDClusterPrezzi"), IDArt})
            Next
        Next

    End Sub

    ''' <summary>
    ''' Copies the sale prices of a group article (IDArtGruppo) into the grid rows of IDArt, cluster
    ''' by cluster. Markup and margin for each tier are recomputed against IDArt's own purchase
    ''' price, so identical sale prices can show different percentages.
    ''' </summary>
    Public Sub CopiaPrezziVenditaGruppoArticoli(ByVal IDArt As Integer, ByVal IDArtGruppo As Integer, ByRef PrezziVendCluster As DataTable)

        Using DbAnag As New ArtPrezziVendCluster(_DBParams)

            ' All cluster price records of the group article; each one yields one grid update.
            Dim filterPrzVend As String = "IDArt" & " = " & IDArtGruppo
            Dim dtbPrzVend As DataTable = DbAnag.ItemList(Nothing, filterPrzVend, Nothing)
            Dim PrzAcq As Decimal
            Dim PrzVend As Decimal

            For Each PrzVendRow As DataRow In dtbPrzVend.Rows

                ' The grid must already hold a row keyed (IDClusterPrezzi, IDArt) for every
                ' cluster of the group article. A missing row gives Nothing and the next read
                ' fails.
                Dim GrdPrzVendArtRowMain As DataRow = PrezziVendCluster.Rows.Find(New Object() {PrzVendRow("IDClusterPrezzi"), IDArt})

                ' The purchase price is read from the target row and never overwritten, so it
                ' stays IDArt's own.
                PrzAcq = GrdPrzVendArtRowMain("PrezzoAcq")

                PrzVend = PrzVendRow("PrezzoVend")
                ' Margin and markup are computed from the net price PrezzoVend, not the gross one;
                ' the same pattern repeats for tiers 2 to 5.
                GrdPrzVendArtRowMain("PercMargine") = CalcolaMargine(PrzVend, PrzAcq)
                GrdPrzVendArtRowMain("PercRicarico") = CalcolaRicarico(PrzVend, PrzAcq)
                GrdPrzVendArtRowMain("PrezzoVend") = PrzVendRow("PrezzoVend")
                GrdPrzVendArtRowMain("PrezzoVendIvato") = PrzVendRow("PrezzoVendIvato")

                PrzVend = PrzVendRow("PrezzoVend2")
                GrdPrzVendArtRowMain("PercMargine2") = CalcolaMargine(PrzVend, PrzAcq)
                GrdPrzVendArtRowMain("PercRicarico2") = CalcolaRicarico(PrzVend, PrzAcq)
                GrdPrzVendArtRowMain("PrezzoVend2") = PrzVendRow("PrezzoVend2")
                GrdPrzVendArtRowMain("PrezzoVendIvato2") = PrzVendRow("PrezzoVendIvato2")

                PrzVend = PrzVendRow("PrezzoVend3")
                GrdPrzVendArtRowMain("PercMargine3") = CalcolaMargine(PrzVend, PrzAcq)
                GrdPrzVendArtRowMain("PercRicarico3") = CalcolaRicarico(PrzVend, PrzAcq)
                GrdPrzVendArtRowMain("PrezzoVend3") = PrzVendRow("PrezzoVend3")
                GrdPrzVendArtRowMain("PrezzoVendIvato3") = PrzVendRow("PrezzoVendIvato3")

                PrzVend = PrzVendRow("PrezzoVend4")
                GrdPrzVendArtRowMain("PercMargine4") = CalcolaMargine(PrzVend, PrzAcq)
                GrdPrzVendArtRowMain("PercRicarico4") = CalcolaRicarico(PrzVend, PrzAcq)
                GrdPrzVendArtRowMain("PrezzoVend4") = PrzVendRow("PrezzoVend4")
                GrdPrzVendArtRowMain("PrezzoVendIvato4") = PrzVendRow("PrezzoVendIvato4")

                PrzVend = PrzVendRow("PrezzoVend5")
                GrdPrzVendArtRowMain("PercMargine5") = CalcolaMargine(PrzVend, PrzAcq)
                GrdPrzVendArtRowMain("PercRicarico5") = CalcolaRicarico(PrzVend, PrzAcq)
                GrdPrzVendArtRowMain("PrezzoVend5") = PrzVendRow("PrezzoVend5")
                GrdPrzVendArtRowMain("PrezzoVendIvato5") = PrzVendRow("PrezzoVendIvato5")

            Next

        End Using

    End Sub

#End Region

#Region "Gestione Prezzi Vendita - Gruppi"

    ''' <summary>
    ''' Writes the given cluster price record onto every other article of the same group, in the
    ''' same cluster. For each member whose state is Nessuno and whose base gross price changes, it
    ''' marks the member Variato and queues a shelf label with the direction of the change.
    ''' </summary>
    Private Sub PropagaPrezziGruppoArticoli(ByVal IDArt As Integer,
                                            ByVal IDGruppoArt As Integer,
                                            ByVal Articolo_PrezzoVendCluster As ArtPrezziVendCluster.ArtPrezzoVendCluster)

        Using dbAnag As New Articoli(_DBParams), dbPrezziVend As New ArtPrezziVendCluster(_DBParams), dbEtichetteCodaStampa As New ArtEtichetteCodaStampa(_DBParams)
            Dim filter As String = "IDGruppoArt" & " = " & IDGruppoArt

            ' IDArt -1 means no article to exclude, so every member of the group is rewritten.
            If Not IDArt = -1 Then
                filter &= " AND " & "IDArt" & " <> " & IDArt
            End If

            Dim Articoli_Prz_grp() As Integer = dbAnag.GetItemIDs(filter, Nothing)

            For Each Articolo_Prz_grp_ID As Integer In Articoli_Prz_grp

                ' The member's current record supplies its record ID and its old base gross price
                ' for the comparison below.
                Dim Articolo_PrezzoVendCluster_grp As ArtPrezziVendCluster.ArtPrezzoVendCluster = dbPrezziVend.GetItem(Articolo_Prz_grp_ID, Articolo_PrezzoVendCluster.IDClusterPrezzi)

                ' Overwriting ID and IDArt on the passed record redirects the save to the member's
                ' row. Every other field, including all five tiers and the purchase price, is
                ' written as it came in.
                Articolo_PrezzoVendCluster.ID = Articolo_PrezzoVendCluster_grp.ID
                Articolo_PrezzoVendCluster.IDArt = Articolo_Prz_grp_ID

                dbPrezziVend.AddItem(Articolo_PrezzoVendCluster)

                Dim Articolo_grp As Articoli.Articolo = dbAnag.GetItem(Articolo_PrezzoVendCluster.IDArt)

                ' Only the base gross tier decides the state change; a change limited to tiers 2
                ' to 5 updates prices without marking the member.
                If Articolo_grp.CodStato = Articoli.CodStato.Nessuno AndAlso
                    Not Articolo_PrezzoVendCluster.PrezzoVendIvato = Articolo_PrezzoVendCluster_grp.PrezzoVendIvato Then

                    Articolo_grp.CodStato = Articoli.CodStato.Variato
                    dbAnag.UpdItem(Articolo_grp)

                    ' Down flag when the member's old price was higher, up flag when lower. For
                    ' example, old 2.49 and new 2.29 give down True and up False. Unlike the save
                    ' paths, this branch does not check for the local cluster.
                    dbEtichetteCodaStampa.SetFlagEtichettaScaffale(Articolo_grp.ID, 0, False, False, False, False, (Articolo_PrezzoVendCluster_grp.PrezzoVendIvato > Articolo_PrezzoVendCluster.PrezzoVendIvato), Articolo_PrezzoVendCluster_grp.PrezzoVendIvato < Articolo_PrezzoVendCluster.PrezzoVendIvato, False, Nothing, False)

                End If

            Next

        End Using

    End Sub

#End Region

#Region " Gestione Politica Prezzi Vendita Articoli "

    ''' <summary>
    ''' Returns the fixed backup file path inside a Tmp folder under the application directory,
    ''' creating the folder on first use. The same path is returned on every call.
    ''' </summary>
    Public Function GetPrzVendArtBakFullFileName() As String

        Dim BakFullFileName As String

        BakFullFileName = IO.Path.Combine(My.Application.Info.DirectoryPath, "Tmp")

        If Not IO.Directory.Exists(BakFullFileName) Then
            IO.Directory.CreateDirectory(BakFullFileName)
        End If

        BakFullFileName = IO.Path.Combine(BakFullFileName, "GestPoliticaPrzVendBak.xml")

        Return BakFullFileName

    End Function

    ''' <summary>
    ''' Reads the fixed backup file into a DataSet. Returns Nothing when the file does not exist or
    ''' cannot be read as XML.
    ''' </summary>
    Public Function GetPrzVendArtFromBackup() As DataSet

        Dim InfoGestPrzVendArtBak As DataSet = Nothing
        Dim BakFullFileName As String

        BakFullFileName = GetPrzVendArtBakFullFileName()

        If IO.File.Exists(BakFullFileName) Then
            ' Any read error is swallowed and reported only as a Nothing result, so the caller
            ' just sees "no backup".
            Try
                InfoGestPrzVendArtBak = New DataSet
                InfoGestPrzVendArtBak.ReadXml(BakFullFileName)
            Catch ex As Exception
                InfoGestPrzVendArtBak = Nothing
            End Try
        End If

        Return InfoGestPrzVendArtBak

    End Function

    ''' <summary>
    ''' Copies user-edited sale values (net price, markup, margin, new gross) from a backup DataSet
    ''' into the live one. Rows missing from the live data are skipped. A Nothing backup leaves the
    ''' live data unchanged.
    ''' </summary>
    Public Sub RestoreInfoGestPrzVendArt(ByRef InfoGestPrzVendArt As DataSet, ByVal InfoGestPrzVendArtBak As DataSet)

        Dim PrzVendArtRow As DataRow
        Dim PrzVendArtAlternativePricesRow As DataRow

        If Not InfoGestPrzVendArtBak Is Nothing Then

            For Each PrzVendArtBakRow As DataRow In InfoGestPrzVendArtBak.Tables("Principale").Rows

                ' The live "Principale" table needs a primary key of (IDArt, CodTipo,
                ' IDArtCodCassa) in this order, or Find throws.
                PrzVendArtRow = InfoGestPrzVendArt.Tables("Principale").Rows.Find(New Object() {PrzVendArtBakRow("IDArt"), PrzVendArtBakRow("CodTipo"), PrzVendArtBakRow("IDArtCodCassa")})

                If Not PrzVendArtRow Is Nothing Then
                    PrzVendArtRow("PrezzoVend") = PrzVendArtBakRow("PrezzoVend")
                    PrzVendArtRow("PercRicarico") = PrzVendArtBakRow("PercRicarico")
                    PrzVendArtRow("PercMargine") = PrzVendArtBakRow("PercMargine")
                    PrzVendArtRow("PrezzoVendIvatoNew") = PrzVendArtBakRow("PrezzoVendIvatoNew")

                    ' The backup DataSet must contain the "Info-AlternativePrices" relation; its
                    ' child rows are matched in the live "AlternativePrices" table by (CodPrezzo,
                    ' IDArt, IDArtCodCassa).
                    For Each PrzVendArtBakAlternativePricesRow As DataRow In PrzVendArtBakRow.GetChildRows("Info-AlternativePrices")

                        PrzVendArtAlternativePricesRow = InfoGestPrzVendArt.Tables("AlternativePrices").Rows.Find(New Object() {PrzVendArtBakAlternativePricesRow("CodPrezzo"),
                                                                                                                                PrzVendArtBakAlternativePricesRow("IDArt"),
                                                                                                                                PrzVendArtBakAlternativePricesRow("IDArtCodCassa")})
                        If Not PrzVendArtAlternativePricesRow Is Nothing Then
                            PrzVendArtAlternativePricesRow("PrezzoVend") = PrzVendArtBakAlternativePricesRow("PrezzoVend")
                            PrzVendArtAlternativePricesRow("PercRicarico") = PrzVendArtBakAlternativePricesRow("PercRicarico")
                            PrzVendArtAlternativePricesRow("PercMargine") = PrzVendArtBakAlternativePricesRow("PercMargine")
                            PrzVendArtAlternativePricesRow("PrezzoVendIvatoNew") = PrzVendArtBakAlternativePricesRow("PrezzoVendIvatoNew")
                        End If
                    Next

                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Loads the supplier list purchase prices for a cluster, supplier and date through a stored
    ''' procedure. The result is keyed by IDArt so that it can be used in place of the table from
    ''' GetPrzAcqGestPrzVendArt.
    ''' </summary>
    Private Function GetPrzListinoGestPrzVendArt(ByVal IDClusterPrezzi As Integer, ByVal IDFornitore As Integer, ByVal Data As DateTime) As DataTable

        Dim SPParam As New MSSqlServer.StoredProcedureProperty("uspGetPrzListinoGestPolitaPrzVendArt")
        Dim DtrPrezziVend As SqlDataReader
        Dim DtbPrezziVend As New DataTable
        Dim SQLServer As MSSqlServer

        ' Names and values are matched by position, so the two arrays must stay in the same order.
        SPParam.ParametersName = New String() {"@IDClusterPrezzi", "@IDFornitore", "@Data"}
        SPParam.ParametersValue = New Object() {IDClusterPrezzi, IDFornitore, Data}

        SQLServer = New MSSqlServer

        Using SQLConn As SqlConnection = SQLServer.OpenDBConn(_DBParams)
            DtrPrezziVend = SQLServer.ExecStoredProcedure(SPParam, SQLConn)
            DtbPrezziVend.Load(DtrPrezziVend)
            ' Setting the key requires IDArt to be unique in the procedure's result; duplicate IDs
            ' make this assignment throw.
            DtbPrezziVend.PrimaryKey = New DataColumn() {DtbPrezziVend.Columns("IDArt")}
        End Using

        Return DtbPrezziVend

    End Function

    ''' <summary>
    ''' Loads the current purchase prices for a cluster through a stored procedure. The table has
    ''' the same IDArt key as the list-price variant.
    ''' </summary>
    Private Function GetPrzAcqGestPrzVendArt(ByVal IDClusterPrezzi As Integer) As DataTable

        Dim SPParam As New MSSqlServer.StoredProcedureProperty("uspGetPrzAcqGestPolitaPrzVendArt")
        Dim DtrPrezziVend As SqlDataReader
        Dim DtbPrezziVend As New DataTable
        Dim SQLServer As MSSqlServer

        SPParam.ParametersName = New String() {"@IDClusterPrezzi"}
        SPParam.ParametersValue = New Object() {IDClusterPrezzi}

        SQLServer = New MSSqlServer

        Using SQLConn As SqlConnection = SQLServer.OpenDBConn(_DBParams)
            DtrPrezziVend = SQLServer.ExecStoredProcedure(SPParam, SQLConn)
            DtbPrezziVend.Load(DtrPrezziVend)
            DtbPrezziVend.PrimaryKey = New DataColumn() {DtbPrezziVend.Columns("IDArt")}
        End Using

        Return DtbPrezziVend

    End Function

    ''' <summary>
    ''' Builds the pricing-policy dataset. It takes purchase prices from the current costs
    ''' (CodTipoPrezzoAcq 1) or from the supplier list (2), loads the article price info for those
    ''' articles, drops rows with nothing new to show, and fills in supplier data and new purchase
    ''' prices. It then either recomputes sale prices from the existing markup or keeps the prices
    ''' and recomputes markup and margin.
    ''' </summary>
    Public Function GetInfoGestPrzVendArt(ByVal IDClusterPrezzi As Integer, ByVal IDFornitore As Integer, ByVal Data As DateTime,
                                          ByVal RicalcolaPrezziVendArt As Boolean, ByVal ManageAlternativePrices As Boolean,
                                          ByVal CodTipoPrezzoAcq As Short) As DataSet

        Dim DtbPrezziVend As DataTable
        Dim IDArts As String()
        Dim Key As String
        Dim InfoGestPrzVendArt As DataSet
        Dim FilterKey As String
        Dim GestPrzVendArtRows() As DataRow
        Dim DataUltimoAcqAssoluta As Date
        Dim NumPezzi As Integer
        Dim PrezzoAcq As Decimal
        Dim PrezzoAcqOld As Decimal
        Dim PrezzoVend As Decimal
        Dim PercRicarico As Decimal
        Dim AliquotaIVA As Decimal
        Dim GestPrzVendArtRow As DataRow

        ' Any code other than 1 or 2 stops the method with an exception before anything is read.
        Select Case CodTipoPrezzoAcq
            Case 1
                DtbPrezziVend = GetPrzAcqGestPrzVendArt(IDClusterPrezzi)
            Case 2
                DtbPrezziVend = GetPrzListinoGestPrzVendArt(IDClusterPrezzi, IDFornitore, Data)
            Case Else
                Throw New Exception("Valore parametro CodTipoPrezzoAcq non valido")
        End Select

        ' Create the array containing the articles to get the info
        ReDim IDArts(-1)
        ' IDArts starts as an empty array (upper bound -1), so the first append resizes it to one
        ' element. Each append searches the whole array, which keeps the IDs unique.
        For Each PrezzoVendRow As DataRow In DtbPrezziVend.Rows
            Key = PrezzoVendRow("IDArt").ToString
            ' The double negative reads "if the key is not already present".
            If Not Array.IndexOf(IDArts, Key) <> -1 Then
                ReDim Preserve IDArts(IDArts.GetUpperBound(0) + 1)
                IDArts(IDArts.GetUpperBound(0)) = Key
            End If
        Next

        ' Populate the datatable
        Using dbPrezziVend As New ArtPrezziVendCluster(_DBParams)
            ' The returned DataSet must contain the "Principale" table and, when alternative
            ' prices are managed, the "Info-AlternativePrices" relation used below.
            InfoGestPrzVendArt = dbPrezziVend.GetInfoGestionePrzVendArtDoc(IDClusterPrezzi, IDArts, ManageAlternativePrices)
        End Using

        ' Populate the datacolumns for insert and update the info
        For Each PrezzoVendRow As DataRow In DtbPrezziVend.Rows

            FilterKey = "IDArt" & " = " & PrezzoVendRow("IDArt").ToString

            ' Select can return several rows per article, for example the article row and its
            ' till-code rows, and each one is processed.
            GestPrzVendArtRows = InfoGestPrzVendArt.Tables("Principale").Select(FilterKey)

            For Each GestPrzVendArtRow In GestPrzVendArtRows

                DataUltimoAcqAssoluta = GestPrzVendArtRow("DataUltimoAcqAssoluta")
                NumPezzi = GestPrzVendArtRow("NumPezzi")
                PrezzoAcq = PrezzoVendRow("PrezzoAcq")
                ' The supplied price is per piece and is scaled to the pack size, rounded to 3
                ' decimals. For example, 0.12345 × 4 = 0.4938 becomes 0.494.
                If NumPezzi > 1 Then
                    PrezzoAcq = Math.Round(PrezzoAcq * NumPezzi, 3, MidpointRounding.AwayFromZero)
                End If
                PrezzoAcqOld = GestPrzVendArtRow("PrezzoAcq")
                PrezzoVend = GestPrzVendArtRow("PrezzoVend")

                ' A row is shown when its sale price is still zero or when the purchase price
                ' moved. Removal works while looping because Select returned a separate array.
                If Not PrezzoVend = Decimal.Zero AndAlso (PrezzoAcq = PrezzoAcqOld) Then
                    ' Per gli articoli aventi listino vendita non calcolato e lo stesso prezzo di acquisto rispetto all'ultimo acquisto la riga non viene visualizzata.
                    InfoGestPrzVendArt.Tables("Principale").Rows.Remove(GestPrzVendArtRow)
                Else

                    GestPrzVendArtRow("AliquotaIVA") = PrezzoVendRow("AliquotaIVA")
                    GestPrzVendArtRow("CodForn") = PrezzoVendRow("CodForn")
                    GestPrzVendArtRow("DescrForn") = PrezzoVendRow("DescrForn")
                    GestPrzVendArtRow("CodArtForn") = PrezzoVendRow("CodArtForn")
                    GestPrzVendArtRow("DescrArt") = PrezzoVendRow("Descrizione")
                    GestPrzVendArtRow("NewPrezzoAcq") = PrezzoAcq
                    ' With no previous purchase price the change is shown as 100. Otherwise it is
                    ' a percentage at 2 decimals: old 2.00 and new 2.15 give 7.50.
                    If PrezzoAcqOld = Decimal.Zero Then
                        GestPrzVendArtRow("PercDeltaPrezzoAcq") = 100D
                    Else
                        GestPrzVendArtRow("PercDeltaPrezzoAcq") = Math.Round(((PrezzoAcq - PrezzoAcqOld) / PrezzoAcqOld) * 100, 2, MidpointRounding.AwayFromZero)
                    End If

                    If RicalcolaPrezziVendArt Then

                        PercRicarico = GestPrzVendArtRow("PercRicarico")
                        AliquotaIVA = PrezzoVendRow("AliquotaIVA")
                        ' The markup is kept and the price recomputed: the new net price is the
                        ' purchase price plus that percentage, and the gross price is derived from
                        ' it at 2 decimals.
                        PrezzoVend = PiuPercentuale(PrezzoAcq, PercRicarico)
                        GestPrzVendArtRow("PrezzoVend") = PrezzoVend
                        GestPrzVendArtRow("PercMargine") = CalcolaMargine(PrezzoVend, PrezzoAcq)
                        GestPrzVendArtRow("PrezzoVendIvatoNew") = PiuIVA(PrezzoVend, AliquotaIVA, 2)

                        If ManageAlternativePrices Then
                            ' Alternative tiers follow the same recalculation, each with its own
                            ' stored markup, against the same new purchase price and VAT rate.
                            For Each GestPrzVendArtAlternativePrice As DataRow In GestPrzVendArtRow.GetChildRows("Info-AlternativePrices")
                                GestPrzVendArtAlternativePrice("AliquotaIVA") = AliquotaIVA
                                GestPrzVendArtAlternativePrice("NewPrezzoAcq") = PrezzoAcq
                                PercRicarico = GestPrzVendArtAlternativePrice("PercRicarico")
                                PrezzoVend = PiuPercentuale(PrezzoAcq, PercRicarico)
                                GestPrzVendArtAlternativePrice("PrezzoVend") = PrezzoVend
                                GestPrzVendArtAlternativePrice("PercMargine") = CalcolaMargine(PrezzoVend, PrezzoAcq)
                                GestPrzVendArtAlternativePrice("PrezzoVendIvatoNew") = PiuIVA(PrezzoVend, AliquotaIVA, 2)
                            Next
                            ' Commits the alternative-price changes made so far, so that only
                            ' later edits show as modified.
                            InfoGestPrzVendArt.Tables("AlternativePrices").AcceptChanges()
                        End If

                    Else

                        ' Here the sale price is kept and only markup and margin move with the new
                        ' purchase price; the new gross price is the current one.
                        PrezzoVend = GestPrzVendArtRow("PrezzoVend")
                        GestPrzVendArtRow("PercRicarico") = CalcolaRicarico(PrezzoVend, PrezzoAcq)
                        GestPrzVendArtRow("PercMargine") = CalcolaMargine(PrezzoVend, PrezzoAcq)
                        GestPrzVendArtRow("PrezzoVendIvatoNew") = CDec(GestPrzVendArtRow("PrezzoVendIvato"))

                        If ManageAlternativePrices Then
                            For Each GestPrzVendArtAlternativePrice As DataRow In GestPrzVendArtRow.GetChildRows("Info-AlternativePrices")
                                PrezzoVend = GestPrzVendArtAlternativePrice("PrezzoVend")
                                GestPrzVendArtAlternativePrice("PercRicarico") = CalcolaRicarico(PrezzoVend, PrezzoAcq)
                                GestPrzVendArtAlternativePrice("PercMargine") = CalcolaMargine(PrezzoVend, PrezzoAcq)
                                GestPrzVendArtAlternativePrice("PrezzoVendIvatoNew") = CDec(GestPrzVendArtAlternativePrice("PrezzoVendIvato"))
                            Next
                        End If

                    End If
                End If
            Next
        Next

        ' Commits every computed value, so RowState afterwards reflects only edits made after
        ' loading.
        InfoGestPrzVendArt.Tables("Principale").AcceptChanges()

        Return InfoGestPrzVendArt

    End Function

    ''' <summary>
    ''' Saves every "Principale" row. CodTipo 1 rows update the article's cluster price record,
    ''' purchase history, article state, shelf label and group. CodTipo 2 rows update a till-code
    ''' price. Other CodTipo values are ignored. With SalvaSoloPrezzoAcq only the purchase price, its
    ''' history and the group are written for CodTipo 1, and CodTipo 2 rows are skipped.
    ''' </summary>
    Public Sub SalvaPrezziVendArt(ByVal Data As DateTime, ByVal InfoGestPrzVendArt As DataSet, ByVal IDPVLocale As Integer, ByVal IDClusterPrezziLocale As Integer,
                                  Optional ByVal SalvaSoloPrezzoAcq As Boolean = False, Optional ByVal PropagaPrezziVenditaTraCluster As Boolean = False)

        Dim IDArt As Integer
        Dim IDClusterPrezzi As Integer
        Dim Art As Articoli.Articolo
        Dim ArtPrzVendClu As ArtPrezziVendCluster.ArtPrezzoVendCluster
        Dim ArtPrzVendCluOld As ArtPrezziVendCluster.ArtPrezzoVendCluster
        Dim ArtPrzVendCluAltro As ArtPrezziVendCluster.ArtPrezzoVendCluster
        Dim InfoPrzAcq As String
        Dim PrzAcqNew As Decimal
        Dim PrzCostoAggVal As Decimal
        Dim PrzCostoAggPerc As Decimal
        Dim PrzScontoVal As Decimal
        Dim PrzScontoPerc As String
        Dim PrzScontoMerce As String
        Dim ArrInfoPrzAcq() As String
        Dim CodForn As String
        Dim IDForn As Integer
        Dim PrzPonder As Decimal
        Dim PrzVendNew() As Decimal
        Dim PrzVendOld() As Decimal
        Dim IDClusters As Collection(Of Integer)

        ' Articoli Prezzi Vendita degli altri punti vendita solo se non è attivo il flag "PropagaPrezziVenditaTraCluster"
        Using dbClusterPrezzi As New ClusterPrezzi(_DBParams)
            ' With propagation every cluster is listed. Without it the local cluster is left out,
            ' because that list is used only to fill other clusters that have no sale price yet.
            If PropagaPrezziVenditaTraCluster Then
                IDClusters = dbClusterPrezzi.GetItemIDs(Nothing, Nothing)
            Else
                IDClusters = dbClusterPrezzi.GetItemIDs("IDClusterPrezzi" & " <> " & IDClusterPrezziLocale, Nothing)
            End If
        End Using

        Using dbAnag As New Articoli(_DBParams), dbArtCodiciCassa As New ArticoloCodiciCassa(_DBParams),
            dbPrezziVend As New ArtPrezziVendCluster(_DBParams), dbEtichetteCodaStampa As New ArtEtichetteCodaStampa(_DBParams)


            Art = New Articoli.Articolo
            ArtPrzVendClu = New ArtPrezziVendCluster.ArtPrezzoVendCluster
            ArtPrzVendCluOld = New ArtPrezziVendCluster.ArtPrezzoVendCluster
            ArtPrzVendCluAltro = New ArtPrezziVendCluster.ArtPrezzoVendCluster

            ' Articoli Prezzi Vendita
            For i As Integer = 0 To InfoGestPrzVendArt.Tables("Principale").Rows.Count - 1

                ' Rows are addressed by index, and the same row is reopened in the CodTipo 2
                ' branch.
                With InfoGestPrzVendArt.Tables("Principale").Rows(i)

                    IDArt = .Item("IDArt")
                    IDClusterPrezzi = .Item("IDClusterPrezzi")

                    ' Prezzo Acquisto
                    Select Case CInt(.Item("CodTipo"))
                        Case 1
                            ' The stored cluster record is loaded fresh for each row, and the
                            ' comparisons below use ArtPrzVendCluOld as the values before this
                            ' save.
                            ArtPrzVendClu = dbPrezziVend.GetItem(IDArt, IDClusterPrezzi)

                            ' Copia Proprietà Prezzo
                            ArtPrzVendCluOld = ArtPrzVendClu

                            ' The purchase price is written in both modes, including
                            ' SalvaSoloPrezzoAcq.
                            ArtPrzVendClu.PrezzoAcq = .Item("NewPrezzoAcq")

                            If Not SalvaSoloPrezzoAcq Then
                                ' Info ricarico
                                ArtPrzVendClu.PrezzoVend = .Item("PrezzoVend")
                                ArtPrzVendClu.PrezzoVendIvato = .Item("PrezzoVendIvatoNew")

                                ' Prezzi Vendita Alternativi
                                For Each GestPrzVendArtAlternativePrice As DataRow In .GetChildRows("Info-AlternativePrices")
                                    ' CodPrezzo 2 to 5 selects the alternative tier to overwrite;
                                    ' any other code is ignored.
                                    Select Case CInt(GestPrzVendArtAlternativePrice.Item("CodPrezzo"))
                                        Case 2
                                            ArtPrzVendClu.PrezzoVend2 = GestPrzVendArtAlternativePrice("PrezzoVend")
                                            ArtPrzVendClu.PrezzoVendIvato2 = GestPrzVendArtAlternativePrice("PrezzoVendIvatoNew")
                                        Case 3
                                            ArtPrzVendClu.PrezzoVend3 = GestPrzVendArtAlternativePrice("PrezzoVend")
                                            ArtPrzVendClu.PrezzoVendIvato3 = GestPrzVendArtAlternativePrice("PrezzoVendIvatoNew")
                                        Case 4
                                            ArtPrzVendClu.PrezzoVend4 = GestPrzVendArtAlternativePrice("PrezzoVend")
                                            ArtPrzVendClu.PrezzoVendIvato4 = GestPrzVendArtAlternativePrice("PrezzoVendIvatoNew")
                                        Case 5
                                            ArtPrzVendClu.PrezzoVend5 = GestPrzVendArtAlternativePrice("PrezzoVend")
                                            ArtPrzVendClu.PrezzoVendIvato5 = GestPrzVendArtAlternativePrice("PrezzoVendIvatoNew")
                                    End Select
                                Next

                                ' With propagation only the base net and gross prices are copied
                                ' to the other clusters; their tiers 2 to 5 are left as they are.
                                If PropagaPrezziVenditaTraCluster Then

                                    ' Aggiorna tutti gli altri prezzi vendita cluster
                                    For j As Integer = 0 To IDClusters.Count - 1
                                        ' The row's own cluster is skipped, since its record is
                                        ' saved separately just below.
                                        If Not IDClusters(j) = IDClusterPrezzi Then
                                            ArtPrzVendCluAltro = dbPrezziVend.GetItem(IDArt, IDClusters(j))
                                            ' Info ricarico
                                            ArtPrzVendCluAltro.PrezzoVend = ArtPrzVendClu.PrezzoVend
                                            ArtPrzVendCluAltro.PrezzoVendIvato = ArtPrzVendClu.PrezzoVendIvato
                                            dbPrezziVend.AddItem(ArtPrzVendCluAltro)
                                        End If
                                    Next

                                ElseIf IDClusters.Count > 0 Then

                                    ' Aggiorna solo gli altri prezzi vendita cluster che non hanno informazioni
                                    For j As Integer = 0 To IDClusters.Count - 1
                                        ArtPrzVendCluAltro = dbPrezziVend.GetItem(IDArt, IDClusters(j))
                                        ' Without propagation, a cluster is filled only when its
                                        ' base gross price is zero, so existing prices in other
                                        ' clusters are never overwritten.
                                        If ArtPrzVendCluAltro.PrezzoVendIvato = Decimal.Zero Then
                                            ' Info ricarico
                                            ArtPrzVendCluAltro.PrezzoVend = ArtPrzVendClu.PrezzoVend
                                            ArtPrzVendCluAltro.PrezzoVendIvato = ArtPrzVendClu.PrezzoVendIvato
                                            dbPrezziVend.AddItem(ArtPrzVendCluAltro)
                                        End If
                                    Next

                                End If
                            End If

                            ' Aggiornamento Stato Assortimento: 1 indifferente
                            ArtPrzVendClu.StatoAssortimento = 1

                            ' StatoAssortimento is set to 1 on every CodTipo 1 save, including
                            ' purchase-only saves.
                            dbPrezziVend.AddItem(ArtPrzVendClu)

                            ' Aggiorna Storico Listino Vendita
                            PrzVendNew = New Decimal() {ArtPrzVendClu.PrezzoVendIvato, ArtPrzVendClu.PrezzoVendIvato2, ArtPrzVendClu.PrezzoVendIvato3, ArtPrzVendClu.PrezzoVendIvato4, ArtPrzVendClu.PrezzoVendIvato5}
                            PrzVendOld = New Decimal() {ArtPrzVendCluOld.PrezzoVendIvato, ArtPrzVendCluOld.PrezzoVendIvato2, ArtPrzVendCluOld.PrezzoVendIvato3, ArtPrzVendCluOld.PrezzoVendIvato4, ArtPrzVendCluOld.PrezzoVendIvato5}

                            ' History is written only when a non-zero gross tier changed; a save
                            ' limited to the purchase price normally writes none.
                            If CheckVarPrzVend(PrzVendNew, PrzVendOld) Then
                                ' Causale DocumentoAcquisto marks history written by this save. No in-memory
                                ' history table is kept here, so the three tables are Nothing.
                                UpdStoricoPrzVend(IDClusterPrezzi, IDArt, ArticoloStoricoPrezziVend.Causale.DocumentoAcquisto, PrzVendNew, Nothing, Nothing, Nothing)
                            End If

                            ' Purchase history follows a change of the purchase price itself, not
                            ' of the sale prices.
                            If Not ArtPrzVendClu.PrezzoAcq = ArtPrzVendCluOld.PrezzoAcq Then
                                InfoPrzAcq = .Item("InfoPrezzoAcq").ToString.Trim
                                If String.IsNullOrEmpty(InfoPrzAcq) Then
                                    PrzAcqNew = ArtPrzVendClu.PrezzoAcq
                                    PrzCostoAggVal = 0
                                    PrzCostoAggPerc = 0
                                    PrzScontoVal = 0
                                    PrzScontoPerc = String.Empty
                                    PrzScontoMerce = String.Empty
                                    PrzPonder = 0
                                    IDForn = -1
                                    CodForn = String.Empty
                                Else
                                    ' Same field layout as in UpdStoricoPrzAcq, with field 7 also
                                    ' read and stored as Ventilazioni. The supplier code here is
                                    ' trimmed.
                                    ArrInfoPrzAcq = InfoPrzAcq.Split("|")
                                    PrzAcqNew = Decimal.Parse(ArrInfoPrzAcq(0), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)
                                    PrzCostoAggVal = Decimal.Parse(ArrInfoPrzAcq(1), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)
                                    PrzCostoAggPerc = Decimal.Parse(ArrInfoPrzAcq(2), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)
                                    PrzScontoVal = Decimal.Parse(ArrInfoPrzAcq(3), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)
                                    PrzScontoPerc = ArrInfoPrzAcq(4)
                                    PrzScontoMerce = ArrInfoPrzAcq(5)
                                    PrzPonder = Decimal.Parse(ArrInfoPrzAcq(7), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)
                                    ' Unlike the other purchase-history path, field 8 is parsed
                                    ' directly, so an empty supplier field makes Integer.Parse
                                    ' throw.
                                    IDForn = Integer.Parse(ArrInfoPrzAcq(8))
                                    CodForn = ArrInfoPrzAcq(9).ToString.Trim
                                End If
                                ' Aggiorna Storico Prezzo Acquisto
                                UpdStoricoPrzAcq(ArtPrzVendClu.IDClusterPrezzi, ArtPrzVendClu.IDArt, IDForn, CodForn, ArticoloStoricoPrezziAcq.Causale.DocumentoAcquisto, Data, PrzAcqNew, PrzCostoAggVal, PrzCostoAggPerc, PrzScontoVal, PrzScontoPerc, PrzScontoMerce, PrzPonder, ArtPrzVendClu.PrezzoAcq)
                            End If

                            ' Aggiornamento Stato Articolo
                            ' Nel caso di salvataggio solo del prezzo di acquisto i prezzi di vendita rimangono invariati. Quindi non c'è bisogno di verificare
                            Art = dbAnag.GetItem(ArtPrzVendClu.IDArt)
                            ' Purchase-only saves leave article state and shelf labels untouched,
                            ' because sale prices did not change.
                            If Not SalvaSoloPrezzoAcq Then
                                If Art.CodStato = Articoli.CodStato.Nessuno AndAlso Not ArtPrzVendClu.PrezzoVendIvato = ArtPrzVendCluOld.PrezzoVendIvato Then
                                    Art.CodStato = Articoli.CodStato.Variato
                                    dbAnag.UpdItem(Art)
                                End If

                                ' L'aggiornamento del flag avviene solo per i cluster che rispecchiano la frazionatrice 
                                If Not IDPVLocale.Equals(-1) AndAlso
                                   IDClusterPrezziLocale = IDClusterPrezzi AndAlso
                                    Not ArtPrzVendClu.PrezzoVendIvato = ArtPrzVendCluOld.PrezzoVendIvato Then
                                    ' Queued only when a local store is set (not -1), the row is
                                    ' in the local cluster and the base gross price changed. The
                                    ' flags give the direction, as in PropagaPrezziGruppoArticoli.
                                    dbEtichetteCodaStampa.SetFlagEtichettaScaffale(Art.ID, 0, False, False, False, False, (ArtPrzVendCluOld.PrezzoVendIvato > ArtPrzVendClu.PrezzoVendIvato), ArtPrzVendCluOld.PrezzoVendIvato < ArtPrzVendClu.PrezzoVendIvato, False, Nothing, False)
                                End If
                            End If

                            ' Group propagation runs in both modes, so group members also receive
                            ' a purchase-only change.
                            If Not Art.IDGruppoArt = -1 Then
                                PropagaPrezziGruppoArticoli(Art.ID, Art.IDGruppoArt, ArtPrzVendClu)
                            End If

                        ' Till-code rows carry their own gross price, stored on the till code and
                        ' not on the cluster record.
                        Case 2
                            ' Codici Cassa
                            If Not SalvaSoloPrezzoAcq Then
                                With InfoGestPrzVendArt.Tables("Principale").Rows(i)
                                    Art = dbAnag.GetItem(.Item("IDArt"))
                                    Dim ArtCodCassa As ArticoloCodiciCassa.ArticoloCodiceCassa = dbArtCodiciCassa.GetItem(.Item("IDArtCodCassa"))

                                    ' ArtPrzVendCluOld.PrezzoVendIvato holds the till code's
                                    ' previous price for the comparisons below.
                                    ArtPrzVendCluOld.PrezzoVendIvato = ArtCodCassa.Prezzo

                                    ArtCodCassa.Prezzo = .Item("PrezzoVendIvatoNew")
                                    ' Saving a till price clears its value and percentage
                                    ' discounts.
                                    ArtCodCassa.ScontoVal = Decimal.Zero
                                    ArtCodCassa.ScontoPerc = Decimal.Zero

                                    ' A price of zero or below is never written to the till code, and
                                    ' it queues no label and marks no article.
                                    If ArtCodCassa.Prezzo > Decimal.Zero Then
                                        dbArtCodiciCassa.UpdItem(ArtCodCassa)
                                    End If

                                    ' A label is queued whenever a local store is set and the
                                    ' positive price changed; no cluster check applies to till
                                    ' codes.
                                    If Not IDPVLocale.Equals(-1) AndAlso ArtCodCassa.Prezzo > Decimal.Zero AndAlso
                                        Not ArtCodCassa.Prezzo = ArtPrzVendCluOld.PrezzoVendIvato Then
                                        dbEtichetteCodaStampa.SetFlagEtichettaScaffale(Art.ID, 0, False, False, False, False, (ArtPrzVendCluOld.PrezzoVendIvato > ArtCodCassa.Prezzo), ArtPrzVendCluOld.PrezzoVendIvato < ArtCodCassa.Prezzo, False, Nothing, False)
                                    End If

                                    ' Aggiornamento Stato Articolo
                                    If Art.CodStato = Articoli.CodStato.Nessuno AndAlso ArtCodCassa.Prezzo > Decimal.Zero AndAlso
                                        Not ArtCodCassa.Prezzo = ArtPrzVendCluOld.PrezzoVendIvato Then

                                        Art.CodStato = Articoli.CodStato.Variato
                                        dbAnag.UpdItem(Art)

                                    End If
                                End With
                            End If

                    End Select


                End With

            Next

        End Using

    End Sub

    ''' <summary>
    ''' Recomputes one price column for every row of the grid. It reads the chosen start price,
    ''' applies a percentage or fixed change, rounds it, then writes it as the net or gross price of
    ''' the chosen tier. The other half of the pair and that tier's markup and margin against
    ''' PrezzoAcq are derived from it. Rows are changed in place and nothing is saved.
    ''' </summary>
    Public Sub CalcolaPrezziVendita(ByRef PrezziVend As DataTable,
                                    ByVal TipoPrezzoPartenza As ArtPrezziVendCluster.CodTipoPrezzoPartenza,
                                    ByVal TipoPrezzoDestinazione As ArtPrezziVendCluster.CodTipoPrezzoDestinazione,
                                    ByVal TipoCalcolo As ArtPrezziVendCluster.CodTipoCalcolo,
                                    ByVal ValoreCalcolo As Decimal,
                                    ByVal TipoArrotondamento As ArtPrezziVendCluster.CodTipoArrotondamento)

        Dim PrzBase As Decimal
        Dim PrzVend As Decimal
        Dim PrzVendIvato As Decimal
        Dim AliqIVA As Decimal
        Dim PrzAcq As Decimal

        For Each PrezziVendRow As DataRow In PrezziVend.Rows

            ' Leggi il prezzo da dove calcolarlo
            Select Case TipoPrezzoPartenza

                ' The start can be the purchase price, any net or gross tier, or the recommended
                ' price, so a gross start with a net destination mixes bases.
                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoAcq
                    PrzBase = PrezziVendRow("PrezzoAcq")

                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVend
                    PrzBase = PrezziVendRow("PrezzoVend")

                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVendIvato
                    PrzBase = PrezziVendRow("PrezzoVendIvato")

                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVend2
                    PrzBase = PrezziVendRow("PrezzoVend2")

                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVendIvato2
                    PrzBase = PrezziVendRow("PrezzoVendIvato2")

                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVend3
                    PrzBase = PrezziVendRow("PrezzoVend3")

                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVendIvato3
                    PrzBase = PrezziVendRow("PrezzoVendIvato3")

                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVend4
                    PrzBase = PrezziVendRow("PrezzoVend4")

                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVendIvato4
                    PrzBase = PrezziVendRow("PrezzoVendIvato4")

                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVend5
                    PrzBase = PrezziVendRow("PrezzoVend5")

                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVendIvato5
                    PrzBase = PrezziVendRow("PrezzoVendIvato5")

                Case ArtPrezziVendCluster.CodTipoPrezzoPartenza.PrezzoVendCons
                    PrzBase = PrezziVendRow("PrezzoVendConsigliato")

            End Select

            ' Esegui il calcolo del prezzo per la destinazione
            Select Case TipoCalcolo

                ' Percentages apply to the start price: start 10 with AggiungiPerc 25 gives 12.5,
                ' and with SottraiPerc 10 gives 9.
                Case ArtPrezziVendCluster.CodTipoCalcolo.AggiungiPerc
                    PrzVend = PrzBase + ((PrzBase * ValoreCalcolo) / 100)

                Case ArtPrezziVendCluster.CodTipoCalcolo.SottraiPerc
                    PrzVend = PrzBase - ((PrzBase * ValoreCalcolo) / 100)

                Case ArtPrezziVendCluster.CodTipoCalcolo.AggiungiVal
                    PrzVend = PrzBase + ValoreCalcolo

                Case ArtPrezziVendCluster.CodTipoCalcolo.SottraiVal
                    PrzVend = PrzBase - ValoreCalcolo

            End Select

            ' Applica eventuali arrotondamenti
            Select Case TipoArrotondamento

                ' Any rounding code not listed below leaves PrzVend with its computed decimals.
                Case ArtPrezziVendCluster.CodTipoArrotondamento.DueDeimali
                    PrzVend = Math.Round(PrzVend, 2, MidpointRounding.AwayFromZero)

                Case ArtPrezziVendCluster.CodTipoArrotondamento.UnDecimale
                    PrzVend = Math.Round(PrzVend, 1, MidpointRounding.AwayFromZero)

                ' Rounds up only when there is a fraction: 12.01 becomes 13 and 12.00 stays 12.
                Case ArtPrezziVendCluster.CodTipoArrotondamento.UnitaSuperiore
                    If (PrzVend - Math.Truncate(PrzVend)) > Decimal.Zero Then
                        PrzVend = Math.Truncate(PrzVend) + 1
                    End If

                ' Drops the fraction: 12.99 becomes 12.
                Case ArtPrezziVendCluster.CodTipoArrotondamento.UnitaInferiore
                    PrzVend = Math.Truncate(PrzVend)

            End Select

            ' Calcolo prezzo IVato - Calcolo Prezzo VS Acq.
            AliqIVA = PrezziVendRow("AliquotaIVA")
            ' Markup and margin always compare against the net purchase price of the row.
            PrzAcq = PrezziVendRow("PrezzoAcq")
            Select Case TipoPrezzoDestinazione

                ' A net destination stores PrzVend as it is and derives the gross price at 2
                ' decimals.
                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVend
                    PrezziVendRow("PercRicarico") = CalcolaRicarico(PrzVend, PrzAcq)
                    PrezziVendRow("PercMargine") = CalcolaMargine(PrzVend, PrzAcq)
                    PrezziVendRow("PrezzoVend") = PrzVend
                    PrezziVendRow("PrezzoVendIvato") = PiuIVA(PrzVend, AliqIVA, 2)

                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVendIvato
                    ' For a gross destination PrzVend is the gross price; PrzVendIvato holds the
                    ' MenoIVA result, which is stored as the net price and used for markup and
                    ' margin.
                    PrzVendIvato = MenoIVA(PrzVend, AliqIVA, 2)
                    PrezziVendRow("PercRicarico") = CalcolaRicarico(PrzVendIvato, PrzAcq)
                    PrezziVendRow("PercMargine") = CalcolaMargine(PrzVendIvato, PrzAcq)
                    PrezziVendRow("PrezzoVend") = PrzVendIvato
                    PrezziVendRow("PrezzoVendIvato") = PrzVend

                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVend2
                    PrezziVendRow("PercRicarico2") = CalcolaRicarico(PrzVend, PrzAcq)
                    PrezziVendRow("PercMargine2") = CalcolaMargine(PrzVend, PrzAcq)
                    PrezziVendRow("PrezzoVend2") = PrzVend
                    PrezziVendRow("PrezzoVendIvato2") = PiuIVA(PrzVend, AliqIVA, 2)

                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVendIvato2
                    PrzVendIvato = MenoIVA(PrzVend, AliqIVA, 2)
                    PrezziVendRow("PercRicarico2") = CalcolaRicarico(PrzVendIvato, PrzAcq)
                    PrezziVendRow("PercMargine2") = CalcolaMargine(PrzVendIvato, PrzAcq)
                    PrezziVendRow("PrezzoVend2") = MenoIVA(PrzVend, AliqIVA, 2)
                    PrezziVendRow("PrezzoVendIvato2") = PrzVend

                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVend3
                    PrezziVendRow("PercRicarico3") = CalcolaRicarico(PrzVend, PrzAcq)
                    PrezziVendRow("PercMargine3") = CalcolaMargine(PrzVend, PrzAcq)
                    PrezziVendRow("PrezzoVend3") = PrzVend
                    PrezziVendRow("PrezzoVendIvato3") = PiuIVA(PrzVend, AliqIVA, 2)

                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVendIvato3
                    PrzVendIvato = MenoIVA(PrzVend, AliqIVA, 2)
                    PrezziVendRow("PercRicarico3") = CalcolaRicarico(PrzVendIvato, PrzAcq)
                    PrezziVendRow("PercMargine3") = CalcolaMargine(PrzVendIvato, PrzAcq)
                    PrezziVendRow("PrezzoVend3") = MenoIVA(PrzVend, AliqIVA, 2)
                    PrezziVendRow("PrezzoVendIvato3") = PrzVend

                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVend4
                    PrezziVendRow("PercRicarico4") = CalcolaRicarico(PrzVend, PrzAcq)
                    PrezziVendRow("PercMargine4") = CalcolaMargine(PrzVend, PrzAcq)
                    PrezziVendRow("PrezzoVend4") = PrzVend
                    PrezziVendRow("PrezzoVendIvato4") = PiuIVA(PrzVend, AliqIVA, 2)

                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVendIvato4
                    PrzVendIvato = MenoIVA(PrzVend, AliqIVA, 2)
                    PrezziVendRow("PercRicarico4") = CalcolaRicarico(PrzVendIvato, PrzAcq)
                    PrezziVendRow("PercMargine4") = CalcolaMargine(PrzVendIvato, PrzAcq)
                    PrezziVendRow("PrezzoVend4") = MenoIVA(PrzVend, AliqIVA, 2)
                    PrezziVendRow("PrezzoVendIvato4") = PrzVend

                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVend5
                    PrezziVendRow("PercRicarico5") = CalcolaRicarico(PrzVend, PrzAcq)
                    PrezziVendRow("PercMargine5") = CalcolaMargine(PrzVend, PrzAcq)
                    PrezziVendRow("PrezzoVend5") = PrzVend
                    PrezziVendRow("PrezzoVendIvato5") = PiuIVA(PrzVend, AliqIVA, 2)

                Case ArtPrezziVendCluster.CodTipoPrezzoDestinazione.PrezzoVendIvato5
                    PrzVendIvato = MenoIVA(PrzVend, AliqIVA, 2)
                    PrezziVendRow("PercRicarico5") = CalcolaRicarico(PrzVendIvato, PrzAcq)
                    PrezziVendRow("PercMargine5") = CalcolaMargine(PrzVendIvato, PrzAcq)
                    PrezziVendRow("PrezzoVend5") = MenoIVA(PrzVend, AliqIVA, 2)
                    PrezziVendRow("PrezzoVendIvato5") = PrzVend

            End Select

        Next

    End Sub

    ''' <summary>
    ''' Returns a backup path whose file name encodes the calculation settings, so that
    ''' RestoreInfoGestPrzVendArt can read them back from the name alone. The Tmp folder is created
    ''' when missing.
    ''' </summary>
    Public Function GetPrzVendArtBakFullFileName(ByVal IDClusterPrezzi As Integer, ByVal IDForn As Integer,
                                                 ByVal TipoPrezzoPartenza As ArtPrezziVendCluster.CodTipoPrezzoPartenza,
                                                 ByVal TipoPrezzoDestinazione As ArtPrezziVendCluster.CodTipoPrezzoDestinazione,
                                                 ByVal TipoCalcolo As ArtPrezziVendCluster.CodTipoCalcolo,
                                                 ByVal ValoreCalcolo As Decimal,
                                                 ByVal TipoArrotondamento As ArtPrezziVendCluster.CodTipoArrotondamento) As String
        Dim BakFullFileName As String
        Dim BakFileName As String
        ' Fields are separated by underscores; the trailing underscore leaves an empty eighth
        ' piece after splitting, which restore ignores.
        Dim BakFormatString As String = "GestPrzVendArtBak_{0}_{1}_{2}_{3}_{4}_{5}_{6}_.xml"

        BakFullFileName = IO.Path.Combine(My.Application.Info.DirectoryPath, "Tmp")

        If Not IO.Directory.Exists(BakFullFileName) Then
            IO.Directory.CreateDirectory(BakFullFileName)
        End If

        ' No supplier (-1) is written as 0, and ValoreCalcolo is stored as hundredths, truncated.
        ' Cluster 3, no supplier, codes 1, 2, 1, value 12.5 and rounding 1 give
        ' GestPrzVendArtBak_3_0_1_2_1_1250_1_.xml. A value of 12.345 would come back as 12.34.
        BakFileName = String.Format(BakFormatString,
                                    IDClusterPrezzi,
                                    If(IDForn = -1, 0, IDForn),
                                    TipoPrezzoPartenza.ToString("D"),
                                    TipoPrezzoDestinazione.ToString("D"),
                                    TipoCalcolo.ToString("D"),
                                    Math.Truncate(ValoreCalcolo * 100),
                                    TipoArrotondamento.ToString("D"))

        BakFullFileName = IO.Path.Combine(BakFullFileName, BakFileName)

        Return BakFullFileName

    End Function

    ''' <summary>
    ''' Loads a backup written under a name from the parameterised GetPrzVendArtBakFullFileName. It
    ''' recovers the settings from the file name and appends every saved article ID to IDArtsSel.
    ''' IDArtsSel must be an array, possibly empty, and not Nothing, because its upper bound is
    ''' read.
    ''' </summary>
    Public Sub RestoreInfoGestPrzVendArt(ByRef InfoGestPrezziVendArt As DataSet, ByVal BakFullFileName As String,
                                         ByRef IDClusterPrezzi As Integer, ByRef IDForn As Integer, ByRef IDArtsSel As Integer(),
                                         ByRef TipoPrezzoPartenza As ArtPrezziVendCluster.CodTipoPrezzoPartenza,
                                         ByRef TipoPrezzoDestinazione As ArtPrezziVendCluster.CodTipoPrezzoDestinazione,
                                         ByRef TipoCalcolo As ArtPrezziVendCluster.CodTipoCalcolo,
                                         ByRef ValoreCalcolo As Decimal,
                                         ByRef TipoArrotondamento As ArtPrezziVendCluster.CodTipoArrotondamento)

        Dim ArrBakFileName() As String
        Dim DtrGrdDataInfo As DataRow
        Dim DtbGrdDataInfo As DataTable

        InfoGestPrezziVendArt = New DataSet
        InfoGestPrezziVendArt.ReadXml(BakFullFileName)

        ' After splitting, piece 0 is the fixed prefix and pieces 1 to 7 are the settings in the
        ' order they were written.
        ArrBakFileName = IO.Path.GetFileNameWithoutExtension(BakFullFileName).Split("_")

        IDClusterPrezzi = Integer.Parse(ArrBakFileName(1))
        ' 0 is turned back into -1, so a real supplier ID 0 cannot be told apart from "no
        ' supplier".
        IDForn = Integer.Parse(ArrBakFileName(2))
        If IDForn = 0 Then
            IDForn = -1
        End If
        TipoPrezzoPartenza = CType(Short.Parse(ArrBakFileName(3)), ArtPrezziVendCluster.CodTipoPrezzoPartenza)
        TipoPrezzoDestinazione = CType(Short.Parse(ArrBakFileName(4)), ArtPrezziVendCluster.CodTipoPrezzoDestinazione)
        TipoCalcolo = CType(Short.Parse(ArrBakFileName(5)), ArtPrezziVendCluster.CodTipoCalcolo)
        ' Reverses the ×100 encoding: 1250 becomes 12.5.
        ValoreCalcolo = Decimal.Parse(ArrBakFileName(6)) / 100
        TipoArrotondamento = CType(Short.Parse(ArrBakFileName(7)), ArtPrezziVendCluster.CodTipoArrotondamento)

        ' The table name must match the one given in GetInfoGestPrzVendArt, since the XML keeps
        ' table names.
        DtbGrdDataInfo = InfoGestPrezziVendArt.Tables("Articolo_PrezzoVendCluster")

        ' Gestione degli Articoli Selezionati
        For i As Integer = 0 To DtbGrdDataInfo.Rows.Count - 1
            DtrGrdDataInfo = DtbGrdDataInfo.Rows(i)


            ' The array grows by one per row and keeps any IDs already in it.
            ReDim Preserve IDArtsSel(IDArtsSel.GetUpperBound(0) + 1)
            IDArtsSel(IDArtsSel.GetUpperBound(0)) = CType(DtrGrdDataInfo("IDArt"), Integer)
        Next

        DtbGrdDataInfo = Nothing

    End Sub

    ''' <summary>
    ''' Loads the cluster price records of the selected articles for one cluster, ordered by
    ''' description, as the only table of a new DataSet.
    ''' </summary>
    Public Function GetInfoGestPrzVendArt(ByVal IDClusterPrezzi As Integer, ByVal IDArtsSel As Integer()) As DataSet

        Using dbTableArtPrzVendCluster As New ArtPrezziVendCluster(_DBParams)

            Dim ArtsSel() As String = Array.ConvertAll(Of Integer, String)(IDArtsSel, AddressOf Convert.ToString)
            ' The IDs are joined with commas into one string and split back on the database side
            ' by ufnMVParam. An empty selection sends an empty list.
            Dim FilterPrzVendCluster As String = "IDClusterPrezzi" & " = " & IDClusterPrezzi &
                                                 " AND " &
                                                 "IDArt" & " IN (SELECT [param] FROM dbo.ufnMVParam('" & String.Join(",", ArtsSel) & "', ','))"

            Dim DtbInfoGestPrzVendArt As DataTable = dbTableArtPrzVendCluster.ItemList(Nothing, FilterPrzVendCluster, "Descrizione")
            ' The name is what the XML backup stores and what the restore looks up.
            DtbInfoGestPrzVendArt.TableName = "Articolo_PrezzoVendCluster"

            ' Dataset
            Dim InfoGestPrzVendArt As New DataSet
            InfoGestPrzVendArt.Tables.Add(DtbInfoGestPrzVendArt)

            Return InfoGestPrzVendArt

        End Using

    End Function

    ''' <summary>
    ''' Saves all five sale tiers of each grid row to its cluster record. It fills other clusters
    ''' that have no base price, writes manual-change history, marks the article Variato and queues
    ''' a label when the base gross price changed, then propagates the record to the article's
    ''' group.
    ''' </summary>
    Public Sub SalvaPrezziVendArt(ByVal PrezziVend As DataTable, ByVal IDPVLocale As Integer, ByVal IDClusterPrezziLocale As Integer)

        Dim IDArt As Integer
        Dim IDClusterPrezzi As Integer
        Dim Articolo_PrezzoVendCluster_grp As New ArtPrezziVendCluster.ArtPrezzoVendCluster
        Dim PrezziVendNew() As Decimal
        Dim PrezziVendOld() As Decimal
        Dim Articolo_grp As Articoli.Articolo
        Dim IDClusters As Collection(Of Integer)

        Using dbClusterPrezzi As New ClusterPrezzi(_DBParams)
            ' The local cluster is excluded because the list only serves to fill other clusters
            ' that have no price.
            IDClusters = dbClusterPrezzi.GetItemIDs("IDClusterPrezzi" & " <> " & IDClusterPrezziLocale, Nothing)
        End Using

        Using dbAnag As New Articoli(_DBParams), dbEtichetteCodaStampa As New ArtEtichetteCodaStampa(_DBParams), dbPrezziVend As New ArtPrezziVendCluster(_DBParams)

            For Each PrezzoVendRow As DataRow In PrezziVend.Rows

                IDArt = PrezzoVendRow("IDArt")
                IDClusterPrezzi = PrezzoVendRow("IDClusterPrezzi")

                ' Copia Proprietà Prezzo
                Dim Articolo_PrezzoVendCluster As ArtPrezziVendCluster.ArtPrezzoVendCluster = dbPrezziVend.GetItem(IDArt, IDClusterPrezzi)
                ' OldArticolo_PrezzoVendCluster is the record the history, state and label checks
                ' below treat as the values before the grid edits.
                Dim OldArticolo_PrezzoVendCluster As ArtPrezziVendCluster.ArtPrezzoVendCluster = Articolo_PrezzoVendCluster

                With Articolo_PrezzoVendCluster
                    .PrezzoVend = PrezzoVendRow("PrezzoVend")
                    .PrezzoVendIvato = PrezzoVendRow("PrezzoVendIvato")
                    .PrezzoVend2 = PrezzoVendRow("PrezzoVend2")
                    .PrezzoVendIvato2 = PrezzoVendRow("PrezzoVendIvato2")
                    .PrezzoVend3 = PrezzoVendRow("PrezzoVend3")
                    .PrezzoVendIvato3 = PrezzoVendRow("PrezzoVendIvato3")
                    .PrezzoVend4 = PrezzoVendRow("PrezzoVend4")
                    .PrezzoVendIvato4 = PrezzoVendRow("PrezzoVendIvato4")
                    .PrezzoVend5 = PrezzoVendRow("PrezzoVend5")
                    .PrezzoVendIvato5 = PrezzoVendRow("PrezzoVendIvato5")
                    ' StatoAssortimento 1 is written on every save, as in the other save path.
                    .StatoAssortimento = 1
                End With

                dbPrezziVend.AddItem(Articolo_PrezzoVendCluster)

                ' Only clusters whose base gross price is zero receive the base net and gross
                ' price; other clusters are not touched.
                If IDClusters.Count > 0 Then

                    ' Aggiorna solo gli altri prezzi vendita cluster che non hanno informazioni
                    For j As Integer = 0 To IDClusters.Count - 1
                        Articolo_PrezzoVendCluster_grp = dbPrezziVend.GetItem(IDArt, IDClusters(j))
                        If Articolo_PrezzoVendCluster_grp.PrezzoVendIvato = Decimal.Zero Then
                            ' Info ricarico
                            Articolo_PrezzoVendCluster_grp.PrezzoVend = Articolo_PrezzoVendCluster.PrezzoVend
                            Articolo_PrezzoVendCluster_grp.PrezzoVendIvato = Articolo_PrezzoVendCluster.PrezzoVendIvato
                            dbPrezziVend.AddItem(Articolo_PrezzoVendCluster_grp)
                        End If
                    Next
                End If

                ' Aggiorna Storico Listino Vendita

                PrezziVendNew = New Decimal() {Articolo_PrezzoVendCluster.PrezzoVendIvato, Articolo_PrezzoVendCluster.PrezzoVendIvato2, Articolo_PrezzoVendCluster.PrezzoVendIvato3, Articolo_PrezzoVendCluster.PrezzoVendIvato4, Articolo_PrezzoVendCluster.PrezzoVendIvato5}
                PrezziVendOld = New Decimal() {OldArticolo_PrezzoVendCluster.PrezzoVendIvato, OldArticolo_PrezzoVendCluster.PrezzoVendIvato2, OldArticolo_PrezzoVendCluster.PrezzoVendIvato3, OldArticolo_PrezzoVendCluster.PrezzoVendIvato4, OldArticolo_PrezzoVendCluster.PrezzoVendIvato5}

                ' The reason ModificaManualeArticolo tells this history apart from the
                ' DocumentoAcquisto rows written by the other save path.
                If CheckVarPrzVend(PrezziVendNew, PrezziVendOld) Then
                    UpdStoricoPrzVend(IDClusterPrezzi, IDArt, ArticoloStoricoPrezziVend.Causale.ModificaManualeArticolo, PrezziVendNew, Nothing, Nothing, Nothing)
                End If

                ' Aggiornamento Stato Articolo
                Articolo_grp = dbAnag.GetItem(Articolo_PrezzoVendCluster.IDArt)
                ' State changes only from Nessuno, and only for a change in the base gross tier.
                If Articolo_grp.CodStato = Articoli.CodStato.Nessuno AndAlso
                    Not Articolo_PrezzoVendCluster.PrezzoVendIvato = OldArticolo_PrezzoVendCluster.PrezzoVendIvato Then
                    Articolo_grp.CodStato = Articoli.CodStato.Variato
                    dbAnag.UpdItem(Articolo_grp)
                End If

                ' L'aggiornamento del flag avviene solo per i cluster che rispecchiano la frazionatrice 
                If Not IDPVLocale.Equals(-1) AndAlso
                   IDClusterPrezziLocale = IDClusterPrezzi AndAlso
                    Not Articolo_PrezzoVendCluster.PrezzoVendIvato = OldArticolo_PrezzoVendCluster.PrezzoVendIvato Then
                    ' Requires a local store (not -1) and the row's cluster to be the local one;
                    ' the flags carry the direction of the change.
                    dbEtichetteCodaStampa.SetFlagEtichettaScaffale(Articolo_grp.ID, 0, False, False, False, False, (OldArticolo_PrezzoVendCluster.PrezzoVendIvato > Articolo_PrezzoVendCluster.PrezzoVendIvato), OldArticolo_PrezzoVendCluster.PrezzoVendIvato < Articolo_PrezzoVendCluster.PrezzoVendIvato, False, Nothing, False)
                End If

                ' Aggiorna stesso prezzo dell'articolo singolo per gli articoli appartenenti ad uno stesso gruppo
                If Not Articolo_grp.IDGruppoArt = -1 Then
                    ' Runs after the article's own saves, so group members get the record as it
                    ' was just written.
                    PropagaPrezziGruppoArticoli(Articolo_grp.ID, Articolo_grp.IDGruppoArt, Articolo_PrezzoVendCluster)
                End If

            Next

        End Using

    End Sub

#End Region

#Region " Check Articoli Da Verificare "

    ''' <summary>
    ''' True when at least one article has state DaVerificare. Any database error is logged at two
    ''' levels and reported as False, so a failure looks the same as "none".
    ''' </summary>
    Public Function CheckArticoliDaVerificare() As Boolean

        ' ToString("D") puts the numeric state value into the filter text.
        Dim ArtFilter As String = "CodStato" & " = " & Articoli.CodStato.DaVerificare.ToString("D")

        Try

            Using dbAnag As New Articoli(_DBParams)
                Return Not dbAnag.Count(ArtFilter).Equals(0)
            End Using

        Catch ex As Exception

            ' The message is logged at Error level and the full exception at Debug level.
            Log.WriteLog(Log.LevelType.[Error], Log.LoggerType.DB, ex.Message, Nothing, Nothing)
            Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.DB, Nothing, ex, Nothing)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' True when any article is Nuovo, Variato or DaCancellare. Errors are logged and give False.
    ''' </summary>
    Public Function CheckVariazioniArticolo() As Boolean

        Dim ArrCodStatoArt() As String = {Articoli.CodStato.Nuovo.ToString("D"),
                                          Articoli.CodStato.Variato.ToString("D"),
                                          Articoli.CodStato.DaCancellare.ToString("D")}

        Dim ArtFilter As String = "CodStato" & " IN " & "(" & String.Join(",", ArrCodStatoArt) & ")"

        Try

            Using dbAnag As New Articoli(_DBParams)
                Return Not dbAnag.Count(ArtFilter).Equals(0)
            End Using

        Catch ex As Exception

            Log.WriteLog(Log.LevelType.[Error], Log.LoggerType.DB, ex.Message, Nothing, Nothing)
            Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.DB, Nothing, ex, Nothing)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' True when an offer in state NonAttiva covers today, with both start and end dates inclusive.
    ''' Errors are logged and give False.
    ''' </summary>
    Public Function CheckOfferteDaAttivare() As Boolean

        ' Dates are compared as yyyyMMdd strings, which sort the same way as the dates.
        Dim OfferteFilter As String = "CodStato" & " = " & OfferteTestata.Stato.NonAttiva.ToString("D") &
                                      " AND " &
                                      "DataInizio" & " <= '" & Now.Date.ToString("yyyyMMdd") & "'" &
                                      " AND " &
                                      "DataFine" & " >= '" & Now.Date.ToString("yyyyMMdd") & "'"

        Try

            Using dbAnag As New OfferteTestata(_DBParams)
                Return Not dbAnag.Count(OfferteFilter).Equals(0)
            End Using

        Catch ex As Exception

            Log.WriteLog(Log.LevelType.[Error], Log.LoggerType.DB, ex.Message, Nothing, Nothing)
            Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.DB, Nothing, ex, Nothing)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' True when an Attiva or AttivaVariata offer ended before today. An offer ending today does
    ''' not count. Errors are logged and give False.
    ''' </summary>
    Public Function CheckOfferteDaDisattivare() As Boolean

        Dim ArrStatiOfferte() As String = {OfferteTestata.Stato.Attiva.ToString("D"),
                                           OfferteTestata.Stato.AttivaVariata.ToString("D")}
        Dim OfferteFilter As String = "CodStato" & " IN " & "(" & String.Join(",", ArrStatiOfferte) & ")" &
                                      " AND " &
                                      "DataFine" & " < '" & Now.Date.ToString("yyyyMMdd") & "'"

        Try

            Using dbAnag As New OfferteTestata(_DBParams)
                Return Not dbAnag.Count(OfferteFilter).Equals(0)
            End Using

        Catch ex As Exception

            Log.WriteLog(Log.LevelType.[Error], Log.LoggerType.DB, ex.Message, Nothing, Nothing)
            Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.DB, Nothing, ex, Nothing)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' True when any offer is DaAttivare, AttivaVariata or DaDisattivare. Errors are logged and
    ''' give False.
    ''' </summary>
    Public Function CheckVariazioniOfferte() As Boolean

        Dim ArrStatiOfferte() As String = {OfferteTestata.Stato.DaAttivare.ToString("D"),
                                           OfferteTestata.Stato.AttivaVariata.ToString("D"),
                                           OfferteTestata.Stato.DaDisattivare.ToString("D")}
        Dim OfferteFilter As String = "CodStato" & " IN " & "(" & String.Join(",", ArrStatiOfferte) & ")"

        Try

            Using dbAnag As New OfferteTestata(_DBParams)
                Return Not dbAnag.Count(OfferteFilter).Equals(0)
            End Using

        Catch ex As Exception

            Log.WriteLog(Log.LevelType.[Error], Log.LoggerType.DB, ex.Message, Nothing, Nothing)
            Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.DB, Nothing, ex, Nothing)

            Return False

        End Try

    End Function

#End Region

    ''' <summary>
    ''' Stores the connection parameters used by every database operation of this instance.
    ''' </summary>
    Sub New(ByVal DBParams As MSSqlServer.DBParameters)
        _DBParams = DBParams
    End Sub

    ''' <summary>
    ''' Leaves _DBParams as Nothing, and that value is what every data-access object created by this
    ''' instance receives.
    ''' </summary>
    Public Sub New()

        MyBase.New()

    End Sub

End Class
