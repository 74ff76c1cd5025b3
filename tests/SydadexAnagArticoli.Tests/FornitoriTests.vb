Imports System.Data.SqlClient
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base.Enumerati
Imports Xunit

''' <summary>
''' Supplier articles (ArticoliForn), their orderability per store (ArticoliFornPV) and the supplier
''' price lists (ArtFornPrezziListino) against the stand-in. Each test uses its own supplier.
''' </summary>
Public Class FornitoriTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly _Fx As StandInFixture

    ''' <summary>
    ''' Shared across every test of the class through IClassFixture; it supplies the DBParams that
    ''' each helper and component is built with.
    ''' </summary>
    Public Sub New(ByVal Fx As StandInFixture)
        ' Seeds the rows all tests share at most once per database: xUnit builds a new instance of
        ' the class for every test, so the count on store 3 skips the inserts once an earlier test
        ' has made them.
        _Fx = Fx
        ' The wider system: store 3 in price cluster 7, store 4 in cluster 8, articles 10 and 11.
        If CInt(Sql(_Fx.DBParams, "SELECT COUNT(*) FROM PuntoVendita WHERE IDPV = 3")) = 0 Then
            ' Clusters go in before the stores, which refer to them through IDClusterPrezzi; the
            ' price tests rely on store 3 being in cluster 7 and store 4 in cluster 8.
            Sql(_Fx.DBParams, "INSERT INTO ClusterPrezzi (IDClusterPrezzi, Codice, Descrizione) VALUES (7, 'C7', 'Cluster 7'), (8, 'C8', 'Cluster 8')")
            Sql(_Fx.DBParams, "INSERT INTO PuntoVendita (IDPV, Codice, Descrizione, IDClusterPrezzi) VALUES (3, 'PV3', 'Negozio 3', 7), (4, 'PV4', 'Negozio 4', 8)")
            Sql(_Fx.DBParams, "INSERT INTO Articolo (IDArt, Codice, Descrizione) VALUES (10, 'A10', 'Articolo 10'), (11, 'A11', 'Articolo 11')")
        End If
    End Sub

#Region "Helpers"

    Private Sub AddFornitore(ByVal IDFornitore As Integer)
        ' Each test passes a supplier ID no other test uses, so its rows and lookups do not meet
        ' another test's data in the shared database; the code is F plus the ID, so 101 gives
        ' F101, which the CodForn assertions check.
        Sql(_Fx.DBParams, String.Format("INSERT INTO Fornitore (IDFornitore, Codice, Descrizione) VALUES ({0}, 'F{0}', 'Fornitore {0}')", IDFornitore))
    End Sub

    ''' <summary>
    ''' Builds an unsaved link from the SetDefault values plus supplier, article and supplier code;
    ''' callers set more fields before AddItem or hand it straight to CheckItem.
    ''' </summary>
    Private Function NewArtForn(ByVal IDFornitore As Integer, ByVal IDArt As Integer, ByVal Codice As String) As ArticoliForn.ArticoloForn
        Dim Item As New ArticoliForn.ArticoloForn
        Item.SetDefault()
        Item.IDFornitore = IDFornitore : Item.IDArt = IDArt : Item.CodArtForn = Codice
        Return Item
    End Function

    ''' <summary>
    ''' Saves a new link and returns the ID that AddItem writes back into the item; the component is
    ''' disposed before the caller goes on.
    ''' </summary>
    Private Function AddArtForn(ByVal IDFornitore As Integer, ByVal IDArt As Integer, ByVal Codice As String) As Long
        Using AF As New ArticoliForn(_Fx.DBParams)
            Dim Item As ArticoliForn.ArticoloForn = NewArtForn(IDFornitore, IDArt, Codice)
            AF.AddItem(Item)
            Return Item.ID
        End Using
    End Function

    ''' <summary>
    ''' Builds an unsaved price row; the tests pass 1900-01-01 as Al for a period with no end, which
    ''' CheckItem accepts for Listino but refuses for SellIn.
    ''' </summary>
    Private Function NewPrezzo(ByVal IDArtForn As Long, ByVal IDCluster As Integer, ByVal Tipo As ArtFornPrezzoListino_Tipo,
                               ByVal Prezzo As Decimal, ByVal Dal As Date, ByVal Al As Date) As ArtFornPrezziListino.ArtFornPrezzoListino
        Dim Item As New ArtFornPrezziListino.ArtFornPrezzoListino
        Item.SetDefault()
        Item.IDArtForn = IDArtForn : Item.IDClusterPrezzi = IDCluster : Item.Tipo = Tipo
        Item.Prezzo = Prezzo : Item.DataInizioValidita = Dal : Item.DataFineValidita = Al
        Return Item
    End Function

#End Region

#Region "ArticoliForn"

    <Fact>
    Public Sub ArticoliForn_AddGetUpdDel_AndLookups()
        AddFornitore(101) : AddFornitore(102)
        Using AF As New ArticoliForn(_Fx.DBParams)
            ' The code holds a single quote, so the read and the lookups below check that it is
            ' stored and matched as given.
            Dim Item As ArticoliForn.ArticoloForn = NewArtForn(101, 10, "X'10")
            Item.Descrizione = "Pasta" : Item.NumRigaListino = 5 : Item.PezziCartone = 6 : Item.PalletNumStrati = 4
            AF.AddItem(Item)
            ' AddItem fills ID and TimeStamp into the item that was passed in.
            Assert.True(Item.ID > 0)
            Assert.NotNull(Item.TimeStamp)

            Dim Got As ArticoliForn.ArticoloForn = AF.GetItem(Item.ID)
            Assert.Equal(Item.ID, Got.ID)
            Assert.Equal("X'10", Got.CodArtForn)
            Assert.Equal(5, Got.NumRigaListino)
            Assert.Equal(6, Got.PezziCartone)
            Assert.Equal(CShort(4), Got.PalletNumStrati)
            Assert.True(Got.Attivo)
            ' CodForn and DescrArt are never set on the item; GetItem fills them from the supplier
            ' and the article rows.
            Assert.Equal("F101", Got.CodForn)
            Assert.Equal("Articolo 10", Got.DescrArt)

            Assert.Equal(10, AF.GetItemIDArt(101, "X'10"))
            Assert.Equal(10, AF.GetItemIDArt(Item.ID))
            Assert.Equal(Item.ID, AF.GetItemID(101, "X'10"))
            Assert.Equal("X'10", AF.GetItemCode(Item.ID))
            ' Every lookup answers -1 when nothing matches: an empty code, an unknown code or an
            ' unknown IDArtForn.
            Assert.Equal(-1, AF.GetItemIDArt(101, ""))
            Assert.Equal(-1L, AF.GetItemID(101, "nessuno"))
            Assert.Equal(-1, AF.GetItemIDArt(999999L))

            ' A GetItem followed by UpdItem keeps the stored NumRigaListino.
            Got.Descrizione = "Pasta corta"
            ' Got came from GetItem, so it carries the stored NumRigaListino 5 and the current
            ' TimeStamp; the next read expects the new description and the row number unchanged.
            AF.UpdItem(Got)
            Dim Again As ArticoliForn.ArticoloForn = AF.GetItem(Item.ID)
            Assert.Equal("Pasta corta", Again.Descrizione)
            Assert.Equal(5, Again.NumRigaListino)
            ' The stored TimeStamp equals the one in Got, so UpdItem writes the new version back
            ' into the item it is given, and Got could be saved again without a version error.
            Assert.Equal(Got.TimeStamp, Again.TimeStamp)

            ' Works by supplier: every link of supplier 101 gets row number 0.
            AF.ResetNumeroRigaListino(101)
            Assert.Equal(0, AF.GetItem(Item.ID).NumRigaListino)
            ' FLEsportato is read with a raw query because the item has no field for it.
            AF.SetExportFlag(Item.ID)
            Assert.True(CBool(Sql(_Fx.DBParams, "SELECT FLEsportato FROM Fornitore_Articoli WHERE IDArtForn = " & Item.ID)))
            ' a changed code is to be exported again
            Again = AF.GetItem(Item.ID)
            ' Again was read after the flag was set, so its TimeStamp is current; saving it clears
            ' FLEsportato.
            AF.UpdItem(Again)
            Assert.False(CBool(Sql(_Fx.DBParams, "SELECT FLEsportato FROM Fornitore_Articoli WHERE IDArtForn = " & Item.ID)))

            AF.DelItem(Again)
            ' A missing row comes back not as Nothing but as an item whose ID is -1.
            Assert.Equal(-1L, AF.GetItem(Item.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub ArticoliForn_GetLastItemID_NewestLink_OrderableStoreFirst()
        ' Supplier 112 links the same article 12, so the lookup by article alone has a newer row
        ' from another supplier.
        AddFornitore(111) : AddFornitore(112)
        Dim Old As Long = AddArtForn(111, 12, "L1")
        Dim Newer As Long = AddArtForn(111, 12, "L2")
        Dim Other As Long = AddArtForn(112, 12, "M1")
        ' Inserted in the same millisecond: give them distinct insertion times.
        Sql(_Fx.DBParams, String.Format("UPDATE Fornitore_Articoli SET DataInserimento = '2024-01-01 10:00:00.000' WHERE IDArtForn = {0}", Old))
        ' Insertion times: Old on 1 Jan, Newer on 2 Jan, Other on 3 Jan.
        Sql(_Fx.DBParams, String.Format("UPDATE Fornitore_Articoli SET DataInserimento = '2024-01-02 10:00:00.000' WHERE IDArtForn = {0}", Newer))
        Sql(_Fx.DBParams, String.Format("UPDATE Fornitore_Articoli SET DataInserimento = '2024-01-03 10:00:00.000' WHERE IDArtForn = {0}", Other))
        Using AF As New ArticoliForn(_Fx.DBParams)
            ' By article alone the newest insertion wins across suppliers, hence Other; with store
            ' 3, supplier 111 and no orderability rows yet, Newer wins over Old; an unknown
            ' article gives -1.
            Assert.Equal(Other, AF.GetLastItemID(12))
            Assert.Equal(Newer, AF.GetLastItemID(3, 111, 12))
            Assert.Equal(-1L, AF.GetLastItemID(3, 111, 999))
            Assert.Equal(-1L, AF.GetLastItemID(999))
        End Using
        Using PV As New ArticoliFornPV(_Fx.DBParams)
            ' Old becomes orderable in store 3 only.
            PV.SetInfoOrdinabilità(Old, 3, True)
        End Using
        Using AF As New ArticoliForn(_Fx.DBParams)
            ' A link orderable in the store comes before a newer one: store 3 now gives Old, while
            ' store 4, where nothing is orderable, still gives Newer.
            Assert.Equal(Old, AF.GetLastItemID(3, 111, 12))
            Assert.Equal(Newer, AF.GetLastItemID(4, 111, 12))
        End Using
    End Sub

    <Fact>
    Public Sub ArticoliForn_CheckItem_Rules()
        AddFornitore(121)
        ' C2 is stored with a trailing blank; both codes belong to article 10.
        AddArtForn(121, 10, "C1") : AddArtForn(121, 10, "C2 ")
        Using AF As New ArticoliForn(_Fx.DBParams)
            ' This code is also used by article 10, yet the missing supplier is what gets
            ' reported, so the supplier check runs before the code checks.
            Dim Item As ArticoliForn.ArticoloForn = NewArtForn(-1, 11, "C1")
            Assert.Equal(ArticoliForn.CheckItemResult.FornitoreObbligatorio, AF.CheckItem(Item))
            Item = NewArtForn(121, 11, "")
            Assert.Equal(ArticoliForn.CheckItemResult.CodiceObbligatorio, AF.CheckItem(Item))
            ' Blanks on both sides are ignored in the comparison: " C1 " for article 11 collides
            ' with C1 of article 10.
            Item = NewArtForn(121, 11, " C1 ")
            Assert.Equal(ArticoliForn.CheckItemResult.CodiceAssociatoAltroArticolo, AF.CheckItem(Item))
            ' trailing blanks do not count, as in SQL Server
            Assert.Equal(ArticoliForn.CheckItemResult.CodiceAssociatoAltroArticolo, AF.CheckItem(NewArtForn(121, 11, "C2")))
            ' The same code on the article it already belongs to is no conflict.
            Item = NewArtForn(121, 10, "C1")
            Assert.Equal(ArticoliForn.CheckItemResult.OK, AF.CheckItem(Item))
        End Using
    End Sub

    <Fact>
    Public Sub ArticoliForn_DataRowRoundTrip()
        AddFornitore(131)
        ' Saved with blanks around the code; the round trip below expects R1 without them.
        Dim ID As Long = AddArtForn(131, 10, " R1 ")
        Using AF As New ArticoliForn(_Fx.DBParams)
            Dim Item As ArticoliForn.ArticoloForn = AF.GetItem(ID)
            ' The filter 1 = 0 matches no row, so the table has the columns and no data, and
            ' NewRow gives a row in the layout Item2DataRow fills.
            Dim DT As DataTable = AF.ItemList(Nothing, "1 = 0")
            Dim Row As DataRow = DT.NewRow()
            ArticoliForn.Item2DataRow(Item, Row)
            ' For a default link Item2DataRow writes CodStatoArt as 0.
            Assert.Equal("0", Row("CodStatoArt").ToString)
            ' With -1 as the second argument the ID comes from the row; with another value, such
            ' as 77 below, that value becomes the ID.
            Dim Back As ArticoliForn.ArticoloForn = ArticoliForn.DataRow2Item(Row, -1)
            Assert.Equal(ID, Back.ID)
            ' Item came from GetItem, which gives the code as R1, without the blanks it was saved
            ' with.
            Assert.Equal("R1", Back.CodArtForn)
            Assert.Equal("F131", Back.CodForn)
            Assert.Equal(Item.PezziCartone, Back.PezziCartone)
            Assert.Equal(77L, ArticoliForn.DataRow2Item(Row, 77).ID)
        End Using
    End Sub

    <Fact>
    Public Sub StaleTimeStamp_UpdAndDel_Raise()
        AddFornitore(141)
        Using AF As New ArticoliForn(_Fx.DBParams)
            Dim Item As ArticoliForn.ArticoloForn = NewArtForn(141, 10, "S1")
            AF.AddItem(Item)
            ' Stale keeps the TimeStamp read before the update that follows.
            Dim Stale As ArticoliForn.ArticoloForn = AF.GetItem(Item.ID)
            ' The update changes the stored TimeStamp and writes it back into Item, leaving Stale
            ' one version behind.
            AF.UpdItem(Item)
            ' Update and delete with the outdated TimeStamp both raise SqlException, and the row
            ' is still there afterwards.
            Assert.Throws(Of SqlException)(Sub() AF.UpdItem(Stale))
            Assert.Throws(Of SqlException)(Sub() AF.DelItem(Stale))
            Assert.Equal(Item.ID, AF.GetItem(Item.ID).ID)

            Using PV As New ArticoliFornPV(_Fx.DBParams)
                Dim Riga As New ArticoliFornPV.ArticoloFornPV
                ' A store 3 row for the link, with SetDefault values for the other fields.
                Riga.SetDefault() : Riga.IDArtForn = Item.ID : Riga.IDPV = 3
                PV.AddItem(Riga)
                Dim StaleRiga As ArticoliFornPV.ArticoloFornPV = Riga
                PV.UpdItem(Riga)
                ' After Riga has been saved, the test expects the save through StaleRiga to fail
                ' the same version check.
                Assert.Throws(Of SqlException)(Sub() PV.UpdItem(StaleRiga))
            End Using

            Using PL As New ArtFornPrezziListino(_Fx.DBParams)
                ' Listino in cluster 7 from 1 Jan 2024 with no end date.
                Dim Prezzo = NewPrezzo(Item.ID, 7, ArtFornPrezzoListino_Tipo.Listino, 3D, New Date(2024, 1, 1), New Date(1900, 1, 1))
                PL.AddItem(Prezzo)
                Dim StalePrezzo = Prezzo
                PL.UpdItem(Prezzo)
                Assert.Throws(Of SqlException)(Sub() PL.UpdItem(StalePrezzo))
                Assert.Throws(Of SqlException)(Sub() PL.DelItem(StalePrezzo))
                ' The current Prezzo still deletes, and GetItem then gives ID -1.
                PL.DelItem(Prezzo)
                Assert.Equal(-1L, PL.GetItem(Prezzo.ID).ID)
            End Using
        End Using
    End Sub

#End Region

#Region "ArticoliFornPV"

    <Fact>
    Public Sub ArticoliFornPV_AddGetUpd_Ordinabilita()
        AddFornitore(151)
        ' Warehouse 51 is read back as CodDepositoForn D51.
        Sql(_Fx.DBParams, "INSERT INTO Fornitore_Depositi (IDDepositoForn, Codice, Descrizione) VALUES (51, 'D51', 'Deposito 51')")
        Dim IDArtForn As Long = AddArtForn(151, 10, "P1")
        Dim IDArtForn2 As Long = AddArtForn(151, 11, "P2")
        Using PV As New ArticoliFornPV(_Fx.DBParams)
            Dim Item As New ArticoliFornPV.ArticoloFornPV
            Item.SetDefault()
            ' DataNPO keeps its SetDefault value, which is read back as 1900-01-01.
            Item.IDArtForn = IDArtForn : Item.IDPV = 3 : Item.Ordinabile = True : Item.IDDepositoForn = 51
            PV.AddItem(Item)
            Assert.True(Item.ID > 0)
            ' GetItemID finds the row by link and store; store 4 has no row yet and gives -1.
            Assert.Equal(Item.ID, PV.GetItemID(IDArtForn, 3))
            Assert.Equal(-1L, PV.GetItemID(IDArtForn, 4))

            Dim Got As ArticoliFornPV.ArticoloFornPV = PV.GetItem(IDArtForn, 3)
            Assert.Equal(Item.ID, Got.ID)
            Assert.True(Got.Ordinabile)
            Assert.Equal(New Date(1900, 1, 1), Got.DataNPO)
            ' The codes come from the joined rows: D51 from the warehouse, P1 from the link, PV3
            ' from the store, A10 from the article and F151 from the supplier.
            Assert.Equal("D51", Got.CodDepositoForn)
            Assert.Equal("P1", Got.CodArtForn)
            Assert.Equal("PV3", Got.CodPV)
            Assert.Equal("A10", Got.CodArt)
            Assert.Equal("F151", Got.CodForn)
            Assert.Equal(-1L, PV.GetItem(IDArtForn, 4).ID)

            ' IDDepositoForn -1 removes the warehouse, so the read gives an empty CodDepositoForn.
            Got.DataNPO = New Date(2024, 3, 1) : Got.IDDepositoForn = -1
            PV.UpdItem(Got)
            ' This GetItem takes the row ID; the two-argument form takes link and store.
            Got = PV.GetItem(Got.ID)
            Assert.Equal(New Date(2024, 3, 1), Got.DataNPO)
            Assert.Equal(String.Empty, Got.CodDepositoForn)

            ' SetInfoOrdinabilità updates the existing row and adds the missing one.
            PV.SetInfoOrdinabilità(IDArtForn, 3, False, New Date(2024, 5, 1))
            Got = PV.GetItem(IDArtForn, 3)
            Assert.False(Got.Ordinabile)
            Assert.Equal(New Date(2024, 5, 1), Got.DataNPO)
            ' The link P1 in store 3 becomes orderable again, while new rows are added for P2 in
            ' store 3 and for P1 in store 4.
            PV.SetInfoOrdinabilità(IDArtForn, 3, True)
            PV.SetInfoOrdinabilità(IDArtForn2, 3, True)
            PV.SetInfoOrdinabilità(IDArtForn, 4, True)
            Got = PV.GetItem(IDArtForn2, 3)
            Assert.True(Got.Ordinabile)
            ' A row created by SetInfoOrdinabilità has no warehouse (-1).
            Assert.Equal(-1, Got.IDDepositoForn)

            ' Only the rows of the supplier in that store.
            PV.ResetOrdinabilita(151, 3)
            Assert.False(PV.GetItem(IDArtForn, 3).Ordinabile)
            Assert.False(PV.GetItem(IDArtForn2, 3).Ordinabile)
            Assert.True(PV.GetItem(IDArtForn, 4).Ordinabile)
        End Using
    End Sub

#End Region

#Region "ArtFornPrezziListino"

    <Fact>
    Public Sub PrezziListino_AddGetItemsUpdDel()
        AddFornitore(161)
        Dim IDArtForn As Long = AddArtForn(161, 10, "Z1")
        Using PL As New ArtFornPrezziListino(_Fx.DBParams)
            ' The start carries a time of day, 15:30; the read below expects only the date to be
            ' kept.
            Dim Listino = NewPrezzo(IDArtForn, 7, ArtFornPrezzoListino_Tipo.Listino, 100D, New Date(2024, 1, 1, 15, 30, 0), New Date(1900, 1, 1))
            ' ScontoPerc is a text of discounts applied one after the other; CostoAggVal adds a
            ' fixed amount after them.
            Listino.ScontoPerc = "10+5" : Listino.CostoAggVal = 0.5D
            PL.AddItem(Listino)
            Dim SellIn = NewPrezzo(IDArtForn, 7, ArtFornPrezzoListino_Tipo.SellIn, 80D, New Date(2024, 1, 10), New Date(2024, 1, 20))
            PL.AddItem(SellIn)
            ' IDs grow in insertion order; the sorting checks below rest on the distinct start
            ' dates instead.
            Assert.True(Listino.ID > 0 AndAlso SellIn.ID > Listino.ID)

            ' The lookup matches link, cluster, type and both dates; the date without a time finds
            ' the row saved at 15:30 because the time was dropped, and cluster 8 gives -1.
            Assert.Equal(Listino.ID, PL.GetItemID(IDArtForn, 7, ArtFornPrezzoListino_Tipo.Listino, New Date(2024, 1, 1), New Date(1900, 1, 1)))
            Assert.Equal(-1L, PL.GetItemID(IDArtForn, 8, ArtFornPrezzoListino_Tipo.Listino, New Date(2024, 1, 1), New Date(1900, 1, 1)))

            Dim Got = PL.GetItem(Listino.ID)
            Assert.Equal(ArtFornPrezzoListino_Tipo.Listino, Got.Tipo)
            Assert.Equal(New Date(2024, 1, 1), Got.DataInizioValidita)
            Assert.Equal(100D, Got.Prezzo)
            Assert.Equal("10+5", Got.ScontoPerc)
            ' Net price: 100 less 10% is 90, less 5% is 85.5, plus the added cost 0.5 gives 86.
            Assert.Equal(86D, Got.PrezzoNetto)
            Assert.Equal("C7", Got.CodClusterPrezzi)
            Assert.Equal(10, Got.IDArt)
            Assert.Equal(161, Got.IDFornitore)
            Assert.Equal("Z1", Got.CodArtForn)
            Assert.Equal("Listino", Got.DescrTipo)

            ' GetItems takes a filter and a sort; descending by start puts SellIn (10 Jan) before
            ' Listino (1 Jan).
            Dim Items = PL.GetItems("IDArtForn = " & IDArtForn, "DataInizioValidita DESC")
            Assert.Equal({SellIn.ID, Listino.ID}, Items.Select(Function(x) x.ID).ToArray())
            ' The third argument caps the count: ascending with 1 keeps only Listino.
            Items = PL.GetItems("IDArtForn = " & IDArtForn, "DataInizioValidita", 1)
            Assert.Equal(Listino.ID, Items.Single().ID)

            Got.Prezzo = 90D : Got.ScontoPerc = ""
            PL.UpdItem(Got)
            ' With no discount the net price is 90 plus the added cost 0.5, so 90.5.
            Assert.Equal(90.5D, PL.GetItem(Listino.ID).PrezzoNetto)

            PL.DelItem(SellIn)
            Assert.Equal(-1L, PL.GetItem(SellIn.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub PrezziListino_GetValidItemID_SellInWithinItsPeriod()
        AddFornitore(171)
        Dim IDArtForn As Long = AddArtForn(171, 10, "V1")
        Using PL As New ArtFornPrezziListino(_Fx.DBParams)
            Dim Listino = NewPrezzo(IDArtForn, 7, ArtFornPrezzoListino_Tipo.Listino, 10D, New Date(2024, 1, 1), New Date(1900, 1, 1))
            PL.AddItem(Listino)
            Dim SellIn = NewPrezzo(IDArtForn, 7, ArtFornPrezzoListino_Tipo.SellIn, 8D, New Date(2024, 1, 10), New Date(2024, 1, 20))
            PL.AddItem(SellIn)

            ' 31 Dec 2023 lies before every start, so there is no price: -1.
            Assert.Equal(-1L, PL.GetValidItemID(IDArtForn, 7, New Date(2023, 12, 31)))
            Assert.Equal(Listino.ID, PL.GetValidItemID(IDArtForn, 7, New Date(2024, 1, 9)))
            ' Both ends of the SellIn period count: on 10 and 20 Jan the SellIn wins over the open
            ' Listino, on 9 and 21 Jan only the Listino applies.
            Assert.Equal(SellIn.ID, PL.GetValidItemID(IDArtForn, 7, New Date(2024, 1, 10)))
            Assert.Equal(SellIn.ID, PL.GetValidItemID(IDArtForn, 7, New Date(2024, 1, 20)))
            Assert.Equal(Listino.ID, PL.GetValidItemID(IDArtForn, 7, New Date(2024, 1, 21)))
            ' Cluster 8 has no price for this link.
            Assert.Equal(-1L, PL.GetValidItemID(IDArtForn, 8, New Date(2024, 1, 15)))
        End Using
    End Sub

    <Fact>
    Public Sub PrezziListino_CheckItem_Rules()
        Using PL As New ArtFornPrezziListino(_Fx.DBParams)
            ' Dates are taken from today because CheckItem limits how far back a start may lie.
            Dim Oggi As Date = Now.Date
            ' Cluster -1 means no cluster.
            Dim Item = NewPrezzo(1, -1, ArtFornPrezzoListino_Tipo.Listino, 1D, Oggi, New Date(1900, 1, 1))
            Assert.Equal(ArtFornPrezziListino.CheckItemResult.ClusterPVObbligatorio, PL.CheckItem(Item))
            ' A price of 0 counts as missing.
            Item = NewPrezzo(1, 7, ArtFornPrezzoListino_Tipo.Listino, 0D, Oggi, New Date(1900, 1, 1))
            Assert.Equal(ArtFornPrezziListino.CheckItemResult.PrezzoObbligatorio, PL.CheckItem(Item))
            ' Two years and one day back is refused, while exactly two years back, the last case,
            ' is OK.
            Item = NewPrezzo(1, 7, ArtFornPrezzoListino_Tipo.Listino, 1D, Oggi.AddYears(-2).AddDays(-1), New Date(1900, 1, 1))
            Assert.Equal(ArtFornPrezziListino.CheckItemResult.DataInizioValiditaErrata, PL.CheckItem(Item))
            ' A SellIn with the 1900-01-01 end is refused for its end although its start, three
            ' years back, would also fail, so the end check comes first.
            Item = NewPrezzo(1, 7, ArtFornPrezzoListino_Tipo.SellIn, 1D, Oggi.AddYears(-3), New Date(1900, 1, 1))
            Assert.Equal(ArtFornPrezziListino.CheckItemResult.DataFineValiditaObbligatoria, PL.CheckItem(Item))
            ' An end before the start is wrong; an end equal to the start, the next case, is a
            ' valid one-day period.
            Item = NewPrezzo(1, 7, ArtFornPrezzoListino_Tipo.SellIn, 1D, Oggi, Oggi.AddDays(-1))
            Assert.Equal(ArtFornPrezziListino.CheckItemResult.PeriodoValiditaSellInErrato, PL.CheckItem(Item))
            Item = NewPrezzo(1, 7, ArtFornPrezzoListino_Tipo.SellIn, 1D, Oggi, Oggi)
            Assert.Equal(ArtFornPrezziListino.CheckItemResult.OK, PL.CheckItem(Item))
            Item = NewPrezzo(1, 7, ArtFornPrezzoListino_Tipo.Listino, 1D, Oggi.AddYears(-2), New Date(1900, 1, 1))
            Assert.Equal(ArtFornPrezziListino.CheckItemResult.OK, PL.CheckItem(Item))
        End Using
    End Sub

    <Fact>
    Public Sub PrezziListino_GetValidSalesPriceList_ForPurchaseDocument()
        AddFornitore(181)
        Dim ArtForn10 As Long = AddArtForn(181, 10, "O10")
        Dim ArtForn11 As Long = AddArtForn(181, 11, "O11")
        Dim Atteso10, Atteso11 As Long
        Using PL As New ArtFornPrezziListino(_Fx.DBParams)
            ' Article 10 has an open Listino at 10 from 1 Jan and a SellIn at 8 from 10 to 20 Jan,
            ' both in cluster 7.
            Dim P = NewPrezzo(ArtForn10, 7, ArtFornPrezzoListino_Tipo.Listino, 10D, New Date(2024, 1, 1), New Date(1900, 1, 1))
            PL.AddItem(P)
            P = NewPrezzo(ArtForn10, 7, ArtFornPrezzoListino_Tipo.SellIn, 8D, New Date(2024, 1, 10), New Date(2024, 1, 20))
            PL.AddItem(P) : Atteso10 = P.ID
            ' Article 11 has a cluster 7 Listino at 20 from 1 Jan, a cluster 8 Listino at 25 and a
            ' later cluster 7 Listino at 22 from 1 Feb.
            P = NewPrezzo(ArtForn11, 7, ArtFornPrezzoListino_Tipo.Listino, 20D, New Date(2024, 1, 1), New Date(1900, 1, 1))
            PL.AddItem(P) : Atteso11 = P.ID
            P = NewPrezzo(ArtForn11, 8, ArtFornPrezzoListino_Tipo.Listino, 25D, New Date(2024, 1, 1), New Date(1900, 1, 1))
            PL.AddItem(P)
            P = NewPrezzo(ArtForn11, 7, ArtFornPrezzoListino_Tipo.Listino, 22D, New Date(2024, 2, 1), New Date(1900, 1, 1))
            PL.AddItem(P)
        End Using
        ' Document 9001 is for store 3, hence cluster 7, supplier 181, dated 20 Jan at 10:30.
        Sql(_Fx.DBParams, "INSERT INTO DocAcqTestata (IDDocAcqTestata, IDPV, IDFornitore, Data) VALUES (9001, 3, 181, '2024-01-20 10:30:00.000')")
        ' One row for each article; prices are looked up for each IDArt of the document.
        Sql(_Fx.DBParams, "INSERT INTO DocAcqRighe (IDDocAcqTestata, IDArt) VALUES (9001, 10)")
        Sql(_Fx.DBParams, "INSERT INTO DocAcqRighe (IDDocAcqTestata, IDArt) VALUES (9001, 11)")

        Using PL As New ArtFornPrezziListino(_Fx.DBParams)
            ' On 20 Jan article 10 gets the SellIn, as its last day counts despite the 10:30 time;
            ' article 11 gets the cluster 7 Listino of 1 Jan, since the 1 Feb one has not started
            ' and cluster 8 belongs to store 4.
            Dim DT As DataTable = PL.GetValidSalesPriceList(9001)
            Assert.Equal("Fornitore_Articoli_PrezziListino", DT.TableName)
            ' The rows come in article order, 10 then 11.
            Assert.Equal({Atteso10, Atteso11}, DT.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("IDArtFornPrezzoListino"))).ToArray())
            ' The SellIn net price is its price 8, with no discount or added cost.
            Assert.Equal(8D, CDec(DT.Rows(0)("PrezzoNetto")))
            ' An unknown document gives an empty table, not Nothing.
            Assert.Equal(0, PL.GetValidSalesPriceList(9999).Rows.Count)
        End Using
    End Sub

#End Region

End Class
