' Rules of ArticoloCodiciCassa that need no database: the code classification and CheckItem.
Public Class CodiciCassaRulesTests

    ''' <summary>
    ''' Builds an in-memory cash code with only its type and code set, so CheckItem runs without any
    ''' connection.
    ''' </summary>
    Private Shared Function Codice(ByVal Tipo As ArticoloCodiciCassa.Tipo, ByVal Code As String) As ArticoloCodiciCassa.ArticoloCodiceCassa
        Dim Item As New ArticoloCodiciCassa.ArticoloCodiceCassa
        Item.SetDefault()
        Item.CodTipo = Tipo
        Item.Codice = Code
        Return Item
    End Function

    ''' <summary>
    ''' Six digits are EAN_BILANCIA when they start with 2, as in "212345", and PLU_BREVE otherwise,
    ''' as in "123456". Thirteen digits are EAN_UPC and fourteen are EAN_CARTONE. Seven digits fit
    ''' no numeric type and fall to ALFANUM, as does any code with letters.
    ''' </summary>
    <Theory>
    <InlineData("212345", ArticoloCodiciCassa.Tipo.EAN_BILANCIA)>
    <InlineData("123456", ArticoloCodiciCassa.Tipo.PLU_BREVE)>
    <InlineData("4006381333931", ArticoloCodiciCassa.Tipo.EAN_UPC)>
    <InlineData("10012345678902", ArticoloCodiciCassa.Tipo.EAN_CARTONE)>
    <InlineData("1234567", ArticoloCodiciCassa.Tipo.ALFANUM)>
    <InlineData("AB-12", ArticoloCodiciCassa.Tipo.ALFANUM)>
    Public Sub GetTipoArtCodiceCassa_ClassifiesByPrefixAndLength(ByVal Code As String, ByVal Expected As ArticoloCodiciCassa.Tipo)
        Assert.Equal(Expected, New ArticoloCodiciCassa().GetTipoArtCodiceCassa(Code))
    End Sub

    ''' <summary>
    ''' The last digit of 4006381333931 is its check digit. Weights 1 and 3 alternate over the first
    ''' twelve digits: 4+0+0+18+3+24+1+9+3+9+9+9 = 89, and 10 - 9 = 1. Ending in 2 gives
    ''' CheckDigitErrato, and eleven digits give the length error. EAN_CARTONE reports the same
    ''' check-digit result as EAN_UPC. Letters fail the numeric test before any length test. A code
    ''' of spaces counts as missing.
    ''' </summary>
    <Theory>
    <InlineData(ArticoloCodiciCassa.Tipo.EAN_UPC, "4006381333931", ArticoloCodiciCassa.CheckItemResult.OK)>
    <InlineData(ArticoloCodiciCassa.Tipo.EAN_UPC, "4006381333932", ArticoloCodiciCassa.CheckItemResult.EAN_UPC_CheckDigitErrato)>
    <InlineData(ArticoloCodiciCassa.Tipo.EAN_UPC, "40063813339", ArticoloCodiciCassa.CheckItemResult.EAN_UPC_LunghezzaCodiceErrata)>
    <InlineData(ArticoloCodiciCassa.Tipo.EAN_UPC, "40063A", ArticoloCodiciCassa.CheckItemResult.CodiceNonNumerico)>
    <InlineData(ArticoloCodiciCassa.Tipo.EAN_CARTONE, "10012345678902", ArticoloCodiciCassa.CheckItemResult.OK)>
    <InlineData(ArticoloCodiciCassa.Tipo.EAN_CARTONE, "10012345678903", ArticoloCodiciCassa.CheckItemResult.EAN_UPC_CheckDigitErrato)>
    <InlineData(ArticoloCodiciCassa.Tipo.EAN_BILANCIA, "312345", ArticoloCodiciCassa.CheckItemResult.EAN_BILANCIA_CifraInizialeErrata)>
    <InlineData(ArticoloCodiciCassa.Tipo.EAN_BILANCIA, "21234", ArticoloCodiciCassa.CheckItemResult.EAN_BILANCIA_LunghezzaCodiceErrata)>
    <InlineData(ArticoloCodiciCassa.Tipo.PLU_BREVE, "123456", ArticoloCodiciCassa.CheckItemResult.OK)>
    <InlineData(ArticoloCodiciCassa.Tipo.PLU_BREVE, "1234567", ArticoloCodiciCassa.CheckItemResult.PLU_BREVE_LunghezzaCodiceErrata)>
    <InlineData(ArticoloCodiciCassa.Tipo.ALFANUM, " ", ArticoloCodiciCassa.CheckItemResult.CodiceObbligatorio)>
    <InlineData(ArticoloCodiciCassa.Tipo.ALFANUM, "AB-12", ArticoloCodiciCassa.CheckItemResult.OK)>
    Public Sub CheckItem_AppliesTheRulesOfEachCodeType(ByVal Tipo As ArticoloCodiciCassa.Tipo, ByVal Code As String, ByVal Expected As ArticoloCodiciCassa.CheckItemResult)
        Assert.Equal(Expected, New ArticoloCodiciCassa().CheckItem(Codice(Tipo, Code)))
    End Sub

    ''' <summary>
    ''' A reward code must carry a point cost, a collection and a card category. CheckItem reports
    ''' the first one still unset, in that order, so each assignment moves the result to the next
    ''' fault until OK.
    ''' </summary>
    <Fact>
    Public Sub CheckItem_RewardCodeNeedsCostCollectionAndCategory()
        Dim Item = Codice(ArticoloCodiciCassa.Tipo.PREMIO_FIDELITY, "900001")
        Dim dbCodici As New ArticoloCodiciCassa()
        Assert.Equal(ArticoloCodiciCassa.CheckItemResult.CostoPuntiErrato, dbCodici.CheckItem(Item))
        Item.CostoPunti = 100
        Assert.Equal(ArticoloCodiciCassa.CheckItemResult.RaccoltaFidelityErrata, dbCodici.CheckItem(Item))
        Item.IDRaccoltaFid = 1
        Assert.Equal(ArticoloCodiciCassa.CheckItemResult.CategoriaFidelityErrata, dbCodici.CheckItem(Item))
        Item.IDCategoriaTessFid = 1
        Assert.Equal(ArticoloCodiciCassa.CheckItemResult.OK, dbCodici.CheckItem(Item))
    End Sub

End Class
