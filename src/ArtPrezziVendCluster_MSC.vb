' Code values for price recalculation: the kind of operation, the rounding, and the source and
' destination price slots. Source and destination codes differ: the source includes PrezzoAcq and
' the suggested price (99), so PrezzoVend2 is 4 as a source but 3 as a destination.
Partial Public Class ArtPrezziVendCluster : Inherits AnagBase
    Public Enum CodTipoCalcolo As Short
        AggiungiPerc = 1
        SottraiPerc = 2
        AggiungiVal = 3
        SottraiVal = 4
    End Enum

    Public Enum CodTipoArrotondamento As Short
        DueDeimali = 1
        UnDecimale = 2
        UnitaSuperiore = 3
        UnitaInferiore = 4
    End Enum


    Public Enum CodTipoPrezzoPartenza As Short
        PrezzoAcq = 1
        PrezzoVend = 2
        PrezzoVendIvato = 3
        PrezzoVend2 = 4
        PrezzoVendIvato2 = 5
        PrezzoVend3 = 6
        PrezzoVendIvato3 = 7
        PrezzoVend4 = 8
        PrezzoVendIvato4 = 9
        PrezzoVend5 = 10
        PrezzoVendIvato5 = 11
        PrezzoVendCons = 99
    End Enum

    ''' <summary>
    ''' There is no purchase price or suggested price here, so destination codes start at the net
    ''' PrezzoVend.
    ''' </summary>
    Public Enum CodTipoPrezzoDestinazione As Short
        PrezzoVend = 1
        PrezzoVendIvato = 2
        PrezzoVend2 = 3
        PrezzoVendIvato2 = 4
        PrezzoVend3 = 5
        PrezzoVendIvato3 = 6
        PrezzoVend4 = 7
        PrezzoVendIvato4 = 8
        PrezzoVend5 = 9
        PrezzoVendIvato5 = 10
    End Enum

End Class
