Namespace Global.Sydadex.[Shared]

    ''' <summary>
    ''' Price arithmetic. Percentages and VAT rates are on a 0-100 scale (22 means 22%). Results
    ''' are not rounded: the callers round or the database scale does. A zero divisor gives 0.
    ''' </summary>
    Public NotInheritable Class MathFunctions

        ''' <summary>The price less VAT: 12.20 at 22 gives 10.</summary>
        Public Shared Function MenoIVA(ByVal PrezzoIvato As Decimal, ByVal AliquotaIVA As Decimal) As Decimal
            Return PrezzoIvato * 100D / (100D + AliquotaIVA)
        End Function

        ''' <summary>The price plus VAT: 10 at 22 gives 12.20.</summary>
        Public Shared Function PiuIVA(ByVal Prezzo As Decimal, ByVal AliquotaIVA As Decimal) As Decimal
            Return Prezzo + Prezzo * AliquotaIVA / 100D
        End Function

        ''' <summary>The margin as a percentage of the sale price: sale 2, purchase 1.50 gives 25.</summary>
        Public Shared Function CalcolaMargine(ByVal PrezzoVend As Decimal, ByVal PrezzoAcq As Decimal) As Decimal
            If PrezzoVend = 0D Then Return 0D
            Return (PrezzoVend - PrezzoAcq) * 100D / PrezzoVend
        End Function

        ''' <summary>The markup as a percentage of the purchase price: sale 2, purchase 1.60 gives 25.</summary>
        Public Shared Function CalcolaRicarico(ByVal PrezzoVend As Decimal, ByVal PrezzoAcq As Decimal) As Decimal
            If PrezzoAcq = 0D Then Return 0D
            Return (PrezzoVend - PrezzoAcq) * 100D / PrezzoAcq
        End Function

        ''' <summary>The value increased by a percentage: 1.60 and 25 give 2.</summary>
        Public Shared Function PiuPercentuale(ByVal Valore As Decimal, ByVal Percentuale As Decimal) As Decimal
            Return Valore + Valore * Percentuale / 100D
        End Function

    End Class

End Namespace
