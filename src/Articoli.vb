Imports TPCommonDB
Imports TPCommonDB.MSSqlServer
Imports System.Data.SqlClient
Imports TPCommon

Public Class Articoli
    Implements IDisposable

#Region "Variabili di classe"

#Region "Proprieta DB"
    ''' <summary>
    ''' The one SQL Server connection that every query and stored-procedure call in this class runs
    ''' on. The constructor opens it once and Dispose closes it, disposes it and sets it back to
    ''' Nothing, so any call made after Dispose hands Nothing to the MSSqlServer helpers. Each
    ''' reader opened on it by GetItem, GetItemIDs, GetIDArtByAllCode and GetPageIDs is closed
    ''' before its method returns normally.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing
#End Region

#End Region

#Region "Exposed structure"
    ''' <summary>
    ''' In-memory image of one article, filled from the view by GetItem and sent field by field to
    ''' uspInsArt and uspUpdArt by AddItem and UpdItem. Being a Structure, it is copied on every
    ''' assignment and ByVal call; AddItem and UpdItem take it ByRef so that the ID and TimeStamp
    ''' they write back reach the caller's own variable. The fields from InOfferta down are filled
    ''' only from joined view columns and are sent to neither procedure.
    ''' </summary>
    Public Structure Articolo
        Public ID As Integer
        Public CodStato As CodStato
        Public Codice As String
        Public Descrizione As String
        Public DescrBreve As String
        Public CodTipoVendArt As TipoVendArt
        Public IDGruppoArt As Integer
        Public IDCategoria As Integer
        Public IDClasse As Integer
        Public IDSottoClasse As Integer
        Public IDAliquotaIVA As Integer
        Public IDUnitaMisuraConf As Integer
        Public IDUnitaMisuraAcq As Integer
        Public FLEvidenziaDocAcq As Boolean
        Public PezziImballo As Integer
        Public IDRepartoCassa As Integer
        Public IDProduttore As Integer
        Public CodPosizionamento As Posizionamento
        Public CodStagionalita As Stagionalita
        Public IDProvenienza As Integer
        Public IDComposizione As Integer
        Public Nota As String
        Public QtaConf As Decimal
        Public PathImmagine As String
        Public FLImgToEComm As Boolean
        Public DescrEtichettaRiga1 As String
        Public DescrEtichettaRiga2 As String
        Public IDLayoutEtichettaStandard As Integer
        Public IDLayoutEtichettaOfferta As Integer
        Public IDLayoutEtichettaProdotto As Integer
        Public NumEtichetteStandard As Byte
        Public NumEtichetteOfferta As Byte
        Public OrdEtichetteFlussoTerm As Integer
        Public IDLayoutEtichettaStampare As Integer
        Public NumEtichetteStampare As Byte
        Public IDLayoutEtichettaProdottoStampare As Integer
        Public NumEtichetteProdottoStampare As Integer
        Public OpzioniVendita_CodImpostaPrezzo As OpzioniVendita_TipoImpostaPrezzo
        Public OpzioniVendita_CodImpostaQuantita As OpzioniVendita_TipoImpostaQuantita
        Public OpzioniVendita_ResoConsentito As Boolean
        Public OpzioniVendita_ScontiSubtotale As Boolean
        Public OpzioniVendita_Scontabile As Boolean
        Public OpzioniVendita_ObbligoCodiceAccessorio As Boolean
        Public OpzioniVendita_FinalizzaScontrino As Boolean
        Public OpzioniVendita_VerQtaResidua As Boolean
        Public EComm_FLAttivo As Boolean
        Public EComm_QtaSaleWarning As Decimal
        Public EComm_QtaSaleRemove As Decimal
        Public EComm_Descrizione As String
        Public EComm_DescrEstesa As String
        Public QRCode As String
        Public FLAbilitaGestLotti As Boolean
        Public FLAutoGenLotto As Boolean
        Public CodTipoLotto As ArticoloStoricoLotti.Tipo
        Public PrefissoLotto As String
        Public GGConservazioneLotto As Short
        Public GGConservazioneLottoATM As Short
        Public IDLayoutEtichettaLotto As Integer
        Public IngredientiRiga1 As String
        Public IngredientiRiga2 As String
        Public IngredientiRiga3 As String
        Public IngredientiRiga4 As String
        Public IngredientiRiga5 As String
        Public IngredientiRiga6 As String
        Public IngredientiRiga7 As String
        Public IngredientiRiga8 As String
        Public IngredientiRiga9 As String
        Public IngredientiRiga10 As String
        Public AllergeniRiga1 As String
        Public AllergeniRiga2 As String
        Public AllergeniRiga3 As String
        Public AllergeniRiga4 As String
        Public AllergeniRiga5 As String
        Public HoReCaCodTipoArt As HoReCaTipoArt
        Public HoReCaCodiceVariante As Short
        Public HoReCaCodTipoVariante As HoReCaTipoVar
        Public HoReCaVarianteIncremento As Decimal
        Public HoReCaVarianteDecremento As Decimal
        Public HoReCaHoReCaPreferiti As Boolean
        ''' <summary>
        ''' Row version read from the TimeStampCol column and kept as a raw Object. AddItem and
        ''' UpdItem overwrite it with the value the procedure returns, while UpdItem and DelItem
        ''' send it back as the version the caller last saw, so the struct must carry the value from
        ''' its latest read or write before the next update or delete.
        ''' </summary>
        Public TimeStamp As Object
        ''' <summary>
        ''' From here down the fields come from columns the view joins in (CodRepartoCassa,
        ''' DescrCategoria, AliquotaIVA, DescrStato, UltimoCodiceCassa, HasDiBa and the rest).
        ''' GetItem fills them and Item2DataRow copies part of them into a grid row, but neither
        ''' insert nor update sends them, so changing them in the struct has no effect on the
        ''' database.
        ''' </summary>
        Public InOfferta As Boolean
        Public CodRepartoCassa As String
        Public DescrRepartoCassa As String
        Public CodCategoria As String
        Public DescrCategoria As String
        Public CodClasse As String
        Public DescrClasse As String
        Public CodSottoClasse As String
        Public DescrSottoClasse As String
        Public CodUnitaMisura As String
        Public SiglaUnitaMisura As String
        Public AliquotaIVA As Decimal
        Public DescrStato As String
        Public UltimoCodiceCassa As String
        Public DataUltimaVenditaCasse As Date
        Public HasDiBa As Boolean

        ''' <summary>
        ''' Imposta la struttura ai propri valori di default
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub SetDefault()
            ' An ID of -1 marks a reference as not chosen. CheckItem tests IDUnitaMisuraConf,
            ' IDAliquotaIVA, IDRepartoCassa and, when asked, IDCategoria against exactly -1, and
            ' an article ID of -1 makes CheckUniqueItemCod compare the code against every row
            ' instead of excluding the article's own row. GetItem also relies on this: when no row
            ' is found it returns a struct whose ID is still -1.
            Me.ID = -1
            Me.CodStato = CodStato.Nessuno
            Me.Codice = String.Empty
            Me.Descrizione = String.Empty
            Me.DescrBreve = String.Empty
            Me.CodTipoVendArt = TipoVendArt.Corpo
            Me.IDGruppoArt = -1
            Me.IDCategoria = -1
            Me.IDClasse = -1
            Me.IDSottoClasse = -1
            Me.IDAliquotaIVA = -1
            Me.IDUnitaMisuraConf = -1
            Me.IDUnitaMisuraAcq = -1
            Me.FLEvidenziaDocAcq = False
            ' Among the quantity and label-count fields, PezziImballo, QtaConf and
            ' NumEtichetteStandard default to 1, while NumEtichetteOfferta, NumEtichetteStampare
            ' and NumEtichetteProdottoStampare default to 0.
            Me.PezziImballo = 1
            Me.IDRepartoCassa = -1
            Me.IDProduttore = -1
            Me.CodPosizionamento = Articoli.Posizionamento.Nessuno
            Me.CodStagionalita = Articoli.Stagionalita.Nessuno
            Me.IDProvenienza = -1
            Me.IDComposizione = -1
            Me.Nota = String.Empty
            Me.QtaConf = 1
            Me.PathImmagine = String.Empty
            Me.FLImgToEComm = False
            Me.DescrEtichettaRiga1 = String.Empty
            Me.DescrEtichettaRiga2 = String.Empty
            Me.IDLayoutEtichettaStandard = -1
            Me.IDLayoutEtichettaOfferta = -1
            Me.IDLayoutEtichettaProdotto = -1
            Me.NumEtichetteStandard = 1
            Me.NumEtichetteOfferta = 0
            Me.OrdEtichetteFlussoTerm = 0
            Me.IDLayoutEtichettaStampare = -1
            Me.NumEtichetteStampare = 0
            Me.IDLayoutEtichettaProdottoStampare = -1
            Me.NumEtichetteProdottoStampare = 0
            ' Nothing here means the struct has no row version yet; AddItem sends Nothing for
            ' @TimeStampCol in any case and then stores the value the procedure returns.
            Me.TimeStamp = Nothing
            Me.InOfferta = False
            Me.CodRepartoCassa = String.Empty
            Me.DescrRepartoCassa = String.Empty
            Me.CodCategoria = String.Empty
            Me.DescrCategoria = String.Empty
            Me.CodClasse = String.Empty
            Me.DescrClasse = String.Empty
            Me.CodSottoClasse = String.Empty
            Me.DescrSottoClasse = String.Empty
            Me.CodUnitaMisura = String.Empty
            Me.SiglaUnitaMisura = String.Empty
            Me.AliquotaIVA = 0
            Me.DescrStato = String.Empty
            ' Sale-option defaults: price and quantity entry both Consentita (3), ResoConsentito,
            ' ScontiSubtotale and Scontabile on, the other three options off.
            Me.OpzioniVendita_CodImpostaPrezzo = Articoli.OpzioniVendita_TipoImpostaPrezzo.Consentita
            Me.OpzioniVendita_CodImpostaQuantita = Articoli.OpzioniVendita_TipoImpostaQuantita.Consentita
            Me.OpzioniVendita_ResoConsentito = True
            Me.OpzioniVendita_ScontiSubtotale = True
            Me.OpzioniVendita_Scontabile = True
            Me.OpzioniVendita_ObbligoCodiceAccessorio = False
            Me.OpzioniVendita_FinalizzaScontrino = False
            Me.OpzioniVendita_VerQtaResidua = False
            Me.EComm_FLAttivo = False
            ' Assigning Nothing to a Decimal stores 0D, and assigning it to the Short
            ' HoReCaCodiceVariante further down stores 0, so these fields start at zero rather
            ' than at an empty value.
            Me.EComm_QtaSaleWarning = Nothing
            Me.EComm_QtaSaleRemove = Nothing
            Me.EComm_Descrizione = String.Empty
            Me.EComm_DescrEstesa = String.Empty
            Me.QRCode = String.Empty
            Me.FLAbilitaGestLotti = False
            Me.FLAutoGenLotto = False
            ' CodTipoLotto uses an enum declared on ArticoloStoricoLotti, outside this class. Both
            ' lot flags default to False, so CheckItem skips the two lot-day checks for an
            ' untouched default item.
            Me.CodTipoLotto = ArticoloStoricoLotti.Tipo.Altro
            Me.PrefissoLotto = String.Empty
            Me.GGConservazioneLotto = 0
            Me.GGConservazioneLottoATM = 0
            Me.IDLayoutEtichettaLotto = -1
            Me.IngredientiRiga1 = String.Empty
            Me.IngredientiRiga2 = String.Empty
            Me.IngredientiRiga3 = String.Empty
            Me.IngredientiRiga4 = String.Empty
            Me.IngredientiRiga5 = String.Empty
            Me.IngredientiRiga6 = String.Empty
            Me.IngredientiRiga7 = String.Empty
            Me.IngredientiRiga8 = String.Empty
            Me.IngredientiRiga9 = String.Empty
            Me.IngredientiRiga10 = String.Empty
            Me.AllergeniRiga1 = String.Empty
            Me.AllergeniRiga2 = String.Empty
            Me.AllergeniRiga3 = String.Empty
            Me.AllergeniRiga4 = String.Empty
            Me.AllergeniRiga5 = String.Empty
            Me.HoReCaCodTipoArt = HoReCaTipoArt.Nessuno
            Me.HoReCaCodiceVariante = Nothing
            Me.HoReCaCodTipoVariante = HoReCaTipoVar.Nessuno
            Me.HoReCaVarianteIncremento = 0
            Me.HoReCaVarianteDecremento = 0
            Me.HoReCaHoReCaPreferiti = False
            Me.UltimoCodiceCassa = String.Empty
            ' A default struct carries 1 January 1900 here, not Date.MinValue; GetItem replaces it
            ' with the view's value when a row is found.
            Me.DataUltimaVenditaCasse = New DateTime(1900, 1, 1)
            Me.HasDiBa = False
        End Sub

    End Structure
#End Region

#Region "Exposed enums"
    ''' <summary>
    ''' Outcome codes of CheckItem, one per check plus OK. CheckItem returns the first check that
    ''' fails in a fixed order, so a record with several problems reports only the earliest one; the
    ''' values 1 to 10 follow that same order.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK = 0
        CodiceObbligatorio = 1
        CodiceNonUnivoco = 2
        DescrizioneObbligatoria = 3
        UnitaMisuraConfezioneObbligatoria = 4
        AliquotaIVAObbligatoria = 5
        RepartoCassaObbligatorio = 6
        CategoriaObbligatoria = 7
        GGConservazioneLottoZero = 8
        GGConservazioneLottoATMZero = 9
        HoReCaTipoVarianteErrato = 10
    End Enum

    ''' <summary>
    ''' Stored as a Short in the CodStato column and read back with CShort. Writers convert it with
    ''' CType(..., Integer).ToString("D"), so Nuovo travels as the text "4" and DaVerificare as
    ''' "999". The two initial-load routines move articles from Nessuno (0) to Variato (1).
    ''' </summary>
    Public Enum CodStato As Short
        Nessuno = 0
        Variato = 1
        DaCancellare = 2
        Cancellato = 3
        Nuovo = 4
        VarNonApplicata = 98
        VarApplicata = 99
        NonTrattato = 998
        DaVerificare = 999
    End Enum

    ''' <summary>
    ''' CheckItem treats Variante (999) specially: an article of that type must carry an
    ''' HoReCaTipoVar other than Nessuno or the check fails with HoReCaTipoVarianteErrato.
    ''' </summary>
    Public Enum HoReCaTipoArt As Short
        Nessuno = 0
        Standard = 1
        Coperto = 2
        PastoConvenzionato = 3
        BuonoPasto = 4
        PrezzoZero = 5
        Provvisorio = 6
        Macro = 7
        Menu = 8
        Combinazione = 9
        Raggruppamento = 10
        Variante = 999
    End Enum

    Public Enum HoReCaTipoVar As Short
        Nessuno = 0
        Standard = 1
        Preparazione = 2
        PiuPercentuale = 3
        MenoPercentuale = 4
    End Enum

    ''' <summary>
    ''' The two OpzioniVendita enums use 1 to 3 and have no zero member, so a struct made with New
    ''' Articolo instead of SetDefault holds 0 here, which matches no named value, until SetDefault
    ''' sets Consentita.
    ''' </summary>
    Public Enum OpzioniVendita_TipoImpostaPrezzo As Integer
        Obbligata = 1
        Vietata = 2
        Consentita = 3
    End Enum

    Public Enum OpzioniVendita_TipoImpostaQuantita As Integer
        Obbligata = 1
        Vietata = 2
        Consentita = 3
    End Enum

    ''' <summary>
    ''' Read in GetItem through CInt and cast, and written as numeric text; a stored value outside 0
    ''' to 7 survives as an unnamed enum value.
    ''' </summary>
    Public Enum Posizionamento As Integer
        Nessuno = 0
        Premium = 1
        Leader = 2
        CoLeader = 3
        PrimoPrezzo = 4
        Marchio = 5
        PrivateLabel = 6
        MarcaCommerciale = 7
    End Enum

    Public Enum Stagionalita As Integer
        Nessuno = 0
        AutunnoInverno = 1
        PrimaveraEstate = 2
        Scolastico = 3
        Natalizio = 4
        Epifania = 5
        Carnevale = 6
        Pasquale = 7
        SanValentino = 8
        Halloween = 9
        FestaMamma = 10
        FestaDonna = 11
    End Enum

    ''' <summary>
    ''' Selects the column GetPageIDs numbers rows by: Codice (1) orders by the Codice column,
    ''' Descrizione (2) by the Descrizione column.
    ''' </summary>
    Public Enum TipoOrdinamentoElencoPaginato As Integer
        Codice = 1
        Descrizione = 2
    End Enum

    ''' <summary>
    ''' Stored as a Short; the members start at 1 and SetDefault picks Corpo.
    ''' </summary>
    Public Enum TipoVendArt As Short
        Corpo = 1
        Misura_Peso = 2
        Misura_Lunghezza = 3
        Misura_Volume = 4
    End Enum
#End Region

#Region "Exposed constants"
    ''' <summary>
    ''' Writes, counts and ID lookups go to the base table named here, while GetItem, ItemList and
    ''' ItemListSchema read the view, which adds the joined columns such as DescrCategoria and
    ''' HasDiBa. Several methods write "Articolo" or "viewArticolo" as literal text instead of using
    ''' these constants, so renaming the table or view means editing those strings as well.
    ''' </summary>
    Public Const TableName As String = "Articolo"
    Public Const ViewName As String = "viewArticolo"

    Public Const TableField_ID As String = "IDArt"
    Public Const TableField_CodStato As String = "CodStato"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_DescrBreve As String = "DescrBreve"
    Public Const TableField_IDGruppoArt As String = "IDGruppoArt"
    Public Const TableField_IDCategoria As String = "IDCategoria"
    Public Const TableField_IDClasse As String = "IDClasse"
    Public Const TableField_IDSottoClasse As String = "IDSottoClasse"
    Public Const TableField_IDAliquotaIVA As String = "IDAliquotaIVA"
    Public Const TableField_IDUnitaMisuraConf As String = "IDUnitaMisuraConf"
    Public Const TableField_IDUnitaMisuraAcq As String = "IDUnitaMisuraAcq"
    Public Const TableField_FLEvidenziaDocAcq As String = "FLEvidenziaDocAcq"
    Public Const TableField_PezziImballo As String = "PezziImballo"
    Public Const TableField_IDRepartoCassa As String = "IDRepartoCassa"
    Public Const TableField_IDProduttore As String = "IDProduttore"
    Public Const TableField_IDProvenienza As String = "IDProvenienza"
    Public Const TableField_IDComposizione As String = "IDComposizione"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_QtaConf As String = "QtaConf"
    Public Const TableField_CodTipoVendArt As String = "CodTipoVendArt"
    Public Const TableField_PathImmagine As String = "PathImmagine"
    Public Const TableField_FLImgToEComm As String = "FLImgToEComm"
    Public Const TableField_DescrEtichettaRiga1 As String = "DescrEtichettaRiga1"
    Public Const TableField_DescrEtichettaRiga2 As String = "DescrEtichettaRiga2"
    Public Const TableField_IDLayoutEtichettaStandard As String = "IDLayoutEtichettaStandard"
    Public Const TableField_IDLayoutEtichettaOfferta As String = "IDLayoutEtichettaOfferta"
    Public Const TableField_IDLayoutEtichettaProdotto As String = "IDLayoutEtichettaProdotto"
    Public Const TableField_NumEtichetteStandard As String = "NumEtichetteStandard"
    Public Const TableField_NumEtichetteOfferta As String = "NumEtichetteOfferta"
    Public Const TableField_OrdEtichetteFlussoTerm As String = "OrdEtichetteFlussoTerm"
    Public Const TableField_IDLayoutEtichettaStampare As String = "IDLayoutEtichettaStampare"
    Public Const TableField_NumEtichetteStampare As String = "NumEtichetteStampare"
    Public Const TableField_IDLayoutEtichettaProdottoStampare As String = "IDLayoutEtichettaProdottoStampare"
    Public Const TableField_NumEtichetteProdottoStampare As String = "NumEtichetteProdottoStampare"
    Public Const TableField_OpzioniVendita_CodImpostaPrezzo As String = "OpzioniVendita_CodImpostaPrezzo"
    Public Const TableField_OpzioniVendita_CodImpostaQuantita As String = "OpzioniVendita_CodImpostaQuantita"
    Public Const TableField_OpzioniVendita_ResoConsentito As String = "OpzioniVendita_ResoConsentito"
    Public Const TableField_OpzioniVendita_ScontiSubtotale As String = "OpzioniVendita_ScontiSubtotale"
    Public Const TableField_OpzioniVendita_Scontabile As String = "OpzioniVendita_Scontabile"
    Public Const TableField_OpzioniVendita_ObbligoCodiceAccessorio As String = "OpzioniVendita_ObbligoCodiceAccessorio"
    Public Const TableField_OpzioniVendita_FinalizzaScontrino As String = "OpzioniVendita_FinalizzaScontrino"
    Public Const TableField_OpzioniVendita_VerQtaResidua As String = "OpzioniVendita_VerQtaResidua"
    Public Const TableField_CodAliquotaIVA As String = "CodAliquotaIVA"
    Public Const TableField_CodGruppoArticoli As String = "CodGruppoArticoli"
    Public Const TableField_UltimoCodiceCassa As String = "UltimoCodiceCassa"
    Public Const TableField_EComm_FLAttivo As String = "EComm_FLAttivo"
    Public Const TableField_EComm_QtaSaleWarning As String = "EComm_QtaSaleWarning"
    Public Const TableField_EComm_QtaSaleRemove As String = "EComm_QtaSaleRemove"
    Public Const TableField_EComm_Descrizione As String = "EComm_Descrizione"
    Public Const TableField_EComm_DescrEstesa As String = "EComm_DescrEstesa"
    Public Const TableField_QRCode As String = "QRCode"
    Public Const TableField_FLAbilitaGestLotti As String = "FLAbilitaGestLotti"
    Public Const TableField_FLAutoGenLotto As String = "FLAutoGenLotto"
    Public Const TableField_CodTipoLotto As String = "CodTipoLotto"
    Public Const TableField_PrefissoLotti As String = "PrefissoLotti"
    Public Const TableField_IngredientiRiga1 As String = "IngredientiRiga1"
    Public Const TableField_IngredientiRiga2 As String = "IngredientiRiga2"
    Public Const TableField_IngredientiRiga3 As String = "IngredientiRiga3"
    Public Const TableField_IngredientiRiga4 As String = "IngredientiRiga4"
    Public Const TableField_IngredientiRiga5 As String = "IngredientiRiga5"
    Public Const TableField_IngredientiRiga6 As String = "IngredientiRiga6"
    Public Const TableField_IngredientiRiga7 As String = "IngredientiRiga7"
    Public Const TableField_IngredientiRiga8 As String = "IngredientiRiga8"
    Public Const TableField_IngredientiRiga9 As String = "IngredientiRiga9"
    Public Const TableField_IngredientiRiga10 As String = "IngredientiRiga10"
    Public Const TableField_AllergeniRiga1 As String = "AllergeniRiga1"
    Public Const TableField_AllergeniRiga2 As String = "AllergeniRiga2"
    Public Const TableField_AllergeniRiga3 As String = "AllergeniRiga3"
    Public Const TableField_AllergeniRiga4 As String = "AllergeniRiga4"
    Public Const TableField_AllergeniRiga5 As String = "AllergeniRiga5"
    ''' <summary>
    ''' GGScadenzaLotto and GGScadenzaLottoATM are the columns behind the struct fields
    ''' GGConservazioneLotto and GGConservazioneLottoATM; the insert and update procedures take them
    ''' under the column names.
    ''' </summary>
    Public Const TableField_GGScadenzaLotto As String = "GGScadenzaLotto"
    Public Const TableField_GGScadenzaLottoATM As String = "GGScadenzaLottoATM"
    Public Const TableField_IDLayoutEtichettaLotto As String = "IDLayoutEtichettaLotto"
    Public Const TableField_HoReCaCodTipoArt As String = "HoReCaCodTipoArt"
    Public Const TableField_HoReCaCodiceVariante As String = "HoReCaCodiceVariante"
    Public Const TableField_HoReCaCodTipoVariante As String = "HoReCaCodTipoVariante"
    Public Const TableField_HoReCaVarianteIncremento As String = "HoReCaVarianteIncremento"
    Public Const TableField_HoReCaVarianteDecremento As String = "HoReCaVarianteDecremento"
    Public Const TableField_HoReCaHoReCaPreferiti As String = "HoReCaHoReCaPreferiti"
    ''' <summary>
    ''' Column holding the row version; GetItem copies it into Articolo.TimeStamp and Item2DataRow
    ''' writes that value back into a grid row.
    ''' </summary>
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_FLInOfferta As String = "FLInOfferta"
    Public Const TableField_DescrCategoria As String = "DescrCategoria"
    Public Const TableField_DescrClasse As String = "DescrClasse"
    Public Const TableField_DescrSottoClasse As String = "DescrSottoClasse"
    Public Const TableField_AliquotaIVA As String = "AliquotaIVA"
    ''' <summary>
    ''' UnitaMisuraConf is the column GetItem reads into SiglaUnitaMisura and CodUnitaMisuraConf the
    ''' one read into CodUnitaMisura; Item2DataRow fills both from the unit table's Sigla and Codice
    ''' columns.
    ''' </summary>
    Public Const TableField_UnitaMisuraConf As String = "UnitaMisuraConf"
    Public Const TableField_DescrRepartoCassa As String = "DescrRepartoCassa"
    Public Const TableField_DescrProduttore As String = "DescrProduttore"
    Public Const TableField_CodPosizionamento As String = "CodPosizionamento"
    Public Const TableField_CodStagionalita As String = "CodStagionalita"
    Public Const TableField_CodRepartoCassa As String = "CodRepartoCassa"
    Public Const TableField_CodCategoria As String = "CodCategoria"
    Public Const TableField_CodClasse As String = "CodClasse"
    Public Const TableField_CodSottoClasse As String = "CodSottoClasse"
    Public Const TableField_CodUnitaMisura As String = "CodUnitaMisura"
    Public Const TableField_CodUnitaMisuraConf As String = "CodUnitaMisuraConf"
    Public Const TableField_CodProduttore As String = "CodProduttore"
    Public Const TableField_CodiceCassa As String = "CodiceCassa"
    Public Const TableField_PrezzoAcq As String = "PrezzoAcq"
    Public Const TableField_PrezzoVend As String = "PrezzoVend"
    Public Const TableField_PrezzoVendIvato As String = "PrezzoVendIvato"
    Public Const TableField_PrezzoVend2 As String = "PrezzoVend2"
    Public Const TableField_PrezzoVendIvato2 As String = "PrezzoVendIvato2"
    Public Const TableField_PrezzoVend3 As String = "PrezzoVend3"
    Public Const TableField_PrezzoVendIvato3 As String = "PrezzoVendIvato3"
    Public Const TableField_PrezzoVend4 As String = "PrezzoVend4"
    Public Const TableField_PrezzoVendIvato4 As String = "PrezzoVendIvato4"
    Public Const TableField_PrezzoVend5 As String = "PrezzoVend5"
    Public Const TableField_PrezzoVendIvato5 As String = "PrezzoVendIvato5"
    Public Const TableField_CodStatoAssortimento As String = "CodStatoAssortimento"
    Public Const TableField_DescrStato As String = "DescrStato"
    Public Const TableField_CodiceLayoutEtichettaStandard As String = "CodiceLayoutEtichettaStandard"
    Public Const TableField_CodiceLayoutEtichettaOfferta As String = "CodiceLayoutEtichettaOfferta"
    Public Const TableField_CodiceLayoutEtichettaProdotto As String = "CodiceLayoutEtichettaProdotto"
    Public Const TableField_QtaGiacenza As String = "QtaGiacenza"
    Public Const TableField_QtaMisuraGiacenza As String = "QtaMisuraGiacenza"
    Public Const TableField_QtaImpegnata As String = "QtaImpegnata"
    Public Const TableField_QtaMisuraImpegnata As String = "QtaMisuraImpegnata"
    Public Const TableField_CodUnitaMisuraAcq As String = "CodUnitaMisuraAcq"
    Public Const TableField_UnitaMisuraAcq As String = "UnitaMisuraAcq"
    Public Const TableField_DescrGruppoArticoli As String = "DescrGruppoArticoli"
    Public Const TableField_HasDiBa As String = "HasDiBa"
    Public Const TableField_CodProvenienza As String = "CodProvenienza"
    Public Const TableField_CodComposizione As String = "CodComposizione"
    Public Const TableField_DataUltimaVenditaCasse As String = "DataUltimaVenditaCasse"
    Public Const TableField_EComm_DataUltimoUpdMov As String = "EComm_DataUltimoUpdMov"
#End Region

#Region "Exposed methods"

#Region "Routine di appoggio"
    ''' <summary>
    ''' Controlla se esiste già un articolo con lo stesso codice
    ''' </summary>
    ''' <param name="Codice">Codice da verificare</param>
    ''' <param name="ItemID">ID Articolo relativo al codice: e' il valore di esclusione, ovvero non viene conteggiato nella verifica</param>
    ''' <returns>True: non esistono codici doppi - articolo univoco; False: codice già esistente - non univoco</returns>
    ''' <remarks></remarks>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Integer) As Boolean
        ' Decides whether a code is still free by counting Articolo rows that hold it. For an
        ' unsaved item (ItemID -1) every row counts; otherwise the item's own row is excluded, so
        ' re-saving an article with its unchanged code does not flag that code as a duplicate.
        ' Codice must not be Nothing, since Trim is called on it.
        Dim SQLString As String
        Dim SQLServer As MSSqlServer
        Dim Result As Boolean

        If (ItemID.Equals(-1)) Then
            ' The code is trimmed and each single quote doubled before it goes inside the quoted
            ' literal, so "AB'1 " becomes 'AB''1'.
            SQLString = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", TableName, Codice.Trim.Replace("'", "''"))
        Else
            ' Same count with the item's own IDArt excluded; for ItemID 12 the condition reads
            ' "IDArt <> 12 AND Codice = '...'".
            SQLString = String.Format("SELECT COUNT(*) FROM {0} WHERE IDArt <> {1} AND Codice = '{2}'", TableName, ItemID, Codice.Trim.Replace("'", "''"))
        End If

        SQLServer = New MSSqlServer()

        ' CInt of the COUNT(*) result; True only when no other row holds the code, so a count of 1
        ' or more returns False.
        Result = (CInt(SQLServer.ExecuteScalar(SQLString, _DBConn)) = 0)

        Return Result
    End Function

#End Region

    ''' <summary>
    ''' Restituisce TRUE oppure FALSE se un articolo è presente oppure no
    ''' </summary>
    ''' <param name="IDArt">Identificativo dell'articolo</param>
    ''' <returns></returns>
    Public Function ItemExist(ByVal IDArt As Integer) As Boolean
        Dim SQLString As String
        Dim SQLServer As MSSqlServer
        Dim Result As Boolean

        ' Counts base-table rows with the given IDArt; any non-zero count yields True, and a
        ' missing ID yields False.
        SQLString = String.Format("SELECT COUNT(*) FROM Articolo WHERE IDArt = {0}", IDArt)

        SQLServer = New MSSqlServer()

        Result = Not (CInt(SQLServer.ExecuteScalar(SQLString, _DBConn))).Equals(0)

        Return Result
    End Function

    ''' <summary>
    ''' Recupera l'ID di un articolo presente a partire dal suo codice
    ''' </summary>
    ''' <param name="Codice">Codice articolo</param>
    ''' <returns>ID Articolo oppure -1 se l'articolo non è presente</returns>
    Public Function GetItemID(ByVal Codice As String) As Integer
        Dim SQLString As String
        Dim SQLServer As MSSqlServer
        Dim Risultato As Object

        ' Nothing, empty or whitespace-only codes return -1 at once, with no query.
        If String.IsNullOrWhiteSpace(Codice) Then Return -1

        ' Only single quotes are doubled here; the code is not trimmed. TOP 1 without ORDER BY
        ' means that if two rows share the code, which ID comes back is not fixed by the query.
        SQLString = String.Format("SELECT TOP 1 IDArt FROM Articolo WHERE CODICE = '{0}'", Codice.Replace("'", "''"))

        SQLServer = New MSSqlServer()

        Risultato = SQLServer.ExecuteScalar(SQLString, _DBConn)

        ' A Nothing scalar is mapped to -1, the same value the blank-code case returns.
        If Risultato Is Nothing Then Return -1

        Return CInt(Risultato)
    End Function

    ''' <summary>
    ''' Recupera il codice articolo di un articolo dato un suo ID
    ''' </summary>
    ''' <param name="IDArt">ID dell'articolo</param>
    ''' <returns>Codice Articolo</returns>
    Public Function GetItemCode(ByVal IDArt As Integer) As String
        Dim SQLString As String
        Dim SQLServer As MSSqlServer
        Dim Risultato As Object

        ' Looks up the Codice column for one IDArt in the base table.
        SQLString = String.Format("SELECT TOP 1 Codice FROM Articolo WHERE IDArt = {0}", IDArt)

        SQLServer = New MSSqlServer()

        Risultato = SQLServer.ExecuteScalar(SQLString, _DBConn)

        ' Convert.ToString turns Nothing or DBNull into an empty string, so an ID that matches no
        ' row yields "" instead of an exception; the result is trimmed.
        Return Convert.ToString(Risultato).Trim()
    End Function

    ''' <summary>
    ''' Recupera il codice della variante HoReCa associata ad un articolo dato un suo ID
    ''' </summary>
    ''' <param name="IDArt">ID articolo</param>
    Public Function GetItemHoReCaCodeVariante(ByVal IDArt As Integer) As Short
        Dim SQLString As String
        Dim SQLServer As MSSqlServer

        ' Reads only the HoReCaCodiceVariante column of one article by ID; the scalar is converted
        ' with CShort.
        SQLString = String.Format("SELECT TOP 1 HoReCaCodiceVariante FROM Articolo WHERE IDArt = {0}", IDArt)

        SQLServer = New MSSqlServer()

        Return CShort(SQLServer.ExecuteScalar(SQLString, _DBConn))
    End Function

    ''' <summary>
    ''' Recuper il codice/descrizione del reparto cassa di versamento dell'articolo
    ''' </summary>
    ''' <param name="IDArt"></param>
    ''' <returns></returns>
    Public Function GetItemIDRepartoCassa(ByVal IDArt As Integer) As Integer
        Dim SQLString As String
        Dim SQLServer As MSSqlServer
        Dim Result As Object
        Dim FinalResult As Integer = -1

        ' Returns only the IDRepartoCassa column, not a code or description. FinalResult starts at
        ' -1 and is replaced only when the scalar is not Nothing, so -1 means no value came back.
        SQLString = String.Format("SELECT TOP 1 IDRepartoCassa FROM Articolo WHERE IDArt = {0}", IDArt)

        SQLServer = New MSSqlServer()

        Result = SQLServer.ExecuteScalar(SQLString, _DBConn)

        If Not Result Is Nothing Then
            FinalResult = CInt(Result)
        End If

        Return FinalResult
    End Function

    ''' <summary>
    ''' Recupera i dati di dettaglio per un articolo
    ''' </summary>
    ''' <param name="IDArticolo">ID dell'articolo</param>
    ''' <returns></returns>
    Public Function [GetItem](ByVal IDArticolo As Integer) As Articolo
        Dim SQLString As String
        Dim SQLServer As MSSqlServer
        Dim MSSqlDR As SqlDataReader
        Dim Item As Articolo

        ' Reads every column of the view for one IDArt, including joined columns such as
        ' DescrCategoria, AliquotaIVA and HasDiBa that the insert and update procedures never
        ' receive.
        SQLString = String.Format("SELECT * FROM {0} WHERE IDArt = {1}", ViewName, IDArticolo)

        SQLServer = New MSSqlServer
        ' SingleResult tells the provider that only one result set is expected from the command.
        MSSqlDR = SQLServer.ExecuteReader(SQLString, _DBConn, CommandBehavior.SingleResult, 360)

        ' Assigning Nothing to a Structure resets every field to its type default (0, Nothing,
        ' False); SetDefault then applies the class's own defaults, so when no row matches, the
        ' caller gets a struct whose ID is -1, and that is how not found is signalled.
        Item = Nothing
        Item.SetDefault()

        ' Only the first row is read. Numeric, Boolean and Date columns are converted directly
        ' with CInt, CBool, CDec, CShort, CByte and CDate, so a DBNull in any of them raises
        ' InvalidCastException, while string columns go through ToString, which turns DBNull into
        ' an empty string.
        If MSSqlDR.Read Then
            Item.ID = CInt(MSSqlDR(TableField_ID))
            ' Enum columns are read as Short or Integer and cast, so a stored value outside the
            ' named members (a CodStato of 5, for instance) is kept as an unnamed enum value
            ' rather than rejected.
            Item.CodStato = CType(CShort(MSSqlDR(TableField_CodStato)), CodStato)
            Item.Codice = MSSqlDR(TableField_Codice).ToString
            Item.Descrizione = MSSqlDR(TableField_Descrizione).ToString
            Item.DescrBreve = MSSqlDR(TableField_DescrBreve).ToString
            Item.CodTipoVendArt = CType(CShort(MSSqlDR(TableField_CodTipoVendArt)), TipoVendArt)
            Item.IDGruppoArt = CInt(MSSqlDR(TableField_IDGruppoArt))
            Item.IDCategoria = CInt(MSSqlDR(TableField_IDCategoria))
            Item.IDClasse = CInt(MSSqlDR(TableField_IDClasse))
            Item.IDSottoClasse = CInt(MSSqlDR(TableField_IDSottoClasse))
            Item.IDAliquotaIVA = CInt(MSSqlDR(TableField_IDAliquotaIVA))
            Item.IDUnitaMisuraConf = CInt(MSSqlDR(TableField_IDUnitaMisuraConf))
            Item.IDUnitaMisuraAcq = CInt(MSSqlDR(TableField_IDUnitaMisuraAcq))
            Item.FLEvidenziaDocAcq = CBool(MSSqlDR(TableField_FLEvidenziaDocAcq))
            Item.PezziImballo = CInt(MSSqlDR(TableField_PezziImballo))
            Item.IDRepartoCassa = CInt(MSSqlDR(TableField_IDRepartoCassa))
            Item.IDProduttore = CInt(MSSqlDR(TableField_IDProduttore))
            Item.CodPosizionamento = CType(CInt(MSSqlDR(TableField_CodPosizionamento)), Articoli.Posizionamento)
            Item.CodStagionalita = CType(CInt(MSSqlDR(TableField_CodStagionalita)), Articoli.Stagionalita)
            Item.IDProvenienza = CInt(MSSqlDR(TableField_IDProvenienza))
            Item.IDComposizione = CInt(MSSqlDR(TableField_IDComposizione))
            Item.Nota = MSSqlDR(TableField_Nota).ToString
            Item.QtaConf = CDec(MSSqlDR(TableField_QtaConf))
            Item.PathImmagine = MSSqlDR(TableField_PathImmagine).ToString
            Item.FLImgToEComm = CBool(MSSqlDR(TableField_FLImgToEComm))
            Item.DescrEtichettaRiga1 = MSSqlDR(TableField_DescrEtichettaRiga1).ToString
            Item.DescrEtichettaRiga2 = MSSqlDR(TableField_DescrEtichettaRiga2).ToString
            Item.IDLayoutEtichettaStandard = CInt(MSSqlDR(TableField_IDLayoutEtichettaStandard))
            Item.IDLayoutEtichettaOfferta = CInt(MSSqlDR(TableField_IDLayoutEtichettaOfferta))
            Item.IDLayoutEtichettaProdotto = CInt(MSSqlDR(TableField_IDLayoutEtichettaProdotto))
            ' The label counts are Byte fields, so CByte throws OverflowException if the column
            ' holds a value above 255.
            Item.NumEtichetteStandard = CByte(MSSqlDR(TableField_NumEtichetteStandard))
            Item.NumEtichetteOfferta = CByte(MSSqlDR(TableField_NumEtichetteOfferta))
            Item.OrdEtichetteFlussoTerm = CInt(MSSqlDR(TableField_OrdEtichetteFlussoTerm))
            Item.IDLayoutEtichettaStampare = CInt(MSSqlDR(TableField_IDLayoutEtichettaStampare))
            Item.NumEtichetteStampare = CByte(MSSqlDR(TableField_NumEtichetteStampare))
            Item.IDLayoutEtichettaProdottoStampare = CInt(MSSqlDR(TableField_IDLayoutEtichettaProdottoStampare))
            Item.NumEtichetteProdottoStampare = CInt(MSSqlDR(TableField_NumEtichetteProdottoStampare))
            Item.OpzioniVendita_CodImpostaPrezzo = CType(CInt(MSSqlDR(TableField_OpzioniVendita_CodImpostaPrezzo)), Articoli.OpzioniVendita_TipoImpostaPrezzo)
            Item.OpzioniVendita_CodImpostaQuantita = CType(CInt(MSSqlDR(TableField_OpzioniVendita_CodImpostaQuantita)), Articoli.OpzioniVendita_TipoImpostaQuantita)
            Item.OpzioniVendita_ResoConsentito = CBool(MSSqlDR(TableField_OpzioniVendita_ResoConsentito))
            Item.OpzioniVendita_ScontiSubtotale = CBool(MSSqlDR(TableField_OpzioniVendita_ScontiSubtotale))
            Item.OpzioniVendita_Scontabile = CBool(MSSqlDR(TableField_OpzioniVendita_Scontabile))
            Item.OpzioniVendita_ObbligoCodiceAccessorio = CBool(MSSqlDR(TableField_OpzioniVendita_ObbligoCodiceAccessorio))
            Item.OpzioniVendita_FinalizzaScontrino = CBool(MSSqlDR(TableField_OpzioniVendita_FinalizzaScontrino))
            Item.OpzioniVendita_VerQtaResidua = CBool(MSSqlDR(TableField_OpzioniVendita_VerQtaResidua))
            Item.EComm_FLAttivo = CBool(MSSqlDR(TableField_EComm_FLAttivo))
            Item.EComm_QtaSaleWarning = CDec(MSSqlDR(TableField_EComm_QtaSaleWarning))
            Item.EComm_QtaSaleRemove = CDec(MSSqlDR(TableField_EComm_QtaSaleRemove))
            ' From here through AllergeniRiga5 the text fields are trimmed; Codice, Descrizione
            ' and the other text fields above, and the joined code and description fields further
            ' down, are taken as stored.
            Item.EComm_Descrizione = MSSqlDR(TableField_EComm_Descrizione).ToString.Trim
            Item.EComm_DescrEstesa = MSSqlDR(TableField_EComm_DescrEstesa).ToString.Trim
            Item.QRCode = MSSqlDR(TableField_QRCode).ToString.Trim
            Item.FLAbilitaGestLotti = CBool(MSSqlDR(TableField_FLAbilitaGestLotti))
            Item.FLAutoGenLotto = CBool(MSSqlDR(TableField_FLAutoGenLotto))
            Item.CodTipoLotto = CType(CShort(MSSqlDR(TableField_CodTipoLotto)), ArticoloStoricoLotti.Tipo)
            Item.PrefissoLotto = MSSqlDR(TableField_PrefissoLotti).ToString.Trim
            ' The two lot day counts come from the GGScadenzaLotto and GGScadenzaLottoATM columns,
            ' not from columns named after the struct fields.
            Item.GGConservazioneLotto = CShort(MSSqlDR(TableField_GGScadenzaLotto))
            Item.GGConservazioneLottoATM = CShort(MSSqlDR(TableField_GGScadenzaLottoATM))
            Item.IDLayoutEtichettaLotto = CInt(MSSqlDR(TableField_IDLayoutEtichettaLotto))
            Item.IngredientiRiga1 = MSSqlDR(TableField_IngredientiRiga1).ToString.Trim
            Item.IngredientiRiga2 = MSSqlDR(TableField_IngredientiRiga2).ToString.Trim
            Item.IngredientiRiga3 = MSSqlDR(TableField_IngredientiRiga3).ToString.Trim
            Item.IngredientiRiga4 = MSSqlDR(TableField_IngredientiRiga4).ToString.Trim
            Item.IngredientiRiga5 = MSSqlDR(TableField_IngredientiRiga5).ToString.Trim
            Item.IngredientiRiga6 = MSSqlDR(TableField_IngredientiRiga6).ToString.Trim
            Item.IngredientiRiga7 = MSSqlDR(TableField_IngredientiRiga7).ToString.Trim
            Item.IngredientiRiga8 = MSSqlDR(TableField_IngredientiRiga8).ToString.Trim
            Item.IngredientiRiga9 = MSSqlDR(TableField_IngredientiRiga9).ToString.Trim
            Item.IngredientiRiga10 = MSSqlDR(TableField_IngredientiRiga10).ToString.Trim
            Item.AllergeniRiga1 = MSSqlDR(TableField_AllergeniRiga1).ToString.Trim
            Item.AllergeniRiga2 = MSSqlDR(TableField_AllergeniRiga2).ToString.Trim
            Item.AllergeniRiga3 = MSSqlDR(TableField_AllergeniRiga3).ToString.Trim
            Item.AllergeniRiga4 = MSSqlDR(TableField_AllergeniRiga4).ToString.Trim
            Item.AllergeniRiga5 = MSSqlDR(TableField_AllergeniRiga5).ToString.Trim
            Item.HoReCaCodTipoArt = CType(CShort(MSSqlDR(TableField_HoReCaCodTipoArt)), HoReCaTipoArt)
            Item.HoReCaCodiceVariante = CShort(MSSqlDR(TableField_HoReCaCodiceVariante))
            Item.HoReCaCodTipoVariante = CType(CShort(MSSqlDR(TableField_HoReCaCodTipoVariante)), HoReCaTipoVar)
            Item.HoReCaVarianteIncremento = CDec(MSSqlDR(TableField_HoReCaVarianteIncremento))
            Item.HoReCaVarianteDecremento = CDec(MSSqlDR(TableField_HoReCaVarianteDecremento))
            Item.HoReCaHoReCaPreferiti = CBool(MSSqlDR(TableField_HoReCaHoReCaPreferiti))
            ' The row version is kept as the raw Object from the reader, with no conversion, so
            ' UpdItem and DelItem send back exactly what was read.
            Item.TimeStamp = MSSqlDR(TableField_TimeStampCol)
            Item.InOfferta = CBool(MSSqlDR(TableField_FLInOfferta))
            Item.CodRepartoCassa = MSSqlDR(TableField_CodRepartoCassa).ToString
            Item.DescrRepartoCassa = MSSqlDR(TableField_DescrRepartoCassa).ToString
            Item.CodCategoria = MSSqlDR(TableField_CodCategoria).ToString
            Item.DescrCategoria = MSSqlDR(TableField_DescrCategoria).ToString
            Item.CodClasse = MSSqlDR(TableField_CodClasse).ToString
            Item.DescrClasse = MSSqlDR(TableField_DescrClasse).ToString
            Item.CodSottoClasse = MSSqlDR(TableField_CodSottoClasse).ToString
            Item.DescrSottoClasse = MSSqlDR(TableField_DescrSottoClasse).ToString
            ' CodUnitaMisura and SiglaUnitaMisura take the packaging unit (CodUnitaMisuraConf and
            ' UnitaMisuraConf); the purchase unit's code and symbol are not read into the struct.
            Item.CodUnitaMisura = MSSqlDR(TableField_CodUnitaMisuraConf).ToString
            Item.SiglaUnitaMisura = MSSqlDR(TableField_UnitaMisuraConf).ToString
            Item.AliquotaIVA = CDec(MSSqlDR(TableField_AliquotaIVA))
            Item.DescrStato = MSSqlDR(TableField_DescrStato).ToString
            Item.UltimoCodiceCassa = MSSqlDR(TableField_UltimoCodiceCassa).ToString
            ' The same view column that GetDataUltimaVenditaCasse reads on its own, converted with
            ' CDate.
            Item.DataUltimaVenditaCasse = CDate(MSSqlDR(TableField_DataUltimaVenditaCasse))
            Item.HasDiBa = CBool(MSSqlDR(TableField_HasDiBa))
        End If

        ' Closing the reader frees the shared connection for the next command; it happens whether
        ' or not a row was found.
        MSSqlDR.Close()

        Return Item
    End Function

    ''' <summary>
    ''' Recupera la lista degli ID Articoli presenti nel DB eventualmente filtrati e/o ordinati in base ai parametri ricevuti
    ''' </summary>
    ''' <param name="Filter">Filtro (SQL Where) da applicare alla query di selezione, se nothing non viene applicato nessun filtro</param>
    ''' <param name="Sort">Ordinamento da applicare alla query di selezione, se nothing non viene applicato un ordinamento</param>
    ''' <returns>Array contenente gli ID Articolo della tabella Articolo</returns>
    ''' <remarks></remarks>
    Public Function [GetItemIDs](Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As Integer()
        ' Builds "SELECT IDArt FROM Articolo" and appends Filter and Sort as given, so both must
        ' be SQL fragments written against the base table's columns, not the view's.
        Dim SQLString As String = String.Format("SELECT {0} FROM {1}", _
                                           TableField_ID, _
                                           TableName)
        'condizioni di filtro
        If Not String.IsNullOrWhiteSpace(Filter) Then
            ' Nothing or whitespace-only filters are skipped; Filter "CodStato = 1" produces
            ' "SELECT IDArt FROM Articolo WHERE CodStato = 1".
            SQLString = SQLString & " WHERE " & Filter
        End If

        'condizioni di ordinamento
        If Not String.IsNullOrWhiteSpace(Sort) Then
            SQLString = SQLString & " ORDER BY " & Sort
        End If

        Dim Result() As Integer = Nothing
        ' ReDim to -1 creates an empty array, so a query with no rows returns a zero-length array
        ' rather than Nothing.
        ReDim Result(-1)

        Dim SQLServer As New MSSqlServer
        Dim MSSqlDR As SqlDataReader = SQLServer.ExecuteReader(SQLString, _DBConn, CommandBehavior.SingleResult, 360)
        While MSSqlDR.Read()
            ' Each row grows the array by one with ReDim Preserve and writes into the new last
            ' slot, so the IDs keep the reader's order, which is the Sort order when one is given.
            ReDim Preserve Result(Result.GetUpperBound(0) + 1)
            Result(Result.GetUpperBound(0)) = CInt(MSSqlDR(TableField_ID))
        End While
        MSSqlDR.Close()

        Return Result
    End Function

    ''' <summary>
    ''' Recupera la lista degli articoli presenti nel DB applicando i filtri previsti dai parametri ricevuti
    ''' </summary>
    ''' <param name="Fields">Lista dei campi da estrarre dalla vista di ricerca, se nothing vengono estratti tutti i campi</param>
    ''' <param name="Filter">Filtro (SQL Where) da applicare alla query di selezione, se nothing non viene applicato nessun filtro</param>
    ''' <param name="Sort">Ordinamento da applicare alla query di selezione, se nothing non viene applicato un ordinamento</param>
    ''' <returns>Datatable dei dati</returns>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQLString As String
        Dim SQLServer As MSSqlServer
        Dim ViewData As DataTable

        ' Same shape as GetItemIDs but against the view and returning a DataTable; the Fields
        ' entries are joined with commas into the select list, so each must be a view column or an
        ' SQL expression.
        SQLString = "SELECT {0} FROM {1}"

        ' Eventuali campi da selezionare
        If (Fields Is Nothing) OrElse (Fields.Length.Equals(0)) Then
            ' A Nothing or empty Fields array selects every column with *.
            SQLString = String.Format(SQLString, "*", ViewName)
        Else
            ' Fields {"IDArt","Codice"} gives "SELECT IDArt,Codice FROM viewArticolo"; if the list
            ' leaves out IDArt, the result has no IDArt column even though that name is still
            ' passed to GetDataTable.
            SQLString = String.Format(SQLString, String.Join(",", Fields), ViewName)
        End If

        'condizioni di filtro
        If Not String.IsNullOrWhiteSpace(Filter) Then
            ' Filter and Sort are appended after the view name in that order, so Filter must not
            ' contain its own ORDER BY.
            SQLString = SQLString & " WHERE " & Filter
        End If

        'condizioni di ordinamento
        If Not String.IsNullOrWhiteSpace(Sort) Then
            SQLString = SQLString & " ORDER BY " & Sort
        End If

        SQLServer = New MSSqlServer()

        ' IDArt is passed with the query, the same key column name ItemListSchema passes for the
        ' schema.
        ViewData = SQLServer.GetDataTable(SQLString, _DBConn, TableField_ID, 360)

        Return ViewData
    End Function

    ''' <summary>
    ''' Recupera lo schema della entity articolo
    ''' </summary>
    ''' <returns>DataTable Schema</returns>
    ''' <remarks></remarks>
    Public Function ItemListSchema() As DataTable
        Dim SQLServer As MSSqlServer
        Dim ViewData As DataTable

        ' Asks the helper for the view's schema rather than its rows, passing IDArt as the
        ' one-element key column array.
        SQLServer = New MSSqlServer()

        'Recupero lo schema della vista articoli
        ViewData = SQLServer.GetTableSchema(ViewName, _DBConn, New String() {TableField_ID})

        Return ViewData
    End Function

    ''' <summary>
    ''' Recupera un datatable contenente tutti gli articoli con in testa una variazione offerta già attivata verso i PdV
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ItemListVariazioniOfferte() As DataTable
        Dim SQLServer As New MSSqlServer()

        ' Reads viewArticolo_VariazioniOfferte and passes the two column names IDOffertaDettaglio
        ' and IDArt, where the other list methods pass IDArt alone.
        Return SQLServer.GetDataTable("SELECT * FROM viewArticolo_VariazioniOfferte", _
                                      _DBConn, _
                                      New String() {"IDOffertaDettaglio", TableField_ID}, _
                                      360)
    End Function

    ''' <summary>
    ''' Aggiunge l'articolo ricevuto come parametro alla tabella Articolo
    ''' </summary>
    ''' <param name="Item">Nuovo articolo da aggiungere</param>
    ''' <remarks></remarks>
    Public Sub [AddItem](ByRef Item As Articolo)
        ' Enum fields are sent as numeric text: ToString("D") on the Integer value turns
        ' TipoVendArt.Misura_Peso into "2" and CodStato.Nuovo into "4".
        Dim CodStato As String = CType(Item.CodStato, Integer).ToString("D")
        Dim CodTipoVendArt As String = CType(Item.CodTipoVendArt, Integer).ToString("D")

        Dim CodPosizionamento As String = CType(Item.CodPosizionamento, Integer).ToString("D")
        Dim CodStagionalita As String = CType(Item.CodStagionalita, Integer).ToString("D")
        Dim CodTipoLotto As String = CType(Item.CodTipoLotto, Integer).ToString("D")

        Dim OpzioniVendita_CodImpostaPrezzo As String = CType(Item.OpzioniVendita_CodImpostaPrezzo, Integer).ToString("D")
        Dim OpzioniVendita_CodImpostaQuantita As String = CType(Item.OpzioniVendita_CodImpostaQuantita, Integer).ToString("D")

        Dim HoReCaCodTipoArt As String = CType(Item.HoReCaCodTipoArt, Integer).ToString("D")
        Dim HoReCaCodTipoVariante As String = CType(Item.HoReCaCodTipoVariante, Integer).ToString("D")

        Dim SQLServer As MSSqlServer
        Dim Pars As StoredProcedureProperty

        ' The insert is logged at Info level with code and description before the procedure runs,
        ' so the log line appears even when the insert then fails.
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.ZenraVia, String.Format("Insert articolo Codice: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)

        ' The constructor is given @TimeStampCol and @IDArt, and after execution the code reads
        ' Pars.TimeStampFieldValue and Pars.IDFieldValue; UpdItem passes Nothing in the second
        ' position and reads back only the timestamp.
        Pars = New StoredProcedureProperty("uspInsArt", "@TimeStampCol", "@IDArt")

        ' Names and values are matched by position: the two arrays must keep the same length and
        ' order, and adding a column means inserting its name and its value at the same index in
        ' both lists, here and in UpdItem.
        Pars.ParametersName = {
                               "@Codice", _
                               "@CodStato", _
                               "@Descrizione", _
                               "@DescrBreve", _
                               "@CodTipoVendArt", _
                               "@IDGruppoArt", _
                               "@IDCategoria", _
                               "@IDClasse", _
                               "@IDSottoClasse", _
                               "@IDAliquotaIVA", _
                               "@IDUnitaMisuraConf", _
                               "@IDUnitaMisuraAcq", _
                               "@FLEvidenziaDocAcq", _
                               "@PezziImballo", _
                               "@IDRepartoCassa", _
                               "@IDProduttore", _
                               "@CodPosizionamento", _
                               "@CodStagionalita", _
                               "@IDProvenienza", _
                               "@IDComposizione", _
                               "@Nota", _
                               "@QtaConf", _
                               "@PathImmagine", _
                               "@FLImgToEComm", _
                               "@DescrEtichettaRiga1", _
                               "@DescrEtichettaRiga2", _
                               "@IDLayoutEtichettaStandard", _
                               "@IDLayoutEtichettaOfferta", _
                               "@IDLayoutEtichettaProdotto", _
                               "@NumEtichetteStandard", _
                               "@NumEtichetteOfferta", _
                               "@OrdEtichetteFlussoTerm", _
                               "@IDLayoutEtichettaStampare", _
                               "@NumEtichetteStampare", _
                               "@IDLayoutEtichettaProdottoStampare", _
                               "@NumEtichetteProdottoStampare", _
                               "@OpzioniVendita_CodImpostaPrezzo", _
                               "@OpzioniVendita_CodImpostaQuantita", _
                               "@OpzioniVendita_ResoConsentito", _
                               "@OpzioniVendita_ScontiSubtotale", _
                               "@OpzioniVendita_Scontabile", _
                               "@OpzioniVendita_ObbligoCodiceAccessorio", _
                               "@OpzioniVendita_FinalizzaScontrino", _
                               "@OpzioniVendita_VerQtaResidua", _
                               "@EComm_FLAttivo", _
                               "@EComm_QtaSaleWarning", _
                               "@EComm_QtaSaleRemove", _
                               "@EComm_Descrizione", _
                               "@EComm_DescrEstesa", _
                               "@QRCode", _
                               "@FLAbilitaGestLotti", _
                               "@FLAutoGenLotto", _
                               "@CodTipoLotto", _
                               "@PrefissoLotti", _
                               "@IngredientiRiga1", _
                               "@IngredientiRiga2", _
                               "@IngredientiRiga3", _
                               "@IngredientiRiga4", _
                               "@IngredientiRiga5", _
                               "@IngredientiRiga6", _
                               "@IngredientiRiga7", _
                               "@IngredientiRiga8", _
                               "@IngredientiRiga9", _
                               "@IngredientiRiga10", _
                               "@AllergeniRiga1", _
                               "@AllergeniRiga2", _
                               "@AllergeniRiga3", _
                               "@AllergeniRiga4", _
                               "@AllergeniRiga5", _
                               "@GGScadenzaLotto", _
                               "@GGScadenzaLottoATM", _
                               "@IDLayoutEtichettaLotto", _
                               "@HoReCaCodTipoArt", _
                               "@HoReCaCodTipoVariante", _
                               "@HoReCaVarianteIncremento", _
                               "@HoReCaVarianteDecremento", _
                               "@HoReCaHoReCaPreferiti", _
                               "@TimeStampCol", _
                               "@IDArt"
                              }

        ' Values in the same order as the names above; the final Nothing and -1 go to
        ' @TimeStampCol and @IDArt.
        Pars.ParametersValue = {
                                Item.Codice, _
                                CodStato, _
                                Item.Descrizione, _
                                Item.DescrBreve, _
                                CodTipoVendArt, _
                                Item.IDGruppoArt, _
                                Item.IDCategoria, _
                                Item.IDClasse, _
                                Item.IDSottoClasse, _
                                Item.IDAliquotaIVA, _
                                Item.IDUnitaMisuraConf, _
                                Item.IDUnitaMisuraAcq, _
                                Item.FLEvidenziaDocAcq, _
                                Item.PezziImballo, _
                                Item.IDRepartoCassa, _
                                Item.IDProduttore, _
                                CodPosizionamento, _
                                CodStagionalita, _
                                Item.IDProvenienza, _
                                Item.IDComposizione, _
                                Item.Nota, _
                                Item.QtaConf, _
                                Item.PathImmagine, _
                                Item.FLImgToEComm, _
                                Item.DescrEtichettaRiga1, _
                                Item.DescrEtichettaRiga2, _
                                Item.IDLayoutEtichettaStandard, _
                                Item.IDLayoutEtichettaOfferta, _
                                Item.IDLayoutEtichettaProdotto, _
                                Item.NumEtichetteStandard, _
                                Item.NumEtichetteOfferta, _
                                Item.OrdEtichetteFlussoTerm, _
                                Item.IDLayoutEtichettaStampare, _
                                Item.NumEtichetteStampare, _
                                Item.IDLayoutEtichettaProdottoStampare, _
                                Item.NumEtichetteProdottoStampare, _
                                OpzioniVendita_CodImpostaPrezzo, _
                                OpzioniVendita_CodImpostaQuantita, _
                                Item.OpzioniVendita_ResoConsentito, _
                                Item.OpzioniVendita_ScontiSubtotale, _
                                Item.OpzioniVendita_Scontabile, _
                                Item.OpzioniVendita_ObbligoCodiceAccessorio, _
                                Item.OpzioniVendita_FinalizzaScontrino, _
                                Item.OpzioniVendita_VerQtaResidua, _
                                Item.EComm_FLAttivo, _
                                Item.EComm_QtaSaleWarning, _
                                Item.EComm_QtaSaleRemove, _
                                Item.EComm_Descrizione, _
                                Item.EComm_DescrEstesa, _
                                Item.QRCode, _
                                Item.FLAbilitaGestLotti, _
                                Item.FLAutoGenLotto, _
                                CodTipoLotto, _
                                Item.PrefissoLotto, _
                                Item.IngredientiRiga1, _
                                Item.IngredientiRiga2, _
                                Item.IngredientiRiga3, _
                                Item.IngredientiRiga4, _
                                Item.IngredientiRiga5, _
                                Item.IngredientiRiga6, _
                                Item.IngredientiRiga7, _
                                Item.IngredientiRiga8, _
                                Item.IngredientiRiga9, _
                                Item.IngredientiRiga10, _
                                Item.AllergeniRiga1, _
                                Item.AllergeniRiga2, _
                                Item.AllergeniRiga3, _
                                Item.AllergeniRiga4, _
                                Item.AllergeniRiga5, _
                                Item.GGConservazioneLotto, _
                                Item.GGConservazioneLottoATM, _
                                Item.IDLayoutEtichettaLotto, _
                                HoReCaCodTipoArt, _
                                HoReCaCodTipoVariante, _
                                Item.HoReCaVarianteIncremento, _
                                Item.HoReCaVarianteDecremento, _
                                Item.HoReCaHoReCaPreferiti, _
                                Nothing, _
                                -1
                               }

        SQLServer = New MSSqlServer()

        ' Runs uspInsArt with ReturnValueType.None, so no result set is read; the new key and row
        ' version are taken from Pars afterwards.
        SQLServer.ExecStoredProcedure(Pars, _DBConn, ReturnValueType.None, 360)
        ' The new IDArt and row version are written into the ByRef struct, so the caller's Item
        ' can go straight to UpdItem or DelItem without being read again.
        Item.ID = CInt(Pars.IDFieldValue)
        Item.TimeStamp = Pars.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Aggiorna un articolo già presente nella tabella Articolo ricevuto come parametro.
    ''' </summary>
    ''' <param name="Item">Articolo da aggiornare</param>
    ''' <remarks></remarks>
    Public Sub [UpdItem](ByRef Item As Articolo)
        ' Same enum-to-text conversion as AddItem, one local per enum field.
        Dim CodStato As String = CType(Item.CodStato, Integer).ToString("D")
        Dim CodTipoVendArt As String = CType(Item.CodTipoVendArt, Integer).ToString("D")

        Dim CodPosizionamento As String = CType(Item.CodPosizionamento, Integer).ToString("D")
        Dim CodStagionalita As String = CType(Item.CodStagionalita, Integer).ToString("D")
        Dim CodTipoLotto As String = CType(Item.CodTipoLotto, Integer).ToString("D")

        Dim OpzioniVendita_CodImpostaPrezzo As String = CType(Item.OpzioniVendita_CodImpostaPrezzo, Integer).ToString("D")
        Dim OpzioniVendita_CodImpostaQuantita As String = CType(Item.OpzioniVendita_CodImpostaQuantita, Integer).ToString("D")

        Dim HoReCaCodTipoArt As String = CType(Item.HoReCaCodTipoArt, Integer).ToString("D")
        Dim HoReCaCodTipoVariante As String = CType(Item.HoReCaCodTipoVariante, Integer).ToString("D")

        Dim SQLServer As MSSqlServer
        Dim Pars As StoredProcedureProperty

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.ZenraVia, String.Format("Update articolo Codice: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)

        ' Only the timestamp parameter is named for read-back here; the ID is an input, because
        ' the row already exists.
        Pars = New StoredProcedureProperty("uspUpdArt", "@TimeStampCol", Nothing)

        ' Same positional pairing as AddItem, but with @IDArt first and a version pair at the end:
        ' @OriginalTimeStampCol carries the version the caller holds and @TimeStampCol receives
        ' the new one.
        Pars.ParametersName = {
                               "@IDArt", _
                               "@Codice", _
                               "@CodStato", _
                               "@Descrizione", _
                               "@DescrBreve", _
                               "@CodTipoVendArt", _
                               "@IDGruppoArt", _
                               "@IDCategoria", _
                               "@IDClasse", _
                               "@IDSottoClasse", _
                               "@IDAliquotaIVA", _
                               "@IDUnitaMisuraConf", _
                               "@IDUnitaMisuraAcq", _
                               "@FLEvidenziaDocAcq", _
                               "@PezziImballo", _
                               "@IDRepartoCassa", _
                               "@IDProduttore", _
                               "@CodPosizionamento", _
                               "@CodStagionalita", _
                               "@IDProvenienza", _
                               "@IDComposizione", _
                               "@Nota", _
                               "@QtaConf", _
                               "@PathImmagine", _
                               "@FLImgToEComm", _
                               "@DescrEtichettaRiga1", _
                               "@DescrEtichettaRiga2", _
                               "@IDLayoutEtichettaStandard", _
                               "@IDLayoutEtichettaOfferta", _
                               "@IDLayoutEtichettaProdotto", _
                               "@NumEtichetteStandard", _
                               "@NumEtichetteOfferta", _
                               "@OrdEtichetteFlussoTerm", _
                               "@IDLayoutEtichettaStampare", _
                               "@NumEtichetteStampare", _
                               "@IDLayoutEtichettaProdottoStampare", _
                               "@NumEtichetteProdottoStampare", _
                               "@OpzioniVendita_CodImpostaPrezzo", _
                               "@OpzioniVendita_CodImpostaQuantita", _
                               "@OpzioniVendita_ResoConsentito", _
                               "@OpzioniVendita_ScontiSubtotale", _
                               "@OpzioniVendita_Scontabile", _
                               "@OpzioniVendita_ObbligoCodiceAccessorio", _
                               "@OpzioniVendita_FinalizzaScontrino", _
                               "@OpzioniVendita_VerQtaResidua", _
                               "@EComm_FLAttivo", _
                               "@EComm_QtaSaleWarning", _
                               "@EComm_QtaSaleRemove", _
                               "@EComm_Descrizione", _
                               "@EComm_DescrEstesa", _
                               "@QRCode", _
                               "@FLAbilitaGestLotti", _
                               "@FLAutoGenLotto", _
                               "@CodTipoLotto", _
                               "@PrefissoLotti", _
                               "@IngredientiRiga1", _
                               "@IngredientiRiga2", _
                               "@IngredientiRiga3", _
                               "@IngredientiRiga4", _
                               "@IngredientiRiga5", _
                               "@IngredientiRiga6", _
                               "@IngredientiRiga7", _
                               "@IngredientiRiga8", _
                               "@IngredientiRiga9", _
                               "@IngredientiRiga10", _
                               "@AllergeniRiga1", _
                               "@AllergeniRiga2", _
                               "@AllergeniRiga3", _
                               "@AllergeniRiga4", _
                               "@AllergeniRiga5", _
                               "@GGScadenzaLotto", _
                               "@GGScadenzaLottoATM", _
                               "@IDLayoutEtichettaLotto", _
                               "@HoReCaCodTipoArt", _
                               "@HoReCaCodTipoVariante", _
                               "@HoReCaVarianteIncremento", _
                               "@HoReCaVarianteDecremento", _
                               "@HoReCaHoReCaPreferiti", _
                               "@OriginalTimeStampCol", _
                               "@TimeStampCol"
                              }

        ' Item.ID selects the row to change; Item.TimeStamp goes to @OriginalTimeStampCol and the
        ' final Nothing to @TimeStampCol.
        Pars.ParametersValue = {
                                Item.ID, _
                                Item.Codice, _
                                CodStato, _
                                Item.Descrizione, _
                                Item.DescrBreve, _
                                CodTipoVendArt, _
                                Item.IDGruppoArt, _
                                Item.IDCategoria, _
                                Item.IDClasse, _
                                Item.IDSottoClasse, _
                                Item.IDAliquotaIVA, _
                                Item.IDUnitaMisuraConf, _
                                Item.IDUnitaMisuraAcq, _
                                Item.FLEvidenziaDocAcq, _
                                Item.PezziImballo, _
                                Item.IDRepartoCassa, _
                                Item.IDProduttore, _
                                CodPosizionamento, _
                                CodStagionalita, _
                                Item.IDProvenienza, _
                                Item.IDComposizione, _
                                Item.Nota, _
                                Item.QtaConf, _
                                Item.PathImmagine, _
                                Item.FLImgToEComm, _
                                Item.DescrEtichettaRiga1, _
                                Item.DescrEtichettaRiga2, _
                                Item.IDLayoutEtichettaStandard, _
                                Item.IDLayoutEtichettaOfferta, _
                                Item.IDLayoutEtichettaProdotto, _
                                Item.NumEtichetteStandard, _
                                Item.NumEtichetteOfferta, _
                                Item.OrdEtichetteFlussoTerm, _
                                Item.IDLayoutEtichettaStampare, _
                                Item.NumEtichetteStampare, _
                                Item.IDLayoutEtichettaProdottoStampare, _
                                Item.NumEtichetteProdottoStampare, _
                                OpzioniVendita_CodImpostaPrezzo, _
                                OpzioniVendita_CodImpostaQuantita, _
                                Item.OpzioniVendita_ResoConsentito, _
                                Item.OpzioniVendita_ScontiSubtotale, _
                                Item.OpzioniVendita_Scontabile, _
                                Item.OpzioniVendita_ObbligoCodiceAccessorio, _
                                Item.OpzioniVendita_FinalizzaScontrino, _
                                Item.OpzioniVendita_VerQtaResidua, _
                                Item.EComm_FLAttivo, _
                                Item.EComm_QtaSaleWarning, _
                                Item.EComm_QtaSaleRemove, _
                                Item.EComm_Descrizione, _
                                Item.EComm_DescrEstesa, _
                                Item.QRCode, _
                                Item.FLAbilitaGestLotti, _
                                Item.FLAutoGenLotto, _
                                CodTipoLotto, _
                                Item.PrefissoLotto, _
                                Item.IngredientiRiga1, _
                                Item.IngredientiRiga2, _
                                Item.IngredientiRiga3, _
                                Item.IngredientiRiga4, _
                                Item.IngredientiRiga5, _
                                Item.IngredientiRiga6, _
                                Item.IngredientiRiga7, _
                                Item.IngredientiRiga8, _
                                Item.IngredientiRiga9, _
                                Item.IngredientiRiga10, _
                                Item.AllergeniRiga1, _
                                Item.AllergeniRiga2, _
                                Item.AllergeniRiga3, _
                                Item.AllergeniRiga4, _
                                Item.AllergeniRiga5, _
                                Item.GGConservazioneLotto, _
                                Item.GGConservazioneLottoATM, _
                                Item.IDLayoutEtichettaLotto, _
                                HoReCaCodTipoArt, _
                                HoReCaCodTipoVariante, _
                                Item.HoReCaVarianteIncremento, _
                                Item.HoReCaVarianteDecremento, _
                                Item.HoReCaHoReCaPreferiti, _
                                Item.TimeStamp, _
                                Nothing _
                               }

        SQLServer = New MSSqlServer()

        ' Runs uspUpdArt on the shared connection with no result set requested.
        SQLServer.ExecStoredProcedure(Pars, _DBConn, ReturnValueType.None, 360)

        ' Storing the new version lets the same struct be updated or deleted again; without it the
        ' next call would send the version that was current before this update.
        Item.TimeStamp = Pars.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Elimina dalla tabella Articolo l'item. passato come parametro
    ''' </summary>
    ''' <param name="Item">Articolo da eliminare</param>
    ''' <remarks></remarks>
    Public Sub [DelItem](ByRef Item As Articolo)
        Dim SQLServer As MSSqlServer
        Dim Pars As StoredProcedureProperty

        ' No output parameter is named: the delete sends only the ID and the row version the
        ' caller holds, and the struct is left unchanged even though it is passed ByRef.
        Pars = New StoredProcedureProperty("uspDelArt", Nothing, Nothing)

        Pars.ParametersName = {"@IDArt", _
                               "@TimeStampCol"}

        Pars.ParametersValue = {Item.ID, Item.TimeStamp}

        SQLServer = New MSSqlServer()

        SQLServer.ExecStoredProcedure(Pars, _DBConn, ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Reset del codice stato di un'articolo
    ''' </summary>
    ''' <param name="IDArt">ID dell'articolo nella tabella</param>
    ''' <remarks></remarks>
    Public Sub ResetCodStato(ByVal IDArt As Integer)
        Dim SQLServer As MSSqlServer
        Dim Pars As StoredProcedureProperty

        ' Hands a single IDArt to uspResetCodStatoArticolo; the value the state is reset to is
        ' decided inside the procedure.
        Pars = New StoredProcedureProperty("uspResetCodStatoArticolo", Nothing, Nothing)

        Pars.ParametersName = {"@IDArt"}

        Pars.ParametersValue = {IDArt}

        SQLServer = New MSSqlServer()

        SQLServer.ExecStoredProcedure(Pars, _DBConn, ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Recupera gli ID degli articoli, il cui codice contiene al suo interno quello passato
    ''' separati da AND e TUTTI contenuti negli articoli. Es. "H10 H20" tutto attaccato,
    ''' vuol dire avere un articolo "RT *H10*H20*RT", perchè i sono contentui nel codice,
    ''' al contrario, "RT *H20*RT", non contiene H10
    ''' </summary>
    ''' <param name="Codice">Codice del quale cercare gli ID degli articoli che lo contengono
    ''' al loro interno
    ''' </param>
    Public Function GetIDArtByAllCode(ByVal Codice As String) As String()
        Dim Pars As StoredProcedureProperty
        Dim SQLServer As MSSqlServer
        Dim MSSqlDR As SqlDataReader
        Dim Result() As String

        ' Each space-separated part is meant to appear somewhere in the code; the matching itself
        ' happens inside uspGetIDArtByAllCode, which receives the text unchanged apart from the
        ' replacement below.
        Pars = New StoredProcedureProperty("uspGetIDArtByAllCode", Nothing, Nothing)
        Pars.ParametersName = {"@Codice"}
        ' Asterisks become percent signs before the procedure sees the text, so "H10*H20" is sent
        ' as "H10%H20"; trimming happens after the replacement. Codice must not be Nothing, since
        ' Replace is called on it.
        Pars.ParametersValue = {Codice.Replace("*", "%").Trim}

        SQLServer = New MSSqlServer
        ' The helper returns Object, so the result is cast to SqlDataReader because
        ' ReturnValueType.DataReader was requested.
        MSSqlDR = CType(SQLServer.ExecStoredProcedure(Pars, _DBConn, ReturnValueType.DataReader, 360), SqlDataReader)

        Using MSSqlDR
            ' Starts as an empty array, so no matching rows gives a zero-length result; the IDs
            ' come back as strings, because each IDArt is read through ToString.
            ReDim Result(-1)

            While MSSqlDR.Read
                ReDim Preserve Result(Result.GetUpperBound(0) + 1)
                Result(Result.GetUpperBound(0)) = MSSqlDR(TableField_ID).ToString
            End While
        End Using

        Return Result
    End Function

#Region "Routine per l'elenco paginato degli articoli su schermo"


#Region "Routine lista ID Articoli"
    ''' <summary>
    ''' Recupera il numero di pagine presenti per lo specificato criterio di filtro,
    ''' in base al paramentro MaxPageRows ricevuto. 
    ''' </summary>
    ''' <param name="MaxPageRows">Numero massimo di righe per singola pagina</param>
    ''' <param name="Filter">Criterio di filtro da applicare alla query di SELECT, se NULL viene omesso</param>
    ''' <returns>Numero di pagine dei dati (0 se Filter non trova nessun articolo)</returns>
    ''' <remarks></remarks>
    Public Function GetPageCount(ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As Integer
        Dim SQLString As String
        Dim SQLServer As New MSSqlServer
        Dim MaxItems As Integer
        Dim Result As Integer

        ' Counts base-table rows matching Filter; GetPageIDs should get the same Filter so the
        ' page count and the page contents agree.
        SQLString = "SELECT COUNT(*) FROM articolo"

        If Not String.IsNullOrWhiteSpace(Filter) Then
            SQLString = SQLString & " WHERE " & Filter
        End If

        Log.WriteLog(Log.LevelType.VerboseDebug, Log.LoggerType.ZenraVia, String.Concat("Articoli.GetPageCount: '", SQLString, "'"), Nothing, Nothing)
        ' The finished SQL is logged at VerboseDebug just before it runs.
        MaxItems = CInt(SQLServer.ExecuteScalar(SQLString, _DBConn))

        Result = 0
        ' Ceiling division: 45 articles at 20 per page gives 45 \ 20 = 2, plus one for the
        ' remainder 5, so 3 pages, while exactly 40 gives 2. Zero matches gives 0 pages.
        ' MaxPageRows must be positive: 0 raises DivideByZeroException, and a negative size gives
        ' a negative page count.
        If MaxItems > 0 Then
            'Recupero il numero di pagine disponibili
            Result = MaxItems \ MaxPageRows

            If MaxItems Mod MaxPageRows <> 0 Then
                Result = Result + 1
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Restituisce la lista dei codici degli articoli presenti nella pagina richiesta, l'elenco puo' esser filtrata
    ''' secondo lo specificato criterio di filtro. Con il parametro MaxPageRows si può indicare il massimo numero di
    ''' righe possibili per la singola pagina, se il numero di righe disponibili per la richiesta è minore, l'array 
    ''' ritornato sarà minore di questo valore.
    ''' </summary>
    ''' <param name="PageNumber">Numero di pagina richiesta</param>
    ''' <param name="MaxPageRows">Numero massimo di articoli per singola pagina</param>
    ''' <param name="Filter">Condizione di filtro, NULL se si vuole omettere</param>
    ''' <param name="CodTipoOrdinamento">Tipo di ordinamento da utilizzare</param>
    ''' <returns>Codici degli articoli presenti nella pagina puo' essere un array vuoto</returns>
    Public Function GetPageIDs(ByVal PageNumber As Integer, ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing, Optional ByVal CodTipoOrdinamento As TipoOrdinamentoElencoPaginato = TipoOrdinamentoElencoPaginato.Codice) As String()
        Dim SQLString As String
        Dim Result() As String
        Dim SQLServer As MSSqlServer
        Dim StartRows As Integer
        Dim EndRows As Integer

        ReDim Result(-1)

        ' ROW_NUMBER numbers the rows left after the WHERE filter, so row 1 is the first matching
        ' article in the chosen order, not the first row in the table.
        SQLString = "SELECT IDArt, ROW_NUMBER() OVER (ORDER BY {0}) AS RowNum FROM Articolo"

        Select Case CodTipoOrdinamento
            Case TipoOrdinamentoElencoPaginato.Codice
                SQLString = String.Format(SQLString, TableField_Codice)
            Case TipoOrdinamentoElencoPaginato.Descrizione
                SQLString = String.Format(SQLString, TableField_Descrizione)
        End Select

        ' The filter lands inside the numbered inner query, so it must use base-table columns, as
        ' in GetPageCount.
        If Not String.IsNullOrWhiteSpace(Filter) Then
            SQLString = SQLString & " WHERE " & Filter
        End If

        ' Page numbers start at 1: page 3 with 20 rows gives StartRows 41 and EndRows 60. Page 0
        ' gives rows -19 to 0, which match nothing, so an empty array comes back.
        StartRows = (MaxPageRows * (PageNumber - 1)) + 1
        EndRows = StartRows + MaxPageRows - 1

        ' Wraps the numbered query in a CTE and keeps only that page's slice, ordered by RowNum so
        ' the IDs keep the requested sort; a page past the last one also yields an empty array.
        SQLString = String.Format("WITH tmp AS ({0}) SELECT IDArt FROM tmp WHERE RowNum BETWEEN {1} AND {2} ORDER BY RowNum", _
                                  SQLString, _
                                  StartRows, _
                                  EndRows)

        SQLServer = New MSSqlServer
        ' The Using block closes the reader even if reading throws.
        Using MSSqlDR As SqlDataReader = SQLServer.ExecuteReader(SQLString, _DBConn, CommandBehavior.SingleResult, 360)

            While MSSqlDR.Read
                ReDim Preserve Result(Result.GetUpperBound(0) + 1)
                Result(Result.GetUpperBound(0)) = MSSqlDR(TableField_ID).ToString
            End While
        End Using

        Return Result
    End Function
#End Region

#End Region

    ''' <summary>
    ''' Procedura che gestisce lo stato degli articoli in caso di initial load ECR
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetAllArticleStatusForECRInitialLoad(ByVal IDPUntiVendita() As String)
        Dim SQLString As String
        Dim SQLServer As MSSqlServer

        ' Marks as Variato every article in state Nessuno that has at least one row in
        ' Articolo_CodiciCassa; the text becomes "UPDATE Articolo SET CodStato = 1 WHERE CodStato
        ' = 0 AND (SELECT COUNT(*) FROM Articolo_CodiciCassa WHERE Articolo_CodiciCassa.IDArt =
        ' Articolo.IDArt) > 0". Articles already in any other state are left unchanged.
        SQLString = String.Format("UPDATE {0} SET {1} = {2} " & _
                                        "WHERE {3} = {4} AND " & _
                                               "(SELECT COUNT(*) FROM Articolo_CodiciCassa WHERE Articolo_CodiciCassa.IDArt = {5}.{6}) > 0", _
                                        TableName, _
                                        TableField_CodStato, (CType(CodStato.Variato, Integer).ToString("D")), _
                                        TableField_CodStato, (CType(CodStato.Nessuno, Integer).ToString("D")), _
                                        TableName, _
                                        TableField_ID)

        SQLServer = New MSSqlServer

        ' The article update runs first and on its own command, before and independently of the
        ' offer update below.
        SQLServer.ExecuteNonQuery(SQLString, _DBConn, 600)

        ' The offer step runs only when IDPUntiVendita holds at least one ID; Nothing or an empty
        ' array skips it.
        If Not IDPUntiVendita Is Nothing AndAlso IDPUntiVendita.Length > 0 Then

            ' For offers linked through viewOffertaTestata_PuntiVendita to any of the given IDPV
            ' values, moves those whose CodStato is 2 to CodStato 3. The IDs are joined with
            ' commas into the IN list, so {"3","7"} becomes "IDPV in (3,7)"; each element must
            ' therefore be a numeric literal.
            SQLString = "UPDATE OffertaTestata " & _
                        "SET CodStato = 3 " & _
                        "WHERE IDOffertaTestata IN (" & _
                                                      "SELECT IDOffertaTestata FROM OffertaTestata " & _
                                                      "WHERE IDOffertaTestata IN (" & _
                                                                                    "SELECT IDOffertaTestata FROM viewOffertaTestata_PuntiVendita " & _
                                                                                    String.Format("WHERE IDPV in ({0}))) AND ", _
                                                                                                   String.Join(",", IDPUntiVendita)) & _
                                                                                                                    "CodStato = 2 "

            SQLServer.ExecuteNonQuery(SQLString, _DBConn, 600)
        End If
    End Sub

    ''' <summary>
    ''' Procedura che gestisce lo stato degli articoli in caso di initial load bilancia
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetAllArticleStatusForScaleInitialLoad()
        Dim SQLString As String
        Dim SQLServer As MSSqlServer

        ' Same rule as the ECR version, but keyed on rows in Articolo_CodiciBilancia, and with no
        ' offer step afterwards.
        SQLString = String.Format("UPDATE {0} SET {1} = {2} " & _
                                        "WHERE {3} = {4} AND " & _
                                               "(SELECT COUNT(*) FROM Articolo_CodiciBilancia WHERE Articolo_CodiciBilancia.IDArt = {5}.{6}) > 0", _
                                        TableName, _
                                        TableField_CodStato, (CType(CodStato.Variato, Integer).ToString("D")), _
                                        TableField_CodStato, (CType(CodStato.Nessuno, Integer).ToString("D")), _
                                        TableName, _
                                        TableField_ID)

        SQLServer = New MSSqlServer

        SQLServer.ExecuteNonQuery(SQLString, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Imposta il nuovo codice stato al codice articolo ricevuto come parametro
    ''' </summary>
    ''' <param name="IDArt">ID della tabella articolo dell'articolo da modificare</param>
    ''' <param name="CodStato">Nuovo codice stato dell'articolo</param>
    ''' <param name="CheckCodStatoZero">True: imposta il codice stato solo se questo non è già stato impostato ad un valore particolare; False: imposta sempre il codice ricevuto</param>
    ''' <remarks></remarks>
    Public Sub SetArtStatus(ByVal IDArt As Integer, ByVal CodStato As CodStato, Optional ByVal CheckCodStatoZero As Boolean = False)
        Dim SQLServer As MSSqlServer
        Dim Pars As StoredProcedureProperty

        ' The procedure applies the state; the CheckCodStatoZero behaviour lives in
        ' uspSetArticleStatus, not here.
        Pars = New StoredProcedureProperty("uspSetArticleStatus", Nothing, Nothing)

        Pars.ParametersName = {"@IDArt", "@CodStato", "@CheckCodStatoZero"}
        ' The state goes as numeric text (DaCancellare as "2") and the flag as 1 or 0; IIf returns
        ' Object, so the chosen integer is boxed into the value array.
        Pars.ParametersValue = {IDArt, CType(CodStato, Integer).ToString("D"), IIf(CheckCodStatoZero, 1, 0)}

        SQLServer = New MSSqlServer()

        SQLServer.ExecStoredProcedure(Pars, _DBConn, ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Verifica che tutti gli operatori descritti nel record da salvare siano impostati correttamente
    ''' </summary>
    ''' <param name="Item">Record da verificare/impostare correttamente</param>
    ''' <returns></returns>
    Public Function CheckItem(ByRef Item As Articolo, ByVal CodRequired As Boolean, ByVal CategoriaRequired As Boolean) As CheckItemResult

        ' Checks run in this order and the first failure is returned: code present (only when
        ' CodRequired), code unique, Descrizione present, IDUnitaMisuraConf, IDAliquotaIVA,
        ' IDRepartoCassa, IDCategoria (only when CategoriaRequired), the two lot day counts (only
        ' when FLAbilitaGestLotti) and the HoReCa variant type. A new item with a unique code,
        ' blank Descrizione and IDAliquotaIVA -1 returns DescrizioneObbligatoria.
        If CodRequired AndAlso String.IsNullOrWhiteSpace(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        ElseIf Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            ' The uniqueness check runs even when CodRequired is False and queries the database on
            ' every call; with Item.ID -1 the code is compared against all articles.
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrWhiteSpace(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        ElseIf Item.IDUnitaMisuraConf.Equals(-1) Then
            Return CheckItemResult.UnitaMisuraConfezioneObbligatoria
        ElseIf Item.IDAliquotaIVA.Equals(-1) Then
            Return CheckItemResult.AliquotaIVAObbligatoria
        ElseIf Item.IDRepartoCassa.Equals(-1) Then
            Return CheckItemResult.RepartoCassaObbligatorio
        ElseIf CategoriaRequired AndAlso Item.IDCategoria.Equals(-1) Then
            Return CheckItemResult.CategoriaObbligatoria
        ElseIf Item.FLAbilitaGestLotti AndAlso Item.GGConservazioneLotto.Equals(CShort(0)) Then
            ' Only a value of exactly 0 is rejected, and only when FLAbilitaGestLotti is True.
            Return CheckItemResult.GGConservazioneLottoZero
        ElseIf Item.FLAbilitaGestLotti AndAlso Item.GGConservazioneLottoATM.Equals(CShort(0)) Then
            Return CheckItemResult.GGConservazioneLottoATMZero
        ElseIf Item.HoReCaCodTipoArt = HoReCaTipoArt.Variante AndAlso Item.HoReCaCodTipoVariante = HoReCaTipoVar.Nessuno Then
            ' A Variante article must carry a variant type other than Nessuno; other article types
            ' are not checked for their variant type.
            Return CheckItemResult.HoReCaTipoVarianteErrato
        Else
            ' Although Item is passed ByRef, CheckItem only reads it and changes none of its
            ' fields.
            Return CheckItemResult.OK
        End If

    End Function

    ''' <summary>
    ''' Verifica quanto articoli sono presenti nella tabella
    ''' </summary>
    ''' <param name="Filter">Eventuale criterio di ricerca</param>
    ''' <returns></returns>
    Public Function [Count](Optional ByVal Filter As String = Nothing) As Integer
        Dim SQLString As String
        Dim SQLServer As MSSqlServer
        Dim Result As Integer

        ' Same count as GetPageCount, without the page arithmetic or the debug log line.
        SQLString = String.Format("SELECT COUNT(*) FROM {0}", TableName)

        If Not String.IsNullOrWhiteSpace(Filter) Then
            SQLString = SQLString & " WHERE " & Filter
        End If

        SQLServer = New MSSqlServer()

        Result = CInt(SQLServer.ExecuteScalar(SQLString, _DBConn))

        Return Result
    End Function

    ''' <summary>
    ''' Recupera l'elenco degli articoli disponibili in base ai parametri ricevuti
    ''' </summary>
    ''' <param name="ValoreFiltro">Valore da cercare negli articoli (ricerca per ID articoli il cui codice OPPURE parte della descrizione breve CONTIENE quanto ricevuto)</param>
    ''' <param name="IDClusterPrezzi">ID Cluster Prezzi da utilizzare nella ricerca delle info sul prezzo</param>
    ''' <param name="CodPrezzoVend">Codice prezzo di vendita su cui verificare l'esistenza dell'articolo</param>
    ''' <returns></returns>
    Public Function TPTouch_ItemList(ByVal ValoreFiltro As String, ByVal IDClusterPrezzi As Integer, ByVal CodPrezzoVend As Short) As DataTable
        Dim Pars As StoredProcedureProperty
        Dim SQLServer As MSSqlServer
        Dim Result As DataTable
        Dim Filtro As String = String.Empty
        Dim FiltroCod As String = String.Empty

        ' Builds the two search strings: a leading "?" selects description search, anything else
        ' code search, and Nothing or blank input leaves both empty.
        If Not String.IsNullOrWhiteSpace(ValoreFiltro) Then
            ' "?latte" becomes Filtro "%latte%" with FiltroCod left empty; the text after "?" is
            ' used untrimmed.
            If ValoreFiltro.StartsWith("?") Then
                'Ci troviamo nel caso in cui si cerca per frase
                Filtro = String.Concat("%", ValoreFiltro.Remove(0, 1), "%")
            Else
                'Ci troviamo nel caso in cui si cerca per codice
                If ValoreFiltro.Contains("*") Then
                    ' Asterisks become percent signs, so "AB*12" is sent as "AB%12".
                    FiltroCod = ValoreFiltro.Replace("*", "%")
                Else
                    ' Without an asterisk the code is sent as typed, with no percent signs added
                    ' here.
                    FiltroCod = ValoreFiltro
                End If
            End If
        End If

        Pars = New StoredProcedureProperty("uspGetListaArticoliLight", Nothing, Nothing)
        Pars.ParametersName = {"@IDClusterPrezzi", "@Descrizione", "@Codice", "@CodPrezzoVend"}
        ' Both strings are always sent, at least one of them empty, together with the price
        ' cluster and the price code.
        Pars.ParametersValue = {IDClusterPrezzi, Filtro, FiltroCod, CodPrezzoVend}

        SQLServer = New MSSqlServer

        Result = SQLServer.GetDataTable(Pars, _DBConn)

        Return Result
    End Function

    ''' <summary>
    ''' Recupera la lista degli articoli presenti nel DB applicando i filtri previsti dai parametri ricevuti
    ''' </summary>
    ''' <param name="IDForn">Id del fornitore (opzionale)</param>
    ''' <param name="ArtHoReCaIDPV">Id del punto vendita (opzionale)</param>
    ''' <param name="Fields">Lista dei campi da estrarre dalla vista di ricerca, se nothing vengono estratti tutti i campi</param>
    ''' <param name="Filter">Filtro (SQL Where) da applicare alla query di selezione, se nothing non viene applicato nessun filtro</param>
    ''' <param name="Sort">Ordinamento da applicare alla query di selezione, se nothing non viene applicato un ordinamento</param>
    ''' <returns>DataTable dei dati</returns>
    Public Function SelectionItemList(Optional ByVal IDForn As Integer = -1, Optional ByVal ArtHoReCaIDPV As Integer = -1, Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQLString As String
        Dim FieldsString As String

        ' Reads viewElencoArticoli; the default select list is qualified as viewElencoArticoli.*
        ' so that columns from the optional joins stay out unless Fields names them.
        SQLString = "SELECT {0} FROM viewElencoArticoli"

        ' Eventuali campi da selezionare
        If (Fields Is Nothing) OrElse (Fields.Length.Equals(0)) Then
            FieldsString = "viewElencoArticoli.*"
        Else
            FieldsString = String.Join(",", Fields)
        End If

        SQLString = String.Format(SQLString, FieldsString)

        If IDForn <> -1 Then
            ' With IDForn set to 5, the INNER JOIN keeps only articles linked to IDFornitore 5 in
            ' Fornitore_Articoli; with -1 no join is added.
            SQLString &= String.Format(" INNER JOIN Fornitore_Articoli ON Fornitore_Articoli.IDArt = viewElencoArticoli.IDArt AND Fornitore_Articoli.IDFornitore = {0}", IDForn)
        End If

        If ArtHoReCaIDPV <> -1 Then
            ' The LEFT JOIN keeps every article and adds the viewArticolo_PuntoVendita_HoReCa row
            ' for the given IDPV where one exists; the IDPV test sits in ON rather than WHERE, so
            ' articles without a match stay with NULL columns. For 12 the text reads "LEFT JOIN
            ' viewArticolo_PuntoVendita_HoReCa ON viewArticolo_PuntoVendita_HoReCa.IDPV = 12 AND
            ' viewArticolo_PuntoVendita_HoReCa.IDArt = viewElencoArticoli.IDArt".
            SQLString &= String.Format(" LEFT JOIN {0} ON {1}.{2} = {3} AND {4}.{5} = viewElencoArticoli.{6}", _
                                       "viewArticolo_PuntoVendita_HoReCa", "viewArticolo_PuntoVendita_HoReCa", "IDPV", ArtHoReCaIDPV, "viewArticolo_PuntoVendita_HoReCa", TableField_ID, TableField_ID)
        End If

        'condizioni di filtro
        If Not String.IsNullOrWhiteSpace(Filter) Then
            ' Filter and Sort follow the joins, so they may use columns of the joined tables, and
            ' names present in more than one source, such as IDArt, must be qualified once a join
            ' is added.
            SQLString &= " WHERE " & Filter
        End If

        'condizioni di ordinamento
        If Not String.IsNullOrWhiteSpace(Sort) Then
            SQLString &= " ORDER BY " & Sort
        End If

        ' Nothing is passed where ItemList passes the key column name.
        Return (New MSSqlServer()).GetDataTable(SQLString, _DBConn, Nothing, 360)
    End Function

    Public Sub UnisciArticolo(ByVal IDArtSorgente As Integer, ByVal IDArtDestinazione As Integer, ByVal EreditaPrezziAcquisto As Boolean, ByVal EreditaPrezziVendita As Boolean)
        ' Passes the source and destination IDs and the two Eredita flags, as Boolean values, to
        ' uspUnisciArticolo; what passes from one article to the other is decided inside the
        ' procedure.
        Dim SQLServer As New MSSqlServer()
        Dim Pars As StoredProcedureProperty

        Pars = New StoredProcedureProperty("uspUnisciArticolo", Nothing, Nothing)
        Pars.ParametersName = {"@IDArtSorgente", "@IDArtDestinazione", "@EreditaPrezziAcq", "@EreditaPrezziVend"}

        Pars.ParametersValue = {IDArtSorgente, IDArtDestinazione, EreditaPrezziAcquisto, EreditaPrezziVendita}

        SQLServer.ExecStoredProcedure(Pars, _DBConn, ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Assegna ad una riga già creata, ma vuota, la nuova struttura articolo passata come parametro.
    ''' Serve a mantenere un datatable in "sincronia" con i dati in memoria.
    ''' <IMPORTANTE!!! in caso di modifica della struttura dati per gli articoli, deve essere modificata anche questa procedura!!!/>
    ''' </summary>
    ''' <param name="Item">Articolo da assegnare alla riga datatable</param>
    ''' <param name="ItemRow">Riga in cui verranno memorizzate le info dello specificato articolo</param>
    ''' <param name="UnitaMisura">DataTable delle unità di misura disponibili in modo da gestire correttamente il codice dell'unità di misura. 
    ''' Se l'argomento viene ricevuto come Nothing, non verrà aggiornata la relativa informazione</param>
    ''' <remarks></remarks>
    Public Shared Sub Item2DataRow(ByVal Item As Articolo, ByRef ItemRow As DataRow, ByRef UnitaMisura As DataTable)
        ' Copies the struct into an existing DataRow column by column and needs no connection,
        ' since the method is Shared. Every column named here must exist in the row's table,
        ' because DataRow.Item with an unknown column name throws ArgumentException.
        ItemRow.Item(TableField_ID) = Item.ID
        ' Enum values are written as numeric text, the same form AddItem and UpdItem send to the
        ' procedures.
        ItemRow.Item(TableField_CodStato) = CType(Item.CodStato, Integer).ToString("D")
        ItemRow.Item(TableField_Codice) = Item.Codice
        ItemRow.Item(TableField_Descrizione) = Item.Descrizione
        ItemRow.Item(TableField_DescrBreve) = Item.DescrBreve
        ItemRow.Item(TableField_CodTipoVendArt) = CType(Item.CodTipoVendArt, Integer).ToString("D")
        ItemRow.Item(TableField_IDGruppoArt) = Item.IDGruppoArt
        ItemRow.Item(TableField_IDCategoria) = Item.IDCategoria
        ItemRow.Item(TableField_IDClasse) = Item.IDClasse
        ItemRow.Item(TableField_IDSottoClasse) = Item.IDSottoClasse
        ItemRow.Item(TableField_IDAliquotaIVA) = Item.IDAliquotaIVA
        ItemRow.Item(TableField_IDUnitaMisuraConf) = Item.IDUnitaMisuraConf
        ItemRow.Item(TableField_IDRepartoCassa) = Item.IDRepartoCassa
        ItemRow.Item(TableField_IDProduttore) = Item.IDProduttore
        ItemRow.Item(TableField_CodPosizionamento) = CType(Item.CodPosizionamento, Integer).ToString("D")
        ItemRow.Item(TableField_CodStagionalita) = CType(Item.CodStagionalita, Integer).ToString("D")
        ItemRow.Item(TableField_IDProvenienza) = Item.IDProvenienza
        ItemRow.Item(TableField_IDComposizione) = Item.IDComposizione
        ItemRow.Item(TableField_Nota) = Item.Nota
        ItemRow.Item(TableField_QtaConf) = Item.QtaConf
        ItemRow.Item(TableField_PathImmagine) = Item.PathImmagine
        ItemRow.Item(TableField_FLImgToEComm) = Item.FLImgToEComm
        ItemRow.Item(TableField_DescrEtichettaRiga1) = Item.DescrEtichettaRiga1
        ItemRow.Item(TableField_DescrEtichettaRiga2) = Item.DescrEtichettaRiga2
        ItemRow.Item(TableField_IDLayoutEtichettaStandard) = Item.IDLayoutEtichettaStandard
        ItemRow.Item(TableField_IDLayoutEtichettaOfferta) = Item.IDLayoutEtichettaOfferta
        ItemRow.Item(TableField_IDLayoutEtichettaProdotto) = Item.IDLayoutEtichettaProdotto
        ItemRow.Item(TableField_NumEtichetteStandard) = Item.NumEtichetteStandard
        ItemRow.Item(TableField_NumEtichetteOfferta) = Item.NumEtichetteOfferta
        ItemRow.Item(TableField_OrdEtichetteFlussoTerm) = Item.OrdEtichetteFlussoTerm
        ItemRow.Item(TableField_IDLayoutEtichettaStampare) = Item.IDLayoutEtichettaStampare
        ItemRow.Item(TableField_NumEtichetteStampare) = Item.NumEtichetteStampare
        ItemRow.Item(TableField_IDLayoutEtichettaProdottoStampare) = Item.IDLayoutEtichettaProdottoStampare
        ItemRow.Item(TableField_NumEtichetteProdottoStampare) = Item.NumEtichetteProdottoStampare
        ItemRow.Item(TableField_OpzioniVendita_CodImpostaPrezzo) = CType(Item.OpzioniVendita_CodImpostaPrezzo, Integer).ToString("D")
        ItemRow.Item(TableField_OpzioniVendita_CodImpostaQuantita) = CType(Item.OpzioniVendita_CodImpostaQuantita, Integer).ToString("D")
        ItemRow.Item(TableField_OpzioniVendita_ResoConsentito) = Item.OpzioniVendita_ResoConsentito
        ItemRow.Item(TableField_OpzioniVendita_ScontiSubtotale) = Item.OpzioniVendita_ScontiSubtotale
        ItemRow.Item(TableField_OpzioniVendita_Scontabile) = Item.OpzioniVendita_Scontabile
        ItemRow.Item(TableField_OpzioniVendita_ObbligoCodiceAccessorio) = Item.OpzioniVendita_ObbligoCodiceAccessorio
        ItemRow.Item(TableField_OpzioniVendita_FinalizzaScontrino) = Item.OpzioniVendita_FinalizzaScontrino
        ItemRow.Item(TableField_OpzioniVendita_VerQtaResidua) = Item.OpzioniVendita_VerQtaResidua
        ItemRow.Item(TableField_QRCode) = Item.QRCode
        ItemRow.Item(TableField_TimeStampCol) = Item.TimeStamp
        ItemRow.Item(TableField_FLInOfferta) = Item.InOfferta
        ItemRow.Item(TableField_CodRepartoCassa) = Item.CodRepartoCassa
        ItemRow.Item(TableField_DescrRepartoCassa) = Item.DescrRepartoCassa
        ItemRow.Item(TableField_CodCategoria) = Item.CodCategoria
        ItemRow.Item(TableField_CodClasse) = Item.CodClasse
        ' The unit code and symbol are looked up only when UnitaMisura is given; when it is
        ' Nothing those two columns keep their previous values. Rows.Find needs a primary key on
        ' that table and is searched with IDUnitaMisuraConf, and the ID must be present there,
        ' since the With block reads the found row without checking for Nothing.
        If Not UnitaMisura Is Nothing Then
            With UnitaMisura.Rows.Find(Item.IDUnitaMisuraConf)
                ItemRow.Item(TableField_CodUnitaMisuraConf) = .Item(TableField_Codice).ToString
                ItemRow.Item(TableField_UnitaMisuraConf) = .Item("Sigla").ToString
            End With
        End If
        ItemRow.Item(TableField_AliquotaIVA) = Item.AliquotaIVA
        ItemRow.Item(TableField_DescrStato) = Item.DescrStato

        'Gestione inizializzazione campi extra che verranno configurati dopo
        ItemRow.Item(TableField_CodUnitaMisuraAcq) = 0
        ' These columns are set to fixed starting values (0, 0D, False) instead of being taken
        ' from Item; struct fields not listed in this method, such as the lot, ingredient and
        ' e-commerce fields, are not copied and keep whatever the row held.
        ItemRow.Item(TableField_QtaGiacenza) = 0D
        ItemRow.Item(TableField_QtaMisuraGiacenza) = 0D
        ItemRow.Item(TableField_HasDiBa) = False
    End Sub

    ''' <summary>
    ''' Recupera l'id dell'abbinamento Distinta Base - Articolo nella tabella Distinta Base (ArticoloCompDistinteBase) più recente sulla base dei parametri ricevuti
    ''' </summary>
    ''' <param name="IDPV">ID Punto Vendita.</param>
    ''' <param name="IDArt">ID Articolo.</param>
    ''' <returns>Id dell'abbinamento Distinta Base - Articolo nella tabella Distinta Base (ArticoloCompDistinteBase) più recente sulla base dei parametri ricevuti, 0 se non ancora presente.</returns>
    Public Function GetIDUltimoAbbinamentoCompDistintaBase(ByVal IDPV As Integer, ByVal IDArt As Integer) As Integer
        Dim SQLString As String
        Dim SQLServer As MSSqlServer

        ' Calls the scalar function with IDPV first and IDArt second, in the order of its two
        ' arguments, and converts the result with CInt.
        SQLString = String.Format("SELECT dbo.ufnGetIDUltimoAbbinamentoArticoloCombDistintaBase ({0}, {1})", _
                                  IDPV, IDArt)

        SQLServer = New MSSqlServer

        Return CInt(SQLServer.ExecuteScalar(SQLString, _DBConn))
    End Function

    ''' <summary>
    ''' Reset del FlImgToEComm di un'articolo
    ''' </summary>
    ''' <param name="IDArt">ID dell'articolo nella tabella</param>
    ''' <remarks></remarks>
    Public Sub ResetFLImgTOEComm(ByVal IDArt As Integer)
        Dim SQLString As String
        Dim SQLServer As MSSqlServer

        ' A direct UPDATE on the base table for one article rather than a procedure call; it
        ' changes only that flag and sends no row version.
        SQLString = String.Format("UPDATE Articolo SET FLImgTOEComm = 0 WHERE IDArt = {0}", IDArt)

        SQLServer = New MSSqlServer

        SQLServer.ExecuteNonQuery(SQLString, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Recupera la data dell'ultima vendita in cassa di un articolo
    ''' </summary>
    ''' <param name="IDArt">ID dell'articolo</param>
    ''' <returns></returns>
    Public Function GetDataUltimaVenditaCasse(ByVal IDArt As Integer) As Date
        Dim SQLString As String
        Dim SQLServer As MSSqlServer

        ' Reads the same view column GetItem stores in DataUltimaVenditaCasse, converted with
        ' CDate.
        SQLString = String.Format("SELECT DataUltimaVenditaCasse FROM viewArticolo WHERE IDArt = {0}", IDArt)

        SQLServer = New MSSqlServer

        Return CDate(SQLServer.ExecuteScalar(SQLString, _DBConn))
    End Function

    ''' <summary>
    ''' Recupera l'aliquota IVA di un articolo
    ''' </summary>
    ''' <param name="IDArt">ID dell'articolo</param>
    ''' <returns></returns>
    Public Function GetAliquotaIVA(ByVal IDArt As Integer) As Decimal
        Dim SQLString As String
        Dim SQLServer As MSSqlServer

        ' Reads the AliquotaIVA column of the view for one article, the same value GetItem stores
        ' in Articolo.AliquotaIVA, converted with CDec.
        SQLString = String.Format("SELECT TOP 1 AliquotaIVA FROM viewArticolo WHERE IDArt = {0}", IDArt)

        SQLServer = New MSSqlServer

        Return CDec(SQLServer.ExecuteScalar(SQLString, _DBConn))
    End Function

#End Region

#Region "Function e Sub New/Dispose"

    Public Sub New(ByVal DBParams As DBParameters)
        Dim SQLServer As MSSqlServer = New MSSqlServer()

        ' Opens the connection once for the whole life of the object; each instance owns its own
        ' connection, which stays open until Dispose, so instances belong in a Using block or need
        ' an explicit Dispose.
        _DBConn = SQLServer.OpenDBConn(DBParams, 400, 120)
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set by the first Dispose so that later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The connection is released only on the disposing path; Dispose(False) releases nothing
        ' but still marks the object as disposed.
        If Not Me.disposedValue Then
            If disposing Then
                ' Close, then Dispose, then Nothing, so a repeated release finds nothing left to
                ' close.
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean)
        Dispose(True)
        ' Dispose(True) has already released the connection, so the garbage collector is told not
        ' to call a finalizer for this object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
