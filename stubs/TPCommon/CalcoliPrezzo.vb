' Stand-in for the maker's helper library (its price helpers), which is not to be had.
' Percentages are in points (22 = 22 %).
Namespace TPCommon

    Public Module CalcoliPrezzo

        Public Function MenoIVA(ByVal PrezzoIvato As Decimal, ByVal AliquotaIVA As Decimal, ByVal Decimali As Integer) As Decimal
            Return Math.Round(PrezzoIvato / (1D + AliquotaIVA / 100D), Decimali, MidpointRounding.AwayFromZero)
        End Function

        Public Function PiuIVA(ByVal Prezzo As Decimal, ByVal AliquotaIVA As Decimal, ByVal Decimali As Integer) As Decimal
            Return Math.Round(Prezzo * (1D + AliquotaIVA / 100D), Decimali, MidpointRounding.AwayFromZero)
        End Function

        Public Function PiuPercentuale(ByVal Valore As Decimal, ByVal Percentuale As Decimal) As Decimal
            Return Valore + Valore * Percentuale / 100D
        End Function

        Public Function CalcolaMargine(ByVal PrezzoVend As Decimal, ByVal PrezzoAcq As Decimal) As Decimal
            If PrezzoVend = 0D Then Return 0D
            Return (PrezzoVend - PrezzoAcq) / PrezzoVend * 100D
        End Function

        Public Function CalcolaRicarico(ByVal PrezzoVend As Decimal, ByVal PrezzoAcq As Decimal) As Decimal
            If PrezzoAcq = 0D Then Return 0D
            Return (PrezzoVend - PrezzoAcq) / PrezzoAcq * 100D
        End Function

    End Module

End Namespace
