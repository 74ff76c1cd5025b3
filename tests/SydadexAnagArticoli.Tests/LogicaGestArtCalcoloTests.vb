Imports System.Collections.ObjectModel
Imports Sydadex.Anag.Articoli
Imports Xunit
Imports P = Sydadex.Anag.Articoli.ArtPrezziVendCluster

''' <summary>
''' The LogicaGestArt jobs that need no database, through its parameterless constructor: the
''' bulk price calculation (CalcolaPrezziVendita) and the backup files of the two repricing
''' sessions (GetPrzVendArtBakFullFileName, GetPrzVendArtFromBackup, RestoreInfoGestPrzVendArt).
''' </summary>
Public Class LogicaGestArtCalcoloTests

    ''' <summary>One price row as the calculation session reads it (view viewArticolo_PrezzoVendCluster).</summary>
    Private Shared Function PrezziVend(PrezzoAcq As Decimal, PrezzoVend As Decimal, PrezzoVendIvato As Decimal,
                                       Optional AliquotaIVA As Decimal = 22D) As DataTable
        ' The restore test reads this table back under the same name.
        Dim DT As New DataTable("Articolo_PrezzoVendCluster")
        DT.Columns.Add("IDArt", GetType(Integer))
        For Each Col In {"PrezzoAcq", "AliquotaIVA", "PrezzoVendConsigliato"}
            DT.Columns.Add(Col, GetType(Decimal))
        Next
        ' Five price levels: the empty suffix is level 1, then 2 to 5, each with net price,
        ' VAT-inclusive price, markup and margin.
        For Each Suffix In {"", "2", "3", "4", "5"}
            For Each Col In {"PrezzoVend", "PrezzoVendIvato", "PercRicarico", "PercMargine"}
                ' With a default of 0, columns the caller leaves alone read as 0 and not DBNull;
                ' the checks on untouched levels rely on it.
                DT.Columns.Add(Col & Suffix, GetType(Decimal)).DefaultValue = 0D
            Next
        Next
        Dim Row As DataRow = DT.NewRow()
        Row("IDArt") = 1
        Row("PrezzoAcq") = PrezzoAcq
        Row("AliquotaIVA") = AliquotaIVA
        ' The suggested price is always 5, the start of the PrezzoVendCons case.
        Row("PrezzoVendConsigliato") = 5D
        Row("PrezzoVend") = PrezzoVend
        Row("PrezzoVendIvato") = PrezzoVendIvato
        DT.Rows.Add(Row)
        Return DT
    End Function

    Private Shared Function Calcola(DT As DataTable, Partenza As P.CodTipoPrezzoPartenza, Destinazione As P.CodTipoPrezzoDestinazione,
                                    Calcolo As P.CodTipoCalcolo, Valore As Decimal, Arrot As P.CodTipoArrotondamento) As DataRow
        ' CalcolaPrezziVendita changes the table in place; the single row is returned for the
        ' assertions.
        Call New LogicaGestArt().CalcolaPrezziVendita(DT, Partenza, Destinazione, Calcolo, Valore, Arrot)
        Return DT.Rows(0)
    End Function

#Region "CalcolaPrezziVendita"

    ' The worked examples of the comments: 2.00 with 10% gives 2.20 (adding) and 1.80 (subtracting).
    <Theory>
    <InlineData(P.CodTipoCalcolo.AggiungiPerc, "10", "2.20")>
    <InlineData(P.CodTipoCalcolo.SottraiPerc, "10", "1.80")>
    <InlineData(P.CodTipoCalcolo.AggiungiVal, "0.35", "2.35")>
    <InlineData(P.CodTipoCalcolo.SottraiVal, "0.35", "1.65")>
    Public Sub CalcoloApplicaPercentualeOImportoAlPrezzoDiPartenza(Calcolo As P.CodTipoCalcolo, Valore As String, Atteso As String)
        ' Starts from the level 1 net price 2.00 at the default 22% VAT; the starting
        ' PrezzoVendIvato 2.44 is replaced.
        Dim Row = Calcola(PrezziVend(1D, 2D, 2.44D), P.CodTipoPrezzoPartenza.PrezzoVend, P.CodTipoPrezzoDestinazione.PrezzoVend,
                          Calcolo, Decimal.Parse(Valore, Globalization.CultureInfo.InvariantCulture), P.CodTipoArrotondamento.DueDeimali)
        Dim Prezzo As Decimal = Decimal.Parse(Atteso, Globalization.CultureInfo.InvariantCulture)

        Assert.Equal(Prezzo, CDec(Row("PrezzoVend")))
        ' Only the net destination is rounded: 2.20 times 1.22 gives 2.684, three decimals, even
        ' with DueDeimali.
        Assert.Equal(Prezzo * 1.22D, CDec(Row("PrezzoVendIvato")))
    End Sub

    ' The rounding examples of the comments: 2.345 -> 2.35, 2.25 -> 2.3, 2.01 -> 3 but 3.00 stays 3, 2.99 -> 2.
    <Theory>
    <InlineData(P.CodTipoArrotondamento.DueDeimali, "2.345", "2.35")>
    <InlineData(P.CodTipoArrotondamento.UnDecimale, "2.25", "2.3")>
    <InlineData(P.CodTipoArrotondamento.UnitaSuperiore, "2.01", "3")>
    <InlineData(P.CodTipoArrotondamento.UnitaSuperiore, "3.00", "3")>
    <InlineData(P.CodTipoArrotondamento.UnitaInferiore, "2.99", "2")>
    Public Sub ArrotondamentoDelNuovoPrezzo(Arrot As P.CodTipoArrotondamento, Partenza As String, Atteso As String)
        Dim Prezzo As Decimal = Decimal.Parse(Partenza, Globalization.CultureInfo.InvariantCulture)
        ' AggiungiVal with 0 leaves the start price as it is, so only the rounding works on it;
        ' the VAT-inclusive start 0 plays no part.
        Dim Row = Calcola(PrezziVend(1D, Prezzo, 0D), P.CodTipoPrezzoPartenza.PrezzoVend, P.CodTipoPrezzoDestinazione.PrezzoVend,
                          P.CodTipoCalcolo.AggiungiVal, 0D, Arrot)

        ' 2.345 and 2.25 round their half up; UnitaSuperiore moves to the next whole number unless
        ' the price is already whole; UnitaInferiore drops the decimals.
        Assert.Equal(Decimal.Parse(Atteso, Globalization.CultureInfo.InvariantCulture), CDec(Row("PrezzoVend")))
    End Sub

    <Fact>
    Public Sub DestinazioneNettaRicavaIvatoRicaricoEMargine()
        ' From the purchase price 1.60 plus 25% to PrezzoVend3: net 2.00, with VAT 2.44,
        ' markup 25% on the purchase price and margin 20% on the sale price. Prices 1 are left as they were.
        Dim Row = Calcola(PrezziVend(1.6D, 1.9D, 2.318D), P.CodTipoPrezzoPartenza.PrezzoAcq, P.CodTipoPrezzoDestinazione.PrezzoVend3,
                          P.CodTipoCalcolo.AggiungiPerc, 25D, P.CodTipoArrotondamento.DueDeimali)

        ' The start is PrezzoAcq 1.6, not the level 1 net price 1.9.
        Assert.Equal(2D, CDec(Row("PrezzoVend3")))
        Assert.Equal(2.44D, CDec(Row("PrezzoVendIvato3")))
        Assert.Equal(25D, CDec(Row("PercRicarico3")))
        Assert.Equal(20D, CDec(Row("PercMargine3")))
        ' Level 1 keeps 1.9 and its default markup 0.
        Assert.Equal(1.9D, CDec(Row("PrezzoVend")))
        Assert.Equal(0D, CDec(Row("PercRicarico")))
    End Sub

    <Fact>
    Public Sub DestinazioneIvataTieneIlPrezzoArrotondatoEScorporaLIva()
        ' The VAT-inclusive 10.00 plus 2.20 is the shelf price 12.20; the net price is 10 and
        ' markup and margin are computed on it against the purchase price 8.
        Dim Row = Calcola(PrezziVend(8D, 0D, 10D), P.CodTipoPrezzoPartenza.PrezzoVendIvato, P.CodTipoPrezzoDestinazione.PrezzoVendIvato,
                          P.CodTipoCalcolo.AggiungiVal, 2.2D, P.CodTipoArrotondamento.DueDeimali)

        ' The rounded VAT-inclusive price is kept and the net price derived from it: 12.2 / 1.22 =
        ' 10.
        Assert.Equal(12.2D, CDec(Row("PrezzoVendIvato")))
        Assert.Equal(10D, CDec(Row("PrezzoVend")))
        Assert.Equal(25D, CDec(Row("PercRicarico")))
        Assert.Equal(20D, CDec(Row("PercMargine")))
    End Sub

    <Fact>
    Public Sub PartenzaDalPrezzoConsigliatoVersoIvato5EAcquistoZero()
        ' PrezzoVendCons starts from column PrezzoVendConsigliato (5.00): plus 10% is the shelf price
        ' 5.50, net of 10% VAT 5.00. A zero purchase price gives markup 0 and margin 100.
        Dim Row = Calcola(PrezziVend(0D, 0D, 0D, 10D), P.CodTipoPrezzoPartenza.PrezzoVendCons, P.CodTipoPrezzoDestinazione.PrezzoVendIvato5,
                          P.CodTipoCalcolo.AggiungiPerc, 10D, P.CodTipoArrotondamento.UnDecimale)

        ' Rounding to one decimal leaves 5.5 as it is.
        Assert.Equal(5.5D, CDec(Row("PrezzoVendIvato5")))
        Assert.Equal(5D, CDec(Row("PrezzoVend5")))
        Assert.Equal(0D, CDec(Row("PercRicarico5")))
        ' Markup on a purchase price of 0 would divide by zero and is given as 0; margin is (5 -
        ' 0) / 5 = 100%.
        Assert.Equal(100D, CDec(Row("PercMargine5")))
    End Sub

#End Region

#Region "Backup of the calculation session"

    <Fact>
    Public Sub NomeFileBackupContieneLeImpostazioni()
        ' Cluster 3, no supplier (-1 written as 0), value 12.5 -> 1250; digits past the second decimal are dropped.
        Dim FileName As String = New LogicaGestArt().GetPrzVendArtBakFullFileName(3, -1, P.CodTipoPrezzoPartenza.PrezzoVendIvato,
            P.CodTipoPrezzoDestinazione.PrezzoVend2, P.CodTipoCalcolo.SottraiVal, 12.509D, P.CodTipoArrotondamento.UnitaInferiore)

        ' The file goes in the Tmp folder under the application base directory, which the test
        ' expects to exist after the call.
        Assert.Equal(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tmp"), IO.Path.GetDirectoryName(FileName))
        Assert.True(IO.Directory.Exists(IO.Path.GetDirectoryName(FileName)))
        ' The fields follow the argument order, joined by underscores with one more before .xml:
        ' cluster 3, supplier 0, the three calculation codes, value 1250 (12.509 cut to 12.50,
        ' times 100) and the rounding code.
        Assert.Equal("GestPrzVendArtBak_3_0_3_3_4_1250_4_.xml", IO.Path.GetFileName(FileName))
    End Sub

    <Fact>
    Public Sub RipristinoSessioneCalcoloDaFileDiBackup()
        Dim Logica As New LogicaGestArt()
        ' The backup dataset holds only the price table, so the settings the restore gives back
        ' must come from this file name.
        Dim FileName As String = Logica.GetPrzVendArtBakFullFileName(7, 12, P.CodTipoPrezzoPartenza.PrezzoVendCons,
            P.CodTipoPrezzoDestinazione.PrezzoVendIvato5, P.CodTipoCalcolo.AggiungiPerc, 2.5D, P.CodTipoArrotondamento.UnDecimale)
        Dim Bak As New DataSet("Bak")
        Dim DT As DataTable = PrezziVend(1D, 2D, 2.44D)
        ' A second article, 9, with only IDArt set.
        Dim Row9 As DataRow = DT.NewRow()
        Row9("IDArt") = 9
        DT.Rows.Add(Row9)
        Bak.Tables.Add(DT)
        ' WriteSchema writes the table schema inline with the data.
        Bak.WriteXml(FileName, XmlWriteMode.WriteSchema)

        Dim Letto As DataSet = Nothing
        Dim IDCluster, IDForn As Integer
        ' IDArts starts with 4; the restore adds the articles of the file without clearing it,
        ' giving 4, 1, 9.
        Dim IDArts As New Collection(Of Integer) From {4}
        Dim Partenza As P.CodTipoPrezzoPartenza, Destinazione As P.CodTipoPrezzoDestinazione
        Dim Calcolo As P.CodTipoCalcolo, Arrot As P.CodTipoArrotondamento, Valore As Decimal
        ' Letto starts as Nothing and the variables passed after FileName are unset; the call
        ' fills all of them.
        Logica.RestoreInfoGestPrzVendArt(Letto, FileName, IDCluster, IDForn, IDArts, Partenza, Destinazione, Calcolo, Valore, Arrot)

        Assert.Equal(2D, CDec(Letto.Tables("Articolo_PrezzoVendCluster").Rows(0)("PrezzoVend")))
        Assert.Equal({7, 12}, {IDCluster, IDForn})
        Assert.Equal(P.CodTipoPrezzoPartenza.PrezzoVendCons, Partenza)
        Assert.Equal(P.CodTipoPrezzoDestinazione.PrezzoVendIvato5, Destinazione)
        Assert.Equal(P.CodTipoCalcolo.AggiungiPerc, Calcolo)
        Assert.Equal(2.5D, Valore)
        Assert.Equal(P.CodTipoArrotondamento.UnDecimale, Arrot)
        Assert.Equal({4, 1, 9}, IDArts)

        ' A file written without a supplier gives -1 back.
        FileName = Logica.GetPrzVendArtBakFullFileName(7, -1, Partenza, Destinazione, Calcolo, Valore, Arrot)
        ' The same dataset is written again under the new name.
        Bak.WriteXml(FileName, XmlWriteMode.WriteSchema)
        Logica.RestoreInfoGestPrzVendArt(Letto, FileName, IDCluster, IDForn, IDArts, Partenza, Destinazione, Calcolo, Valore, Arrot)
        Assert.Equal(-1, IDForn)
    End Sub

#End Region

#Region "Backup of the purchase-driven session"

    ''' <summary>Principale and AlternativePrices with their keys and the relation, as GetInfoGestPrzVendArt builds them.</summary>
    Private Shared Function InfoGest(Prezzo As Decimal, Alternativo As Decimal) As DataSet
        ' The backup and the session are built with the same shape, so their rows can be matched
        ' by primary key.
        Dim DS As New DataSet("InfoGestPrzVendArt")
        Dim Principale = DS.Tables.Add("Principale")
        Dim Alternative = DS.Tables.Add("AlternativePrices")
        For Each T In {Principale, Alternative}
            ' Only AlternativePrices has CodPrezzo, added as its first column.
            If T Is Alternative Then T.Columns.Add("CodPrezzo", GetType(Integer))
            For Each Col In {"IDArt", "CodTipo", "IDArtCodCassa"}
                T.Columns.Add(Col, GetType(Integer))
            Next
            For Each Col In {"PrezzoVend", "PercRicarico", "PercMargine", "PrezzoVendIvatoNew"}
                T.Columns.Add(Col, GetType(Decimal))
            Next
        Next
        Principale.PrimaryKey = {Principale.Columns("IDArt"), Principale.Columns("CodTipo"), Principale.Columns("IDArtCodCassa")}
        Alternative.PrimaryKey = {Alternative.Columns("CodPrezzo"), Alternative.Columns("IDArt"), Alternative.Columns("IDArtCodCassa")}
        ' The relation ties each main row to its alternative prices on IDArt, CodTipo and
        ' IDArtCodCassa.
        DS.Relations.Add("Info-AlternativePrices",
                         {Principale.Columns("IDArt"), Principale.Columns("CodTipo"), Principale.Columns("IDArtCodCassa")},
                         {Alternative.Columns("IDArt"), Alternative.Columns("CodTipo"), Alternative.Columns("IDArtCodCassa")})
        ' Main row with key 1, 1, 10; its new VAT-inclusive price is the net price times 1.22.
        Principale.Rows.Add(1, 1, 10, Prezzo, 25D, 20D, Prezzo * 1.22D)
        ' Alternative price 2 with the same key 1, 1, 10, so it is a child of the main row.
        Alternative.Rows.Add(2, 1, 1, 10, Alternativo, 30D, 23D, Alternativo * 1.22D)
        Return DS
    End Function

    <Fact>
    Public Sub RipristinoValoriModificatiDalBackupSulFileFisso()
        Dim Logica As New LogicaGestArt()
        ' Without arguments the name is fixed and carries no settings.
        Dim FileName As String = Logica.GetPrzVendArtBakFullFileName()
        Assert.Equal("GestPoliticaPrzVendBak.xml", IO.Path.GetFileName(FileName))

        Dim Bak As DataSet = InfoGest(2.5D, 3D)
        ' Key 2, 1, 20 is not in the session.
        Bak.Tables("Principale").Rows.Add(2, 1, 20, 9D, 9D, 9D, 9D)    ' no longer in the session: skipped
        Bak.WriteXml(FileName, XmlWriteMode.WriteSchema)

        Dim Sessione As DataSet = InfoGest(2D, 2.8D)
        ' GetPrzVendArtFromBackup reads the fixed file back; the restore copies the backup values
        ' into the session rows that have the same key.
        Logica.RestoreInfoGestPrzVendArt(Sessione, Logica.GetPrzVendArtFromBackup())

        Dim Principale = Sessione.Tables("Principale").Rows(0)
        Dim Alternativo = Sessione.Tables("AlternativePrices").Rows(0)
        Assert.Equal(2.5D, CDec(Principale("PrezzoVend")))
        ' 3.05 is 2.5 times 1.22, taken from the backup row.
        Assert.Equal(3.05D, CDec(Principale("PrezzoVendIvatoNew")))
        Assert.Equal(3D, CDec(Alternativo("PrezzoVend")))
        ' The extra backup row is not added, so the session still has a single main row.
        Assert.Equal(1, Sessione.Tables("Principale").Rows.Count)

        ' No backup (Nothing) leaves the session as it is.
        Logica.RestoreInfoGestPrzVendArt(Sessione, Nothing)
        ' Principale still points to the session row, which keeps 2.5.
        Assert.Equal(2.5D, CDec(Principale("PrezzoVend")))
    End Sub

#End Region

End Class
