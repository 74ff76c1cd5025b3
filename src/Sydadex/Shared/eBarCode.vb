Namespace Global.Sydadex.[Shared]

    ''' <summary>
    ''' GS1 check digits (modulo 10): weights 3, 1, 3 ... from the rightmost digit of the body.
    ''' The same rule serves EAN-8, UPC-A, EAN-13 and EAN-14 (ITF-14) bodies.
    ''' </summary>
    Public NotInheritable Class eBarCode

        ''' <summary>The check digit of an EAN body (7, 11 or 12 digits): "400638133393" gives "1".</summary>
        Public Shared Function ComputeEANCheckDigit(ByVal Codice As String) As String
            Dim Somma As Integer = 0
            For i As Integer = 0 To Codice.Length - 1
                Dim Cifra As Integer = AscW(Codice(Codice.Length - 1 - i)) - AscW("0"c)
                Somma += If(i Mod 2 = 0, 3 * Cifra, Cifra)
            Next
            Return ((10 - Somma Mod 10) Mod 10).ToString
        End Function

        ''' <summary>The check digit of an EAN-14 (carton) body of 13 digits.</summary>
        Public Shared Function ComputeEANCartoneCheckDigit(ByVal Codice As String) As String
            Return ComputeEANCheckDigit(Codice)
        End Function

    End Class

End Namespace
