Imports System.Data.SqlClient
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base
Imports Sydadex.DB.SqlServer
Imports Xunit
Imports PVC = Sydadex.Anag.Articoli.ArtPrezziVendCluster

''' <summary>Data of the wider system the price tests need: VAT 22%, clusters 1 (store 1) and 2, supplier 1.</summary>
Friend Module DatiPrezzi

    ''' <summary>
    ''' The lock on the module type keeps test classes running in parallel from seeding twice, and
    ''' the count check turns every later call into a no-op.
    ''' </summary>
    Friend Sub Prepara(P As MSSqlServer.DBParams)
        SyncLock GetType(DatiPrezzi)
            If CInt(Sql(P, "SELECT COUNT(*) FROM ClusterPrezzi")) > 0 Then Return
            ' The only VAT rate: the 1.22 factor in every test and the single value read by
            ' NuovoArticolo.
            Sql(P, "INSERT INTO AliquotaIVA (Aliquota) VALUES (22)")
            ' The tests rely on these rows being clusters 1 and 2; the store row that follows
            ' points at cluster 1.
            Sql(P, "INSERT INTO ClusterPrezzi (Codice, Descrizione) VALUES ('C1', 'Sede'), ('C2', 'Filiali')")
            Sql(P, "INSERT INTO PuntoVendita (Codice, IDClusterPrezzi) VALUES ('PV1', 1)")
            Sql(P, "INSERT INTO Fornitore (Codice, Descrizione) VALUES ('F1', 'Fornitore Uno')")
        End SyncLock
    End Sub

    ''' <summary>
    ''' The default group -1 leaves the article outside any group; the VAT query expects exactly one
    ''' rate row.
    ''' </summary>
    Friend Function NuovoArticolo(P As MSSqlServer.DBParams, Codice As String, Optional IDGruppoArt As Integer = -1) As Integer
        Using Biz As New Articoli(P)
            Dim A As New Articoli.Articolo
            A.SetDefault()
            A.Codice = Codice : A.Descrizione = "Articolo " & Codice
            A.IDAliquotaIVA = CInt(Sql(P, "SELECT IDAliquotaIVA FROM AliquotaIVA"))
            A.IDGruppoArt = IDGruppoArt
            Biz.AddItem(A)
            ' The ID is read after AddItem, which sets it on the object.
            Return A.ID
        End Using
    End Function

    ''' <summary>Saves a cluster price through AddItem: purchase price, net and VAT-inclusive base price.</summary>
    Friend Function Prezzo(P As MSSqlServer.DBParams, IDArt As Integer, IDCluster As Integer, Acq As Decimal, Vend As Decimal,
                           Optional Ivato As Decimal = -1D, Optional Ivato2 As Decimal = 0D) As PVC.ArtPrezzoVendCluster
        Using Biz As New PVC(P)
            Dim Item As New PVC.ArtPrezzoVendCluster
            Item.SetDefault()
            Item.IDArt = IDArt : Item.IDClusterPrezzi = IDCluster
            Item.PrezzoAcq = Acq : Item.PrezzoVend = Vend
            ' -1 means the price is derived: net 2 gives 2.44; an explicit 0 keeps the
            ' VAT-inclusive price at 0.
            Item.PrezzoVendIvato = If(Ivato < 0, Vend * 1.22D, Ivato)
            ' Net price 2 is rounded to four decimals: 3.5 gives 2.8689 and 0 gives 0.
            Item.PrezzoVendIvato2 = Ivato2 : Item.PrezzoVend2 = Math.Round(Ivato2 / 1.22D, 4)
            Biz.AddItem(Item)
            ' The row is read back, so ID, timestamp, markup and margin are the stored values.
            Return Biz.GetItem(IDArt, IDCluster)
        End Using
    End Function

    ''' <summary>A causale table (Codice, Descrizione) and the clusters keyed by IDClusterPrezzi, as the grids pass them.</summary>
    Friend Function Tabelle(P As MSSqlServer.DBParams) As (Causali As DataTable, Cluster As DataTable)
        Dim Causali As New DataTable
        Causali.Columns.Add("Codice", GetType(Integer)) : Causali.Columns.Add("Descrizione", GetType(String))
        ' Texts differ from the database's own descriptions, so a test can tell which source
        ' filled a row.
        Causali.Rows.Add(1, "Manuale") : Causali.Rows.Add(2, "Documento") : Causali.Rows.Add(3, "Flusso")
        Using CP As New Sydadex.Anag.ClusterPrezzi(P)
            Return (Causali, CP.ItemList())
        End Using
    End Function

End Module

Public Class PrezziTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly P As MSSqlServer.DBParams

    Public Sub New(Fixture As StandInFixture)
        P = Fixture.DBParams
        Prepara(P)
    End Sub

    <Fact>
    Public Sub AddItemInserisceEPoiAggiornaLaStessaCoppia()
        Dim IDArt As Integer = NuovoArticolo(P, "PZ01")
        Using Biz As New PVC(P)
            ' A pair that has no row gives ID -1.
            Assert.Equal(-1L, Biz.GetItemID(IDArt, 1))
            Assert.Equal(-1L, Biz.GetItem(IDArt, 1).ID)
            ' The assortment code is 0 without a price row and 1 once the row exists.
            Assert.Equal(0S, Biz.GetCodStotoAssortimento(IDArt, 1))

            Dim Item As PVC.ArtPrezzoVendCluster = Prezzo(P, IDArt, 1, 2D, 2.5D)
            Assert.Equal(Item.ID, Biz.GetItemID(IDArt, 1))
            ' From 2 to 2.5: markup 0.5 / 2 = 25% and margin 0.5 / 2.5 = 20%.
            Assert.Equal({25D, 20D, 22D}, {Item.PercRicarico, Item.PercMargine, Item.AliquotaIVA})
            Assert.Equal(1S, Biz.GetCodStotoAssortimento(IDArt, 1))

            ' A second AddItem of the pair updates the same row and gives a new row version.
            Dim Prima As Byte() = CType(Item.TimeStamp, Byte())
            Item.PrezzoVendIvato = 3.5D
            Biz.AddItem(Item)
            ' The same ID after the second AddItem: the pair is updated, not inserted again.
            Assert.Equal(Biz.GetItemID(IDArt, 1), Item.ID)
            Assert.NotEqual(Prima, CType(Item.TimeStamp, Byte()))
            Assert.Equal(3.5D, Biz.GetItem(IDArt, 1).PrezzoVendIvato)

            ' GetItem of a missing row keeps ID -1 and the pair asked for: AddItem of it creates the row.
            Dim Nuovo As PVC.ArtPrezzoVendCluster = Biz.GetItem(IDArt, 2)
            ' A missing row comes back with ID -1 and the asked-for article and cluster already
            ' filled in.
            Assert.Equal({-1, IDArt, 2}, {CInt(Nuovo.ID), Nuovo.IDArt, Nuovo.IDClusterPrezzi})
            Nuovo.PrezzoVendIvato = 1.5D
            Biz.AddItem(Nuovo)
            Assert.Equal(1.5D, Biz.GetItem(IDArt, 2).PrezzoVendIvato)
        End Using
    End Sub

    <Fact>
    Public Sub UpdItemRifiutaUnaVersioneVecchia()
        Dim IDArt As Integer = NuovoArticolo(P, "PZ02")
        Dim Item As PVC.ArtPrezzoVendCluster = Prezzo(P, IDArt, 1, 1D, 2D)
        Dim Vecchio As PVC.ArtPrezzoVendCluster = Item
        Using Biz As New PVC(P)
            ' This update succeeds and gives the row a new version.
            Item.PrezzoVend = 2.1D
            Biz.UpdItem(Item)
            Assert.Equal(2.1D, Biz.GetItem(IDArt, 1).PrezzoVend)
            Vecchio.PrezzoVend = 9D
            ' The stale version is refused with an SqlException, and the stored value stays 2.1.
            Assert.Throws(Of SqlException)(Sub() Biz.UpdItem(Vecchio))
            Assert.Equal(2.1D, Biz.GetItem(IDArt, 1).PrezzoVend)
        End Using
    End Sub

    <Fact>
    Public Sub AddItemsSalvaLeRigheECopiaIPrezziSuUnAltroArticolo()
        Dim IDArt As Integer = NuovoArticolo(P, "PZ03")
        Dim IDCopia As Integer = NuovoArticolo(P, "PZ04")
        Prezzo(P, IDArt, 1, 1D, 2D) : Prezzo(P, IDArt, 2, 1D, 3D)
        Prezzo(P, IDCopia, 1, 0.5D, 1D)
        Using Biz As New PVC(P)
            Dim DT As DataTable = Biz.ItemList(Nothing, "IDArt = " & IDArt, Nothing)
            ' The key order is cluster first, then article, and Find takes its values in that
            ' order.
            Assert.Equal({"IDClusterPrezzi", "IDArt"}, DT.PrimaryKey.Select(Function(c) c.ColumnName).ToArray())
            Dim Riga As DataRow = DT.Rows.Find({2, IDArt})
            Riga("PrezzoVendIvato2") = 4.4D
            Biz.AddItems(DT)
            Assert.Equal(4.4D, Biz.GetItem(IDArt, 2).PrezzoVendIvato2)

            ' Copy: the sale prices go to IDCopia, its own purchase price stays; a new pair starts at 0.
            Biz.AddItems(DT, IDCopia)
            Dim C1 = Biz.GetItem(IDCopia, 1), C2 = Biz.GetItem(IDCopia, 2)
            Assert.Equal({2D, 0.5D}, {C1.PrezzoVend, C1.PrezzoAcq})
            ' The new cluster-2 pair gets the copied prices but purchase price 0.
            Assert.Equal({3D, 4.4D, 0D}, {C2.PrezzoVend, C2.PrezzoVendIvato2, C2.PrezzoAcq})
            ' The ID of the created row is written back into the source DataRow.
            Assert.Equal(C2.ID, CLng(Riga("IDArtPrezzoVendCluster")))
        End Using
    End Sub

    <Fact>
    Public Sub PrezziDelleOfferteArticoloGruppoEVariazioni()
        Dim IDGruppo As Integer = 73
        Dim A As Integer = NuovoArticolo(P, "PZ06"), G1 As Integer = NuovoArticolo(P, "PZ07", IDGruppo), G2 As Integer = NuovoArticolo(P, "PZ08", IDGruppo)
        For Each ID In {A, G1, G2}
            Prezzo(P, ID, 1, 1D, 2D) : Prezzo(P, ID, 2, 1D, 2D)
        Next
        Sql(P, "INSERT INTO OffertaTestata (IDClusterPrezzi) VALUES (1)")
        Dim IDOfferta As Long = CLng(Sql(P, "SELECT MAX(IDOffertaTestata) FROM OffertaTestata"))
        ' Two offer lines: entity type 2 names article A and type 3 names the group.
        Sql(P, String.Format("INSERT INTO OffertaDettaglio (IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag) VALUES ({0}, 2, {1}), ({0}, 3, {2})", IDOfferta, A, IDGruppo))
        Using Biz As New PVC(P)
            Dim Art As DataTable = Biz.ItemListOfferta(IDOfferta, Enumerati.OffertaDettaglio_CodTipoEntitaAnag.Articolo)
            Assert.Equal(A, CInt(Art.Rows.Cast(Of DataRow).Single()("IDArt")))
            ' The row carries the description of the offer's cluster.
            Assert.Equal("Sede", Art.Rows(0)("Descrizione").ToString())
            Dim Gruppo As DataTable = Biz.ItemListOfferta(IDOfferta, Enumerati.OffertaDettaglio_CodTipoEntitaAnag.GruppoArticolo)
            Assert.Equal({G1, G2}, Gruppo.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("IDArt"))).OrderBy(Function(i) i).ToArray())
            ' Group rows are keyed on two columns.
            Assert.Equal(2, Gruppo.PrimaryKey.Length)

            ' Only the cluster of the offer, only lines still to be sent.
            Dim Var As DataTable = Biz.ItemListVarOfferte()
            ' One row per article named by the offer, directly or through its group, all in
            ' cluster 1.
            Assert.Equal(3, Var.Select("IDArt IN (" & A & "," & G1 & "," & G2 & ")").Length)
            Assert.True(Var.Rows.Cast(Of DataRow).All(Function(r) CInt(r("IDClusterPrezzi")) = 1))
            Sql(P, "UPDATE OffertaDettaglio SET FLVariato = 0")
            ' Clearing FLVariato on all lines empties the list.
            Assert.Equal(0, Biz.ItemListVarOfferte().Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DatiSessioneRiprezzaturaConESenzaPrezziAlternativi()
        Dim IDArt As Integer = NuovoArticolo(P, "PZ09")
        ' Purchase 2, net 2.5, VAT-inclusive 3.05, price 2 at 3.5.
        Prezzo(P, IDArt, 1, 2D, 2.5D, 3.05D, 3.5D)
        ' A POS code for six pieces at 18.3.
        Sql(P, String.Format("INSERT INTO Articolo_CodiciCassa (IDArt, Codice, NumPezzi, Prezzo) VALUES ({0}, 'PZ09X6', 6, 18.3)", IDArt))
        Using Biz As New PVC(P)
            Dim DS As DataSet = Biz.GetInfoGestionePrzVendArtDoc(1, {IDArt.ToString()}, False)
            Dim Princ As DataTable = DS.Tables("Principale")
            ' Without alternative prices the DataSet holds only the main table.
            Assert.Equal(1, DS.Tables.Count)
            Dim Cluster As DataRow = Princ.Rows.Find({IDArt, 1, -1})
            Assert.Equal({2D, 3.05D, 25D}, {CDec(Cluster("PrezzoAcq")), CDec(Cluster("PrezzoVendIvato")), CDec(Cluster("PercRicarico"))})
            Dim Codice As DataRow = Princ.Select("CodTipo = 2").Single()
            ' The code's cost is 6 × 2 = 12 and its price is the code's own 18.3.
            Assert.Equal({6, 12D, 18.3D}, {CInt(Codice("NumPezzi")), CDec(Codice("PrezzoAcq")), CDec(Codice("PrezzoVendIvato"))})
            Cluster("PrezzoVendIvatoNew") = 3.25D
            ' The delta follows the new value at once: 3.25 − 3.05 = 0.2.
            Assert.Equal(0.2D, CDec(Cluster("ValDeltaPrezzoVend")))

            DS = Biz.GetInfoGestionePrzVendArtDoc(1, {IDArt.ToString()}, True)
            Dim Alt As DataRow() = DS.Tables("Principale").Rows.Find({IDArt, 1, -1}).GetChildRows("Info-AlternativePrices")
            ' With alternatives, the cluster row has four child rows, one per price code.
            Assert.Equal(4, Alt.Length)
            Assert.Equal(3.5D, CDec(Alt.Single(Function(r) CInt(r("CodPrezzo")) = 2)("PrezzoVendIvato")))

            ' An empty article list gives an empty main table.
            Assert.Equal(0, Biz.GetInfoGestionePrzVendArtDoc(1, {}, True).Tables("Principale").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub StoricoPrezziVenditaScriveAggiornaELegge()
        Dim IDArt As Integer = NuovoArticolo(P, "PZ10")
        Using Biz As New ArtStoricoPrezziVend(P)
            Dim S As New ArtStoricoPrezziVend.ArtStoricoPrezzoVend
            ' The date includes a time, and it is part of the row key used below.
            S.SetDefault() : S.IDClusterPrezzi = 2 : S.IDArt = IDArt : S.Data = #3/1/2025 10:30:00#
            S.CodCausale = ArtStoricoPrezziVend.Causale.FlussoDati : S.PrezzoVendIvato = 2.9D
            Biz.AddItem(S)
            ' AddItem fills in the row version, which UpdItem then needs.
            Assert.NotNull(S.TimeStamp)
            S.PrezzoVendIvato = 3.1D
            Biz.UpdItem(S)

            ' Key: cluster, article, date.
            Dim Riga As DataRow = Biz.ItemList(Nothing, "IDArt = " & IDArt, "Data").Rows.Find({2, IDArt, S.Data})
            Assert.Equal(3.1D, CDec(Riga("PrezzoVendIvato")))
            ' Read from the database, the descriptions are the stored ones: "Flusso dati" and
            ' cluster 2's "Filiali".
            Assert.Equal({"Flusso dati", "Filiali"}, {Riga("DescrCausale").ToString(), Riga("DescrClusterPrezzi").ToString()})

            Dim Nuova As DataRow = Biz.ItemListSchema().NewRow()
            Dim T = Tabelle(P)
            ArtStoricoPrezziVend.Item2DataRow(S, Nuova, T.Causali, T.Cluster)
            ' Item2DataRow takes its descriptions from the tables passed in, so the causale text
            ' is "Flusso".
            Assert.Equal({"Flusso", "Filiali"}, {Nuova("DescrCausale").ToString(), Nuova("DescrClusterPrezzi").ToString()})
            Assert.Equal(3.1D, CDec(Nuova("PrezzoVendIvato")))
        End Using
    End Sub

    <Fact>
    Public Sub StoricoPrezziAcquistoScriveAggiornaELegge()
        Dim IDArt As Integer = NuovoArticolo(P, "PZ11")
        Using Biz As New ArticoloStoricoPrezziAcq(P)
            Dim S As New ArticoloStoricoPrezziAcq.ArticoloStoricoPrezzoAcq
            S.SetDefault() : S.IDClusterPrezzi = 1 : S.IDArt = IDArt : S.Data = #3/1/2025#
            S.IDFornitore = 1 : S.CodArtForn = "F-11" : S.CodCausale = ArticoloStoricoPrezziAcq.Causale.DocumentoAcquisto
            ' Discount is kept as text, so a chain such as "10+5" survives unchanged.
            S.PrezzoAcq = 2D : S.ScontoPerc = "10+5" : S.PrezzoAcqNetto = 1.71D
            Biz.AddItem(S)
            S.ScontoMerce = "1/10" : S.PrezzoAcqNetto = 1.7D
            Biz.UpdItem(S)

            Dim Riga As DataRow = Biz.ItemList(Nothing, "IDArt = " & IDArt, Nothing).Rows.Find({1, IDArt, S.Data})
            Assert.Equal({"10+5", "1/10", "F-11", "Fornitore Uno", "Documento di acquisto"},
                         {"ScontoPerc", "ScontoMerce", "CodArtForn", "DescrForn", "DescrCausale"}.Select(Function(c) Riga(c).ToString()).ToArray())
            ' The update overwrote the net price 1.71 with 1.7.
            Assert.Equal(1.7D, CDec(Riga("PrezzoAcqNetto")))
            ' The store's last purchase price on a date comes from this history (store 1 is in cluster 1).
            Using PV As New PVC(P)
                ' Store 1 maps to cluster 1: on the later date the last purchase is 2, and before
                ' the entry's date there is none, so 0.
                Assert.Equal({2D, 0D}, {PV.GetUltimoPrezzoAcq(1, IDArt, #3/31/2025#), PV.GetUltimoPrezzoAcq(1, IDArt, #2/28/2025#)})
            End Using

            Dim Nuova As DataRow = Biz.ItemListSchema().NewRow()
            Dim T = Tabelle(P)
            ArticoloStoricoPrezziAcq.Item2DataRow(S, Nuova, T.Causali, T.Cluster)
            ' Descriptions again come from the passed tables: "Documento", and "Sede" for cluster
            ' 1.
            Assert.Equal({"Documento", "Sede", "10+5"}, {Nuova("DescrCausale").ToString(), Nuova("DescrClusterPrezzi").ToString(), Nuova("ScontoPerc").ToString()})
        End Using
    End Sub

End Class
