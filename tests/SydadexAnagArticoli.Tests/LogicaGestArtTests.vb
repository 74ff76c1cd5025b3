Imports System.Collections.ObjectModel
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer
Imports Xunit
Imports PVC = Sydadex.Anag.Articoli.ArtPrezziVendCluster
Imports SPV = Sydadex.Anag.Articoli.ArtStoricoPrezziVend

''' <summary>LogicaGestArt's database jobs against the stand-in (cluster 1 is the local one, store 1).</summary>
Public Class LogicaGestArtTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' Connection parameters that every helper and test in the class uses, taken from the shared
    ''' class fixture.
    ''' </summary>
    Private ReadOnly P As MSSqlServer.DBParams

    ''' <summary>
    ''' xUnit builds a new instance for each test, so Prepara runs every time, but it seeds the
    ''' database only on its first call.
    ''' </summary>
    Public Sub New(Fixture As StandInFixture)
        P = Fixture.DBParams
        Prepara(P)
    End Sub

    ''' <summary>
    ''' Each helper opens its own business object, so a value read here is what the database holds
    ''' after the call under test.
    ''' </summary>
    Private Function Item(IDArt As Integer, IDCluster As Integer) As PVC.ArtPrezzoVendCluster
        Using Biz As New PVC(P) : Return Biz.GetItem(IDArt, IDCluster) : End Using
    End Function

    ''' <summary>
    ''' Returns the ID it was given, so it can wrap NuovoArticolo inline and create an article
    ''' already in the closed state.
    ''' </summary>
    Private Function Chiuso(IDArt As Integer) As Integer
        Using Biz As New Articoli(P) : Biz.SetArtStatus(IDArt, Articolo_CodStato.Chiuso) : End Using
        Return IDArt
    End Function

    Private Function Stato(IDArt As Integer) As Articolo_CodStato
        Using Biz As New Articoli(P) : Return Biz.GetItem(IDArt).CodStato : End Using
    End Function

    ''' <summary>The shelf-label reasons queued for the article: price down, price up.</summary>
    Private Function Etichetta(IDArt As Integer) As String
        ' The six padding zeros make the two characters from position 5 exist even for an empty or
        ' short column; e.g. an empty value becomes "000000" and gives "00", so "01" in the
        ' asserts is the price-up flag alone.
        Return Mid(CStr(Sql(P, "SELECT IFNULL(CodCausaleEtichetteStampare, '') FROM Articolo WHERE IDArt = " & IDArt)) & "000000", 5, 2)
    End Function

    ''' <summary>
    ''' The first price is the VAT-inclusive base price and the optional second is alternative price
    ''' 2; any further values are ignored, and an empty array fails on Prezzi(0).
    ''' </summary>
    Private Sub Pianifica(IDArt As Integer, IDCluster As Integer, Data As Date, Causale As SPV.Causale, ParamArray Prezzi() As Decimal)
        Using Biz As New SPV(P)
            Dim S As New SPV.ArtStoricoPrezzoVend
            S.SetDefault() : S.IDArt = IDArt : S.IDClusterPrezzi = IDCluster : S.Data = Data : S.CodCausale = Causale
            S.PrezzoVendIvato = Prezzi(0) : If Prezzi.Length > 1 Then S.PrezzoVendIvato2 = Prezzi(1)
            Biz.AddItem(S)
        End Using
    End Sub

    ''' <summary>
    ''' Table and filter are pasted straight into the SQL text, so the filter must be a valid
    ''' condition; the default "1 = 1" counts every row of the article.
    ''' </summary>
    Private Function Storico(Tabella As String, IDArt As Integer, Optional Filtro As String = "1 = 1") As Integer
        Return CInt(Sql(P, String.Format("SELECT COUNT(*) FROM {0} WHERE IDArt = {1} AND {2}", Tabella, IDArt, Filtro)))
    End Function

    <Fact>
    Public Sub PrezziFuturiDiOggiApplicatiAiCluster()
        ' A is closed and local (cluster 1), B is closed in cluster 2, C has no price row at all,
        ' and E has a price row in cluster 2.
        Dim A As Integer = Chiuso(NuovoArticolo(P, "LG01")), B As Integer = Chiuso(NuovoArticolo(P, "LG02")), C As Integer = NuovoArticolo(P, "LG14")
        Dim E As Integer = NuovoArticolo(P, "LG15")
        Prezzo(P, A, 1, 1D, 2D) : Prezzo(P, B, 2, 1D, 2D) : Prezzo(P, E, 2, 1D, 2D)
        Pianifica(A, 1, Today, SPV.Causale.FlussoDati, 3.05D)
        ' A second entry for A, dated yesterday at 9; the asserted 3.05 shows that today's entry
        ' is the one applied.
        Pianifica(A, 1, Today.AddDays(-1), SPV.Causale.FlussoDati, 9D)
        Pianifica(B, 2, Today, SPV.Causale.FlussoDati, 2.44D, 1.22D)
        Pianifica(C, 2, Today, SPV.Causale.FlussoDati, 2.44D)
        Pianifica(E, 2, Today, SPV.Causale.FlussoDati, 0D, 1.5D)

        ' Call New lets VB run the job on a fresh instance without a variable.
        Call New LogicaGestArt(P).CheckApplicazionePrezziVendFuturi(1)

        ' Local cluster, closed article, base price up: a label with the direction; the state stays closed.
        Assert.Equal({3.05D, 2.5D}, {Item(A, 1).PrezzoVendIvato, Item(A, 1).PrezzoVend})
        ' A's VAT-inclusive price rises from 2.44 (2 × 1.22) to 3.05, with net 2.5 = 3.05 / 1.22,
        ' so the label code is "01".
        Assert.Equal("01", Etichetta(A))
        Assert.Equal(Articolo_CodStato.Chiuso, Stato(A))
        ' Another cluster, only an alternative price changed: the article is opened.
        Assert.Equal({2.44D, 1.22D, 1D}, {Item(B, 2).PrezzoVendIvato, Item(B, 2).PrezzoVendIvato2, Item(B, 2).PrezzoVend2})
        ' B's base price 2.44 equals its old one (2 × 1.22); only price 2 moves from 0 to 1.22,
        ' and B's state still becomes open.
        Assert.Equal(Articolo_CodStato.Aperto, Stato(B))
        ' An article with no price row in the cluster yet gets one.
        Assert.Equal({2.44D, 2D}, {Item(C, 2).PrezzoVendIvato, Item(C, 2).PrezzoVend})
        ' A zero base price in the entry means "no price": the current one stays.
        Assert.Equal({2.44D, 2D, 1.5D}, {Item(E, 2).PrezzoVendIvato, Item(E, 2).PrezzoVend, Item(E, 2).PrezzoVendIvato2})
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub PrezziConsigliatiDelCeDi(UsaPrzVendCons As Boolean)
        ' The flag is appended to the codes ("LG03False", "LG03True"), so each theory run creates
        ' its own articles.
        Dim A As Integer = NuovoArticolo(P, "LG03" & UsaPrzVendCons), Z As Integer = NuovoArticolo(P, "LG04" & UsaPrzVendCons)
        ' A starts at purchase 2, net 2.5 and VAT-inclusive 3.05; Z has purchase 2 but net and
        ' VAT-inclusive price 0.
        Prezzo(P, A, 1, 2D, 2.5D, 3.05D) : Prezzo(P, Z, 2, 2D, 0D, 0D)
        Pianifica(A, 1, Today, SPV.Causale.PrezzoConsCeDi, 3.66D)
        Pianifica(Z, 2, Today, SPV.Causale.PrezzoConsCeDi, 2.44D)

        Call New LogicaGestArt(P).CheckApplicazionePrezziVendConsCeDi(1, UsaPrzVendCons)

        ' The recommended price is stored as 3.66 in both runs; the base price becomes 3.66 only
        ' when UsaPrzVendCons is True, otherwise it stays 3.05.
        Assert.Equal({3.66D, If(UsaPrzVendCons, 3.66D, 3.05D)}, {Item(A, 1).PrezzoVendConsigliato, Item(A, 1).PrezzoVendIvato})
        ' The recommended price also records the day it was applied.
        Assert.Equal(Today, Item(A, 1).PrezzoVendConsigliatoData)
        ' With no base price the recommended one is applied anyway.
        Assert.Equal({2.44D, 2D}, {Item(Z, 2).PrezzoVendIvato, Item(Z, 2).PrezzoVend})
    End Sub

    <Fact>
    Public Sub PrezziDelGruppoCopiatiEPropagati()
        ' A shared group number that puts Capo and Altro in the same group.
        Dim G As Integer = 72
        ' Altro starts closed, so the later save can show that it is reopened.
        Dim Capo As Integer = NuovoArticolo(P, "LG05", G), Altro As Integer = Chiuso(NuovoArticolo(P, "LG06", G))
        ' Capo has purchase 1 and net 2 (2.44 with VAT); Altro has purchase 1.6 and no sale price.
        Prezzo(P, Capo, 1, 1D, 2D) : Prezzo(P, Altro, 1, 1.6D, 0D)
        Dim Logica As New LogicaGestArt(P)

        ' In memory only: the group article's prices, margins on the article's own purchase price.
        Dim DS As New DataSet
        ' Both tables are loaded from the same query on Altro's rows; the copy works on this
        ' DataSet, and the assertion reads table 0.
        Using Biz As New PVC(P)
            DS.Tables.Add(Biz.ItemList(Nothing, "IDArt = " & Altro, Nothing))
            DS.Tables.Add(Biz.ItemList(Nothing, "IDArt = " & Altro, Nothing))
        End Using
        Logica.CopiaPrezziVenditaGruppoArticoli(Altro, Capo, DS)
        ' The key values follow the table's primary key order: cluster first, then article.
        Dim Riga As DataRow = DS.Tables(0).Rows.Find({1, Altro})
        ' Capo's net 2 over Altro's own purchase price 1.6 gives markup 0.4 / 1.6 = 25% and margin
        ' 0.4 / 2 = 20%; 2 × 1.22 = 2.44.
        Assert.Equal({2D, 2.44D, 25D, 20D}, {CDec(Riga("PrezzoVend")), CDec(Riga("PrezzoVendIvato")), CDec(Riga("PercRicarico")), CDec(Riga("PercMargine"))})
        ' The copy changed only the DataSet; the stored row still has net 0.
        Assert.Equal(0D, Item(Altro, 1).PrezzoVend)

        ' A saved price of the group article goes to the other articles of the group.
        Dim DT As DataTable = Logica.GetInfoGestPrzVendArt(1, New Collection(Of Integer) From {Capo}).Tables(0)
        ' Capo's price moves to net 2.5, which is 3.05 with VAT.
        DT.Rows(0)("PrezzoVend") = 2.5D : DT.Rows(0)("PrezzoVendIvato") = 3.05D
        Logica.SalvaPrezziVendArt(DT, 1, 1)
        ' After the save Altro holds 3.05 and purchase price 1, Capo's value rather than its own
        ' 1.6.
        Assert.Equal({3.05D, 1D}, {Item(Altro, 1).PrezzoVendIvato, Item(Altro, 1).PrezzoAcq})
        Assert.Equal(Articolo_CodStato.Aperto, Stato(Altro))
        ' Altro's VAT-inclusive price went from 0 to 3.05, so the price-up flag is set.
        Assert.Equal("01", Etichetta(Altro))
    End Sub

    <Fact>
    Public Sub SessioneDaUltimiDocumentiDiAcquisto()
        ' D1 starts closed, so the save must reopen it.
        Dim D1 As Integer = Chiuso(NuovoArticolo(P, "LG07")), D2 As Integer = NuovoArticolo(P, "LG08")
        ' D1 cluster 1: purchase 2, net 2.5, VAT-inclusive 3.05, price 2 at 2.44; D1 cluster 2:
        ' purchase 2 with no sale price; D2: purchase 1, net 1.5.
        Prezzo(P, D1, 1, 2D, 2.5D, 3.05D, 2.44D) : Prezzo(P, D1, 2, 2D, 0D, 0D) : Prezzo(P, D2, 1, 1D, 1.5D)
        ' Purchase document header for store 1 and supplier 1, dated on the day the session later
        ' reads.
        Sql(P, "INSERT INTO DocAcqTestata (IDPV, IDFornitore, Data) VALUES (1, 1, '2025-03-01 00:00:00.000')")
        ' Both lines go on the newest header: D1 is bought at 2.3 (its price was 2) and D2 at 1
        ' (unchanged).
        Sql(P, String.Format("INSERT INTO DocAcqRighe (IDDocAcqTestata, IDArt, CodArtForn, PrezzoAcq) SELECT MAX(IDDocAcqTestata), {0}, 'FD1', 2.3 FROM DocAcqTestata " &
                             "UNION ALL SELECT MAX(IDDocAcqTestata), {1}, 'FD2', 1 FROM DocAcqTestata", D1, D2))
        ' POS code for D1 selling six pieces at 18.3, with a value discount of 1.
        Sql(P, String.Format("INSERT INTO Articolo_CodiciCassa (IDArt, Codice, NumPezzi, Prezzo, ScontoVal) VALUES ({0}, 'LG07X6', 6, 18.3, 1)", D1))
        Dim IDCodice As Integer = CInt(Sql(P, "SELECT IDArtCodCassa FROM Articolo_CodiciCassa WHERE Codice = 'LG07X6'"))
        Dim Logica As New LogicaGestArt(P)

        ' With recalculation the markup (25%) stays; an unchanged purchase price drops the row.
        Dim DS As DataSet = Logica.GetInfoGestPrzVendArt(1, -1, #3/1/2025#, True, True, 1)
        ' Row key is article, row type (1 for the cluster price, 2 for a POS code) and POS code ID
        ' (-1 for none); D2 is missing because its purchase price did not change.
        Assert.Null(DS.Tables("Principale").Rows.Find({D2, 1, -1}))
        Dim Riga As DataRow = DS.Tables("Principale").Rows.Find({D1, 1, -1})
        ' (2.3 − 2) / 2 = 15%; keeping the 25% markup gives 2.3 × 1.25 = 2.875 net and 2.875 ×
        ' 1.22 = 3.5075 with VAT.
        Assert.Equal({2.3D, 15D, 2.875D, 3.5075D}, {CDec(Riga("NewPrezzoAcq")), CDec(Riga("PercDeltaPrezzoAcq")), CDec(Riga("PrezzoVend")), CDec(Riga("PrezzoVendIvatoNew"))})
        ' F1 is the code Prepara gives supplier 1, the supplier of the document.
        Assert.Equal("F1", Riga("CodForn").ToString())
        Dim Alt2 As DataRow = Riga.GetChildRows("Info-AlternativePrices").Single(Function(r) CInt(r("CodPrezzo")) = 2)
        ' 2.44 × 1.15 = 2.806, so alternative price 2 rises by the same 15%.
        Assert.Equal(2.806D, CDec(Alt2("PrezzoVendIvatoNew")))

        ' The six-pack POS code: its cost is six new unit costs, its markup (25%) stays.
        Dim Codice As DataRow = DS.Tables("Principale").Rows.Find({D1, 2, IDCodice})
        ' Cost 6 × 2.3 = 13.8; the old markup was 18.3 / 1.22 = 15 over 12 (6 × 2) = 25%, so 13.8
        ' × 1.25 × 1.22 = 21.045.
        Assert.Equal({13.8D, 21.045D}, {CDec(Codice("NewPrezzoAcq")), CDec(Codice("PrezzoVendIvatoNew"))})

        ' The save uses the same date as the session.
        Logica.SalvaPrezziVendArt(#3/1/2025#, DS, 1, 1)
        Using Codici As New ArtCodiciCassa(P)
            ' Saving the POS code also resets its value discount from 1 to 0.
            Assert.Equal({21.045D, 0D}, {Codici.GetItem(IDCodice).Prezzo, Codici.GetItem(IDCodice).ScontoVal})
        End Using
        Dim Salvato = Item(D1, 1)
        Assert.Equal({2.3D, 3.5075D, 2.806D, 0D}, {Salvato.PrezzoAcq, Salvato.PrezzoVendIvato, Salvato.PrezzoVendIvato2, Salvato.PrezzoVendIvato3})
        ' Cluster 2 had net 0 and receives the same 3.5075.
        Assert.Equal(3.5075D, Item(D1, 2).PrezzoVendIvato)      ' the other cluster had no price
        ' Exactly one sale-history row, with causale code 2, in cluster 1.
        Assert.Equal(1, Storico("Articolo_StoricoPrezziVend", D1, "CodCausale = 2 AND IDClusterPrezzi = 1"))
        ' The purchase history keeps the supplier and supplier code from the document line.
        Assert.Equal(1, Storico("Articolo_StoricoPrezziAcq", D1, "IDFornitore = 1 AND CodArtForn = 'FD1' AND PrezzoAcq = 2.3"))
        Assert.Equal("01", Etichetta(D1))
        Assert.Equal(Articolo_CodStato.Aperto, Stato(D1))
    End Sub

    <Fact>
    Public Sub SessioneDaListinoFornitoreSoloAcquistoEPropagazione()
        ' L1 has purchase 8 and net 12 (14.64 with VAT); L2 has purchase 4 and net 5 in both
        ' clusters.
        Dim L1 As Integer = NuovoArticolo(P, "LG09"), L2 As Integer = NuovoArticolo(P, "LG10")
        Prezzo(P, L1, 1, 8D, 12D) : Prezzo(P, L2, 1, 4D, 5D) : Prezzo(P, L2, 2, 4D, 5D)
        ' Links the article to supplier 1 under code "FL" plus its ID, with a type-1 list price in
        ' cluster 1 valid from a fixed start date.
        Dim Listino = Sub(IDArt As Integer, Prezzo As Decimal)
                          Sql(P, String.Format("INSERT INTO Fornitore_Articoli (IDFornitore, IDArt, CodArtForn) VALUES (1, {0}, 'FL{0}')", IDArt))
                          Sql(P, String.Format("INSERT INTO Fornitore_Articoli_PrezziListino (IDArtForn, IDClusterPrezzi, CodTipo, Prezzo, DataInizioValidita) " &
                                               "SELECT IDArtForn, 1, 1, {1}, '2025-01-01 00:00:00.000' FROM Fornitore_Articoli WHERE IDArt = {0}", IDArt, Prezzo))
                      End Sub
        Listino(L1, 10D)
        ' A group-0 article with its own prices, used to check that nothing is propagated to it.
        Dim G0 As Integer = NuovoArticolo(P, "LG16", 0)
        Prezzo(P, G0, 1, 3D, 4D)
        Dim Logica As New LogicaGestArt(P)

        ' Without recalculation the sale price stays and the markup follows the new purchase price.
        Dim DS As DataSet = Logica.GetInfoGestPrzVendArt(1, 1, #2/1/2025#, False, False, 2)
        Dim Riga As DataRow = DS.Tables("Principale").Rows.Find({L1, 1, -1})
        ' The sale price stays at 12, so the markup becomes (12 − 10) / 10 = 20% and the
        ' VAT-inclusive price stays 12 × 1.22 = 14.64.
        Assert.Equal({10D, 20D, 14.64D}, {CDec(Riga("NewPrezzoAcq")), CDec(Riga("PercRicarico")), CDec(Riga("PrezzoVendIvatoNew"))})
        ' With these arguments the DataSet holds no AlternativePrices table.
        Assert.Null(DS.Tables("AlternativePrices"))
        ' SalvaSoloPrezzoAcq stores only the purchase price: net 12 stays and no sale history is
        ' written.
        Logica.SalvaPrezziVendArt(#2/1/2025#, DS, 1, 1, SalvaSoloPrezzoAcq:=True)
        Assert.Equal({10D, 12D}, {Item(L1, 1).PrezzoAcq, Item(L1, 1).PrezzoVend})
        ' The list-price purchase is recorded with supplier -1, not with supplier 1 from the list.
        Assert.Equal(1, Storico("Articolo_StoricoPrezziAcq", L1, "IDFornitore = -1 AND PrezzoAcq = 10"))
        Assert.Equal(0, Storico("Articolo_StoricoPrezziVend", L1))
        ' No sale price is saved, so none goes to a group (here an article of group 0).
        Assert.Equal({3D, 4D}, {Item(G0, 1).PrezzoAcq, Item(G0, 1).PrezzoVend})

        ' L1 is now up to date; L2 is saved to every cluster.
        Listino(L2, 5D)
        ' L1's purchase price already equals its list price of 10, so it drops out and only L2
        ' remains.
        DS = Logica.GetInfoGestPrzVendArt(1, 1, #2/1/2025#, True, False, 2)
        Assert.Equal({L2}, DS.Tables("Principale").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("IDArt"))).Distinct().ToArray())
        ' The last field of this pipe-separated string becomes the purchase history's supplier
        ' code "FX".
        DS.Tables("Principale").Rows.Find({L2, 1, -1})("InfoPrezzoAcq") = "5|0|0|0|||0|0||FX"      ' no supplier
        ' With PropagaPrezziVenditaTraCluster the new sale price is also written to the article's
        ' other clusters.
        Logica.SalvaPrezziVendArt(#2/1/2025#, DS, 1, 1, PropagaPrezziVenditaTraCluster:=True)
        Assert.Equal(1, Storico("Articolo_StoricoPrezziAcq", L2, "IDFornitore = -1 AND CodArtForn = 'FX'"))
        ' Keeping the 25% markup: 5 × 1.25 = 6.25 net and 6.25 × 1.22 = 7.625 with VAT, copied to
        ' cluster 2.
        Assert.Equal({6.25D, 7.625D, 7.625D}, {Item(L2, 1).PrezzoVend, Item(L2, 1).PrezzoVendIvato, Item(L2, 2).PrezzoVendIvato})
    End Sub

    <Fact>
    Public Sub SessioneDiCalcoloSuArticoliScelti()
        ' B2 starts closed, so the save must reopen it.
        Dim B1 As Integer = NuovoArticolo(P, "LG11"), B2 As Integer = Chiuso(NuovoArticolo(P, "LG12"))
        ' B1 has net 2 (2.44 with VAT) and B2 has net 2.5 (3.05 with VAT).
        Prezzo(P, B1, 1, 1D, 2D, 2.44D) : Prezzo(P, B2, 1, 1D, 2.5D, 3.05D)
        Dim Logica As New LogicaGestArt(P)

        Dim DT As DataTable = Logica.GetInfoGestPrzVendArt(1, New Collection(Of Integer) From {B2, B1}).Tables("Articolo_PrezzoVendCluster")
        ' The IDs were asked for as B2, B1, but the rows come back in IDArt order.
        Assert.Equal({B1, B2}, DT.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("IDArt"))).ToArray())
        ' Adds 10% to the VAT-inclusive price and rounds to two decimals: 2.44 × 1.1 = 2.684 →
        ' 2.68 and 3.05 × 1.1 = 3.355 → 3.36.
        Logica.CalcolaPrezziVendita(DT, PVC.CodTipoPrezzoPartenza.PrezzoVendIvato, PVC.CodTipoPrezzoDestinazione.PrezzoVendIvato,
                                    PVC.CodTipoCalcolo.AggiungiPerc, 10D, PVC.CodTipoArrotondamento.DueDeimali)
        Logica.SalvaPrezziVendArt(DT, 1, 1)

        Assert.Equal({2.68D, 3.36D}, {Item(B1, 1).PrezzoVendIvato, Item(B2, 1).PrezzoVendIvato})
        ' Cluster 2 gets the same VAT-inclusive and net price as cluster 1.
        Assert.Equal({2.68D, Item(B1, 1).PrezzoVend}, {Item(B1, 2).PrezzoVendIvato, Item(B1, 2).PrezzoVend})    ' the other cluster had no row
        ' The manual recalculation writes one history row with causale code 1.
        Assert.Equal(1, Storico("Articolo_StoricoPrezziVend", B1, "CodCausale = 1"))
        Assert.Equal(Articolo_CodStato.Aperto, Stato(B2))
        Assert.Equal("01", Etichetta(B2))
    End Sub

    <Fact>
    Public Sub StoricoDaTabelleDeiPrezzi()
        Dim H As Integer = NuovoArticolo(P, "LG13")
        ' The same prices in both clusters, so only the edited cluster-1 row is a change.
        Prezzo(P, H, 1, 1D, 2D) : Prezzo(P, H, 2, 1D, 2D)
        Dim Nuovi As DataTable
        Using Biz As New PVC(P)
            Nuovi = Biz.ItemList(Nothing, "IDArt = " & H, Nothing)
        End Using
        ' The copy is taken before the edits, so it keeps the old values to compare against.
        Dim Vecchi As DataTable = Nuovi.Copy()
        ' Only the new table has the supplier-detail column the purchase history reads.
        Nuovi.Columns.Add("InfoPrezzoAcq", GetType(String))
        Dim Riga As DataRow = Nuovi.Rows.Find({1, H})
        ' The purchase details written to history are 1.3, 0.1, discount '5' and code FH; the
        ' row's 1.2 becomes the net purchase price.
        Riga("PrezzoVendIvato") = 2.5D : Riga("PrezzoAcq") = 1.2D : Riga("InfoPrezzoAcq") = "1.3|0.1|0|0|5||x|0||FH"

        ' The local Storico hides the helper function, so the counts below call Me.Storico.
        Dim Storico As DataTable, T = Tabelle(P)
        Using S As New SPV(P)
            Storico = S.ItemListSchema()
            ' The method fills the in-memory history table and also writes the rows to the
            ' database, as the count below confirms.
            Call New LogicaGestArt(P).UpdStoricoPrzVend(Nuovi, Vecchi, SPV.Causale.ModificaManualeArticolo, Storico, T.Causali, T.Cluster)
        End Using
        ' One changed cluster gives one row, and its causale text comes from the table passed in
        ' ("Manuale"), not from the database.
        Assert.Equal("Manuale", Storico.Rows.Cast(Of DataRow).Single()("DescrCausale").ToString())
        Assert.Equal(1, Me.Storico("Articolo_StoricoPrezziVend", H, "IDClusterPrezzi = 1 AND PrezzoVendIvato = 2.5"))

        Call New LogicaGestArt(P).UpdStoricoPrzAcq(Nuovi, Vecchi, ArticoloStoricoPrezziAcq.Causale.ModificaManualeArticolo, #4/1/2025#)
        Assert.Equal(1, Me.Storico("Articolo_StoricoPrezziAcq", H))
        ' Supplier -1 is stored, and the discount is compared as text ('5').
        Assert.Equal(1, Me.Storico("Articolo_StoricoPrezziAcq", H, "PrezzoAcq = 1.3 AND CostoAggVal = 0.1 AND ScontoPerc = '5' AND IDFornitore = -1 AND CodArtForn = 'FH' AND PrezzoAcqNetto = 1.2"))
    End Sub

    <Theory>
    <InlineData(False, False)>
    <InlineData(True, False)>
    <InlineData(False, True)>
    Public Sub UnisciArticoloSecondoIDueFlag(Acq As Boolean, Vend As Boolean)
        ' The flags are put into the codes, so each theory run creates its own pair of articles.
        Dim S As Integer = NuovoArticolo(P, String.Format("LGS{0}{1}", Acq, Vend)), D As Integer = NuovoArticolo(P, String.Format("LGD{0}{1}", Acq, Vend))
        ' S is priced in both clusters; D is priced only in cluster 1, at purchase 5 and net 6.
        Prezzo(P, S, 1, 1D, 2D) : Prezzo(P, S, 2, 1D, 3D) : Prezzo(P, D, 1, 5D, 6D)
        Sql(P, String.Format("INSERT INTO Articolo_CodiciCassa (IDArt, Codice) VALUES ({0}, 'U{0}')", S))
        Pianifica(S, 1, #1/1/2025#, SPV.Causale.ModificaManualeArticolo, 2.44D)

        Using Biz As New Articoli(P)
            Biz.UnisciArticolo(S, D, Acq, Vend)
            ' The merge deletes the source article.
            Assert.False(Biz.ItemExist(S))
        End Using
        ' The source's POS code moves to D whatever the flags are.
        Assert.Equal(D, CInt(Sql(P, String.Format("SELECT IDArt FROM Articolo_CodiciCassa WHERE Codice = 'U{0}'", S))))
        ' Purchase price 1 comes from S only with Acq, and sale price 2 only with Vend; otherwise
        ' D keeps 5 and 6.
        Assert.Equal({If(Acq, 1D, 5D), If(Vend, 2D, 6D)}, {Item(D, 1).PrezzoAcq, Item(D, 1).PrezzoVend})
        ' A cluster-2 row is created for D when either flag is set.
        Assert.Equal(If(Acq OrElse Vend, 1, 0), Storico("Articolo_PrezzoVendCluster", D, "IDClusterPrezzi = 2"))
        ' With Acq alone the new cluster-2 row has sale price 0.
        Assert.Equal(If(Vend, 3D, 0D), Item(D, 2).PrezzoVend)
        ' Sale history moves to D only with Vend.
        Assert.Equal(If(Vend, 1, 0), Storico("Articolo_StoricoPrezziVend", D))
        Assert.Equal(0, Storico("Articolo_PrezzoVendCluster", S))
    End Sub

End Class
