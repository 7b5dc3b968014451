Imports System.Data.SqlClient

''' <summary>
''' Manages the label print queue for articles. Some methods call stored procedures that flag an
''' article for shelf or product labels. Others send direct UPDATE statements that set, change or
''' clear the label count and layout on Articolo or on Articolo_CodiciCassa rows. ItemList and
''' ItemListOfferta read the queue back as DataTables, from the view and from an offer stored
''' procedure, and Count tallies queued rows. One SqlConnection is opened in the constructor and
''' shared by every method until Dispose closes it. A row counts as queued when its layout column is
''' not -1 and its count column is not 0, and these are the values the reset methods write.
''' </summary>
Public Class ArtEtichetteCodaStampa

    Implements IDisposable


#Region " Costants "

    'Di fatto sono tutti identici perchè non ce n'è bisogno , la risposta viene tutti combinando articoli e codici a barra
    'si tratta solo di impostare il limite e l'ordinamento.
    ' tutto il resto dovrà essere filtrato sulla tableAdapter
    Public Const ViewName As String = "viewArticolo_Etichette_CodaStampa"

    ''' <summary>
    ''' Column names of the queue view. ItemList hands five of the ID columns to GetDataTable, and
    ''' callers can use these names to build the Fields, Filter and Sort arguments.
    ''' </summary>
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_IDArtCodCassa As String = "IDArtCodCassa"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_CodCategoria As String = "CodCategoria"
    Public Const TableField_CodClasse As String = "CodClasse"
    Public Const TableField_CodSottoClasse As String = "CodSottoClasse"
    Public Const TableField_CodRepartoCassa As String = "CodRepartoCassa"
    Public Const TableField_DescrCategoria As String = "DescrCategoria"
    Public Const TableField_DescrClasse As String = "DescrClasse"
    Public Const TableField_DescrSottoClasse As String = "DescrSottoClasse"
    Public Const TableField_DescrRepartoCassa As String = "DescrRepartoCassa"
    Public Const TableField_NumEtichetteStampare As String = "NumEtichetteStampare"
    Public Const TableField_CodCausaleEtichetteStampare As String = "CodCausaleEtichetteStampare"
    Public Const TableField_EtichetteCodTerm As String = "EtichetteCodTerm"
    Public Const TableField_OrdEtichetteFlussoTerm As String = "OrdEtichetteFlussoTerm"
    Public Const TableField_FLInOfferta As String = "FLInOfferta"
    Public Const TableField_IDLayoutEtichettaStampare As String = "IDLayoutEtichettaStampare"
    Public Const TableField_CodTipoLayoutEtichettaStampare As String = "CodTipoLayoutEtichettaStampare"
    Public Const TableField_CodLayoutEtichettaStampare As String = "CodLayoutEtichettaStampare"
    Public Const TableField_DescrLayoutEtichettaStampare As String = "DescrLayoutEtichettaStampare"
    Public Const TableField_FLEtichettaCodiceCassa As String = "FLEtichettaCodiceCassa"
    Public Const TableField_FLEtichettaProdotto As String = "FLEtichettaProdotto"
    Public Const TableField_IDOffertaDettaglio As String = "IDOffertaDettaglio"
    Public Const TableField_IDArtCodBilancia As String = "IDArtCodBilancia"
    Public Const TableField_PrezzoVendIvato As String = "PrezzoVendIvato"
    Public Const TableField_DescrCausaleEtichetteStampare As String = "DescrCausaleEtichetteStampare"


    ''' <summary>
    ''' Display captions for the matching view columns. The ones built with vbCrLf show as two-line
    ''' headings.
    ''' </summary>
    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_EtichetteCodTerm As String = "Cod. Term."
    Public Const CaptionField_CodRepartoCassa As String = "Codice" & vbCrLf & "Reparto Cassa"
    Public Const CaptionField_CodCategoria As String = "Codice" & vbCrLf & "Categoria"
    Public Const CaptionField_CodClasse As String = "Codice" & vbCrLf & "Classe"
    Public Const CaptionField_CodSottoClasse As String = "Codice" & vbCrLf & "Sotto Classe"
    Public Const CaptionField_DescrCategoria As String = "Categoria"
    Public Const CaptionField_DescrClasse As String = "Classe"
    Public Const CaptionField_DescrSottoClasse As String = "Sotto Classe"
    Public Const CaptionField_DescrRepartoCassa As String = "Reparto Cassa"
    Public Const CaptionField_NumEtichetteStampare As String = "Numumero" & vbCrLf & "Etichette"
    Public Const CaptionField_DescrLayoutEtichettaStampare As String = "Layout"
    Public Const CaptionField_FLInOfferta As String = "In Offerta"
    Public Const CaptionField_FLEtichettaCodiceCassa As String = "Eichetta" & vbCrLf & "Codice Cassa"
    Public Const CaptionField_PrezzoVendIvato As String = "Prezzo" & vbCrLf & "Vend."
    Public Const CaptionField_DescrCausaleEtichetteStampare As String = "Causale Stampa"

#End Region


#Region " Properties "

    ''' <summary>
    ''' Connection opened once in the constructor and reused by every query and stored procedure
    ''' call. Dispose closes it and sets it back to Nothing.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing
    ''' <summary>
    ''' Connection parameters kept from the constructor, where the connection is opened from them.
    ''' </summary>
    Private _DBParams As TPCommonDB.MSSqlServer.DBParameters

#End Region

#Region " Methods "


#Region " Scaffale "

    ''' <summary>
    ''' Chooses which columns Count checks: shelf labels on Articolo plus Articolo_CodiciCassa, or
    ''' product labels on Articolo alone.
    ''' </summary>
    Enum TipoEtichetta
        Scaffale
        Prodotto
    End Enum


    ''' <summary>
    ''' Imposta il flag di stampa nella coda delle etichette ma filtra per causale valorizzandolo in base ai parametri di configurazione delle causali
    ''' la valorizzazione delle causali è in RggArtFlagEtichetta_SS VB di supporto alla stored, proprio per permettere la configurazione utilizzando un file xml
    ''' e inibendo qui alcune causali visto che il codice su tutte quante le parti è identico.
    ''' Qui sotto è possibile passare DAL WEB i valori DIRETTAMENTE (pass some argument to the stored to filter).
    ''' </summary>
    ''' <param name="IDArt"></param>
    ''' <param name="NumEtichette"></param>
    ''' <param name="ArtNuovo"></param>
    ''' <param name="ArtVerificato"></param>
    ''' <param name="VarDescrizione"></param>
    ''' <param name="VarConfInfo"></param>
    ''' <param name="VarPrzVendDec"></param>
    ''' <param name="VarPrzVendInc"></param>
    ''' <param name="CodTerminale"></param>
    ''' <remarks></remarks>
    Public Sub SetFlagEtichettaScaffale(ByVal IDArt As Integer,
                                        Optional ByVal NumEtichette As Int32 = 0,
                                        Optional ByVal ArtNuovo As Boolean = False,
                                        Optional ByVal ArtVerificato As Boolean = False,
                                        Optional ByVal VarDescrizione As Boolean = False,
                                        Optional ByVal VarConfInfo As Boolean = False,
                                        Optional ByVal VarPrzVendDec As Boolean = False,
                                        Optional ByVal VarPrzVendInc As Boolean = False,
                                        Optional ByVal AccodamentoManuale As Boolean = False,
                                        Optional ByVal CodTerminale As String = Nothing,
                                        Optional ByVal VarStatoAssortimento As Boolean = False)
        ' A missing terminal code becomes an empty string, so the value array never holds Nothing
        ' for @CodTerminale.
        If CodTerminale Is Nothing Then CodTerminale = String.Empty

        Dim SPInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspSetFlagStampaEtichetteScaffale")
        'setta i paramentri della stored 
        SPInfo.ParametersName = {"@IDArt", "@NumEtichette", "@CodCausaleArtNuovo", "@CodCausaleArtVer", "@CodCausaleDescr", "@CodCausaleConfInfo", "@CodCausaleVarPrzVendDec", "@CodCausaleVarPrzVendInc", "@CodCausaleAccodamento", "@CodCausaleVarStatoAssortimento", "@CodTerminale"}
        ' Values are matched to names by position, not by the order of the Sub's parameters.
        ' VarStatoAssortimento sits before CodTerminale here even though it is the Sub's last
        ' argument, so both arrays must be edited together. Each Boolean flag goes to the causale
        ' parameter in the same slot.
        SPInfo.ParametersValue = {IDArt, NumEtichette, ArtNuovo, ArtVerificato, VarDescrizione, VarConfInfo,
                                  VarPrzVendDec, VarPrzVendInc, AccodamentoManuale, VarStatoAssortimento, CodTerminale}
        Dim SQLSrv As New TPCommonDB.MSSqlServer

        ' The log line below runs only if this call returns without throwing, so it records only
        ' flags that were actually sent.
        SQLSrv.ExecStoredProcedure(SPInfo, _DBConn)
        ' log aggiunto come verifica... vediamo se serve
        TPCommon.Log.WriteLog(TPCommon.Log.LevelType.Information, TPCommon.Log.LoggerType.Everything, "Set Flag Stampa Etichette Scaffale Art. ID: " & IDArt)
    End Sub


#End Region

#Region "Prodotto"

    ''' <summary>
    ''' impostare il flag stampa etichetta prodotto su articolo
    ''' </summary>
    ''' <param name="IDArt"></param>
    ''' <param name="NumEtichette"></param>
    ''' <remarks></remarks>
    Public Sub SetFlagEtichettaProdotto(ByVal IDArt As Integer, ByVal NumEtichette As Integer)

        ' Only the article and the count reach the stored procedure; no causale or terminal is
        ' sent for product labels.
        Dim SPInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspSetFlagStampaEtichetteProdotto")

        'setta i paramentri della stored 
        SPInfo.ParametersName = {"@IDArt", "@NumEtichette"}
        SPInfo.ParametersValue = {IDArt, NumEtichette}
        Dim SQLSrv As New TPCommonDB.MSSqlServer

        SQLSrv.ExecStoredProcedure(SPInfo, _DBConn)


    End Sub

    Public Sub SetFlagEtichettaProdottoLotto(ByVal IDArt As Integer, ByVal NumEtichette As Integer, ByVal IDLotto As Long)

        ' Same as SetFlagEtichettaProdotto, with the lot ID added as a Long in the third slot.
        Dim SPInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspSetFlagStampaEtichetteProdottoLotto")

        'setta i paramentri della stored 
        SPInfo.ParametersName = {"@IDArt", "@NumEtichette", "@IDLotto"}
        SPInfo.ParametersValue = {IDArt, NumEtichette, IDLotto}
        Dim SQLSrv As New TPCommonDB.MSSqlServer

        SQLSrv.ExecStoredProcedure(SPInfo, _DBConn)


    End Sub

#End Region

    ''' <summary>
    ''' modifica sulla singola tabella articolo. 
    ''' dovendo amdare a controllare se è un articolo o un codice cassa bisogna passare 
    ''' IDArtCodCassa per correggere.
    ''' </summary>
    ''' <param name="IDArt">mandatorio</param>
    ''' <param name="NumEtichette">mandatorio</param>
    ''' <param name="IDArtCodCassa">facoltativo - se settato verrà fatto il controllo e il set sulla tabella Articolo_CodiciCassa per accodare agli ADB</param>
    ''' <remarks></remarks>
    Public Sub UpdNumEtichetteStampare(ByVal IDArt As Integer, ByVal NumEtichette As Byte, Optional ByVal IDArtCodCassa As Integer = -1)

        Dim SQLQuery As String

        ' The default -1 means no codice cassa was given, so the article row is updated. Any other
        ' value updates only the Articolo_CodiciCassa row, and IDArt is then not used. Example:
        ' (10, 3) gives UPDATE Articolo SET NumEtichetteStampare = 3 WHERE IDArt = 10, while (10,
        ' 3, 55) updates IDArtCodCassa 55 instead. NumEtichette is a Byte, so counts stay between
        ' 0 and 255.
        If IDArtCodCassa.Equals(-1) Then
            SQLQuery = String.Format("UPDATE Articolo SET NumEtichetteStampare = {0} WHERE IDArt = {1}", NumEtichette, IDArt)
        Else
            SQLQuery = String.Format("UPDATE Articolo_CodiciCassa SET NumEtichetteStampare = {0} WHERE IDArtCodCassa = {1}", NumEtichette, IDArtCodCassa)
        End If

        Dim SQLTPServer As New TPCommonDB.MSSqlServer
        SQLTPServer.ExecuteNonQuery(SQLQuery, _DBConn)

    End Sub

    ''' <summary>
    ''' Product label counts live only on Articolo, so there is no codice cassa branch, and the
    ''' count is an Integer rather than a Byte.
    ''' </summary>
    Public Sub UpdNumEtichetteProdottoStampare(ByVal IDArt As Integer, ByVal NumEtichette As Integer)

        'punta sulla tabella base
        Dim SQLQuery As String = String.Format("UPDATE Articolo SET NumEtichetteProdottoStampare = {0} WHERE IDArt = {1}", NumEtichette, IDArt)

        Dim SQLTPServer As New TPCommonDB.MSSqlServer
        SQLTPServer.ExecuteNonQuery(SQLQuery, _DBConn)

    End Sub

    Public Sub UpdIDLayoutEtichettaStampare(ByVal IDArt As Integer, ByVal IDLayoutEtichetta As Integer, Optional ByVal IDArtCodCassa As Integer = -1)

        Dim SQLQuery As String

        ' Same -1 rule as UpdNumEtichetteStampare: the layout goes to Articolo unless a codice
        ' cassa ID is passed.
        If IDArtCodCassa.Equals(-1) Then
            SQLQuery = String.Format("UPDATE Articolo SET IDLayoutEtichettaStampare = {0} WHERE IDArt = {1}", IDLayoutEtichetta, IDArt)
        Else
            SQLQuery = String.Format("UPDATE Articolo_CodiciCassa SET IDLayoutEtichettaStampare = {0} WHERE IDArtCodCassa = {1}", IDLayoutEtichetta, IDArtCodCassa)
        End If

        Dim SQLTPServer As New TPCommonDB.MSSqlServer
        SQLTPServer.ExecuteNonQuery(SQLQuery, _DBConn)

    End Sub

    ''' <summary>
    ''' Sets the product layout column, which Count compares against -1 for the Prodotto type.
    ''' </summary>
    Public Sub UpdIDLayoutEtichettaProdottoStampare(ByVal IDArt As Integer, ByVal IDLayoutEtichetta As Integer)

        'punta sulla tabella base
        Dim SQLQuery As String = String.Format("UPDATE Articolo SET IDLayoutEtichettaProdottoStampare = {0} WHERE IDArt = {1}", IDLayoutEtichetta, IDArt)
        Dim SQLTPServer As New TPCommonDB.MSSqlServer
        SQLTPServer.ExecuteNonQuery(SQLQuery, _DBConn)

    End Sub


    ''' <summary>
    ''' Builds SELECT &lt;fields&gt; FROM the queue view, using * when Fields is Nothing or empty.
    ''' Filter and Sort are appended as raw SQL after WHERE and ORDER BY, so they must be given
    ''' without those keywords; whitespace-only values are ignored. Example: ({"IDArt","Codice"},
    ''' "FLInOfferta = 1", "Codice") gives SELECT IDArt,Codice FROM
    ''' viewArticolo_Etichette_CodaStampa WHERE FLInOfferta = 1 ORDER BY Codice.
    ''' </summary>
    Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable

        Dim SQLQuery As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQLQuery = String.Format(SQLQuery, "*", ViewName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), ViewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery = SQLQuery & " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQLQuery = SQLQuery & " ORDER BY " & Sort

        'Esegue la query e torna i dati
        Dim SQLTPServer As New TPCommonDB.MSSqlServer

        ' The five ID column names are passed to GetDataTable together with the query.
        Return SQLTPServer.GetDataTable(SQLQuery, _DBConn, {TableField_IDArt, TableField_IDArtCodCassa, TableField_IDArtCodBilancia, TableField_IDOffertaDettaglio, TableField_IDLayoutEtichettaStampare})

    End Function

    Public Sub ResetFlagStampaEtichetteScaffale(ByVal IDArt As Integer)

        'punta solo sulla tabella articolo (caso prodotto a peso/pezzo singolo)
        Dim SQLTPServer As New TPCommonDB.MSSqlServer
        ' Writes layout -1 and count 0, the values Count treats as not queued, and also clears the
        ' causale, terminal and ordering columns. Only the Articolo row is touched; codice cassa
        ' rows need ResetFlagStampaEtichetteScaffaleCodiceCassa.
        Dim SQLQuery As String = "UPDATE Articolo SET IDLayoutEtichettaStampare = -1, NumEtichetteStampare = 0, CodCausaleEtichetteStampare = '00000000000000000000', EtichetteCodTerm= '', OrdEtichetteFlussoTerm = 0 WHERE IDArt = {0}"
        SQLTPServer.ExecuteNonQuery(String.Format(SQLQuery, IDArt), _DBConn)

    End Sub

    Public Sub ResetFlagStampaEtichetteProdotto(ByVal IDArt As Integer)

        'punta solo sulla tabella articolo (caso articolo venduto al commerciante)
        Dim SQLTPServer As New TPCommonDB.MSSqlServer
        ' Clears the product layout and count, plus the same OrdEtichetteFlussoTerm column the
        ' shelf reset clears. Resetting either label type therefore zeroes that column for the
        ' article.
        Dim SQLQuery As String = "UPDATE Articolo SET IDLayoutEtichettaProdottoStampare = -1, NumEtichetteProdottoStampare = 0, OrdEtichetteFlussoTerm = 0 WHERE IDArt = {0}"
        SQLTPServer.ExecuteNonQuery(String.Format(SQLQuery, IDArt), _DBConn)

    End Sub

    Public Sub ResetFlagStampaEtichetteScaffaleCodiceCassa(ByVal IDArtCodCassa As Integer)

        Dim SQLTPServer As New TPCommonDB.MSSqlServer
        ' Only layout and count are reset on the codice cassa row; no causale, terminal or
        ' ordering column is written here.
        Dim SQLQuery As String = "UPDATE Articolo_CodiciCassa SET IDLayoutEtichettaStampare = -1, NumEtichetteStampare = 0 WHERE IDArtCodCassa = {0}"
        SQLTPServer.ExecuteNonQuery(String.Format(SQLQuery, IDArtCodCassa), _DBConn)

    End Sub

    ''' <summary>
    ''' Counts queued rows using the conditions the reset methods undo. For Scaffale the two tables
    ''' are counted separately and summed, so 4 articles and 2 codici cassa give 6. For Prodotto
    ''' only the product columns of Articolo are checked. Any other enum value leaves NumRecord at
    ''' 0.
    ''' </summary>
    Public Function Count(ByVal TipoEtichetta As TipoEtichetta) As Integer

        Dim SQLTPServer As New TPCommonDB.MSSqlServer
        Dim SQLQuery As String
        Dim NumRecord As Integer

        Select Case TipoEtichetta
            Case TipoEtichetta.Scaffale
                SQLQuery = String.Format("SELECT COUNT(*) FROM Articolo WHERE IDLayoutEtichettaStampare <> -1 AND NumEtichetteStampare <> 0")
                NumRecord = SQLTPServer.ExecuteScalar(SQLQuery, _DBConn)
                SQLQuery = String.Format("SELECT COUNT(*) FROM Articolo_CodiciCassa WHERE IDLayoutEtichettaStampare <> -1 AND NumEtichetteStampare <> 0")
                NumRecord = NumRecord + SQLTPServer.ExecuteScalar(SQLQuery, _DBConn)
            Case TipoEtichetta.Prodotto
                SQLQuery = String.Format("SELECT COUNT(*) FROM Articolo WHERE IDLayoutEtichettaProdottoStampare <> -1 AND NumEtichetteProdottoStampare <> 0")
                NumRecord = SQLTPServer.ExecuteScalar(SQLQuery, _DBConn)
        End Select

        Return NumRecord

    End Function

#Region " Offerta "

    ''' <summary>
    ''' Returns Nothing, not an empty table, when no offer IDs are given, so callers must check for
    ''' Nothing. Otherwise the IDs are joined into one comma-separated parameter, e.g. {"12","15"}
    ''' becomes "12,15". The reader returned by the stored procedure is then loaded into a new
    ''' DataTable.
    ''' </summary>
    Public Function ItemListOfferta(ByVal IDOffertaTestate() As String) As DataTable

        If IDOffertaTestate Is Nothing OrElse IDOffertaTestate.Length.Equals(0) Then Return Nothing

        Dim SPInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspRptStampaEtichetteOfferta")
        SPInfo.ParametersName = {"@IDOffertaTestate"}
        SPInfo.ParametersValue = {String.Join(",", IDOffertaTestate)}
        Dim SQLTPServer As New TPCommonDB.MSSqlServer
        Dim SQLReader As SqlDataReader = SQLTPServer.ExecStoredProcedure(SPInfo, _DBConn, TPCommonDB.MSSqlServer.ReturnValueType.SQLReader, 360)
        Dim DT As New DataTable
        DT.Load(SQLReader)

        Return DT

    End Function

#End Region

#End Region

#Region "Constructor"
    ''' <summary>
    ''' The shared connection is opened right away, so a failure to connect surfaces here rather
    ''' than in a later method call.
    ''' </summary>
    Public Sub New(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)

        _DBParams = DBParams

        Dim SQLServer As New TPCommonDB.MSSqlServer
        _DBConn = SQLServer.OpenDBConn(_DBParams, 400)

    End Sub
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue turns a second Dispose into a no-op. The connection is closed only when
        ' disposing is True, which is what Dispose() passes.
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    ' Because the field is cleared, any method called after Dispose hands Nothing
                    ' as the connection.
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
