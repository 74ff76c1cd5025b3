Imports System.Data.SqlClient
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer
Imports Xunit
Imports APV = Sydadex.Anag.Articoli.ArticoliPuntoVendita
Imports MOV = Sydadex.Anag.Articoli.ArtPuntoVenditaMovimenti
Imports DS = Sydadex.Anag.Articoli.ArtDateScadenza
Imports SL = Sydadex.Anag.Articoli.ArtStoricoLotti

''' <summary>
''' Per-store data against the stand-in: store settings, counters, movements and stock, expiry dates, lots,
''' label queue. Stores, articles, documents, offers and counters come from other systems: plain SQL here.
''' </summary>
Public Class PuntoVenditaTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' Fixture shared by every test of this class, so all tests write into one database and must
    ''' not depend on the rows of other tests.
    ''' </summary>
    Private ReadOnly F As StandInFixture
    ''' <summary>
    ''' Shared counter behind Codice; being Shared, it keeps counting across the new class instance
    ''' xUnit creates for each test.
    ''' </summary>
    Private Shared Progressivo As Integer = 0

    Public Sub New(Fixture As StandInFixture)
        F = Fixture
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Gives a code unique within the run, e.g. "PV" then "PV1", "PV2"; Interlocked keeps two
    ''' concurrent callers from getting the same number.
    ''' </summary>
    Private Shared Function Codice(Prefisso As String) As String
        Return Prefisso & Threading.Interlocked.Increment(Progressivo).ToString()
    End Function

    ''' <summary>
    ''' Inserts a store named "Negozio" and returns its key, read back as the highest IDPV.
    ''' IDCluster -1 leaves it outside any real price cluster; Deposito 1 makes it a depot, whose
    ''' stock the tests read apart from the store's.
    ''' </summary>
    Private Function NuovoPV(Optional IDCluster As Integer = -1, Optional Deposito As Integer = 0) As Integer
        Return CInt(Sql(F.DBParams, String.Format("INSERT INTO PuntoVendita (Codice, Descrizione, IDClusterPrezzi, FLDeposito) VALUES ('{0}', 'Negozio', {1}, {2})",
                                      Codice("PV"), IDCluster, Deposito) & "; SELECT MAX(IDPV) FROM PuntoVendita"))
    End Function

    ''' <summary>
    ''' Reads back the generated store code so tests can compare it with codes the classes join in.
    ''' </summary>
    Private Function CodPV(IDPV As Integer) As String
        Return CStr(Sql(F.DBParams, "SELECT Codice FROM PuntoVendita WHERE IDPV = " & IDPV))
    End Function

    ''' <summary>
    ''' Colonne and Valori are spliced in right after Descrizione and its value, so each must start
    ''' with ", ", e.g. ", NumEtichetteOfferta" and ", 3"; empty strings insert only code and
    ''' description.
    ''' </summary>
    Private Function NuovoArt(Optional Colonne As String = "", Optional Valori As String = "") As Integer
        Return CInt(Sql(F.DBParams, String.Format("INSERT INTO Articolo (Codice, Descrizione{1}) VALUES ('{0}', 'Articolo {0}'{2})",
                                      Codice("ART"), Colonne, Valori) & "; SELECT MAX(IDArt) FROM Articolo"))
    End Function

#End Region

#Region "Store settings"

    <Fact>
    Public Sub ArticoloPV_AddGetUpdDelListAddItems()
        ' A fresh store and article per test keep the lookups by IDArt and IDPV free of rows
        ' written by other tests.
        Dim IDPV = NuovoPV(), IDArt = NuovoArt()
        Using A As New APV(F.DBParams)
            Dim It As APV.ArticoloPuntoVendita
            ' SetDefault comes first so the fields not set below hold their defaults before
            ' AddItem writes them.
            It.SetDefault()
            It.IDArt = IDArt : It.IDPV = IDPV : It.ScortaMin = 2.5D : It.DataInventario = #3/1/2024#
            It.PickingLato = APV.PickingLato.Destra : It.PickingVPos = 5
            A.AddItem(It)
            ' AddItem fills It.ID, which must match the key found by the article and store pair.
            Assert.Equal(It.ID, A.GetItemID(IDArt, IDPV))

            Dim Letto = A.GetItem(IDArt, IDPV)
            Assert.Equal(2.5D, Letto.ScortaMin)
            Assert.Equal(#3/1/2024#, Letto.DataInventario)
            Assert.Equal(APV.PickingLato.Destra, Letto.PickingLato)

            Letto.ScortaMax = 20D
            A.UpdItem(Letto)
            ' The update is checked by reading back by ID rather than by the article and store
            ' pair.
            Assert.Equal(20D, A.GetItem(Letto.ID).ScortaMax)
            ' the row version read before the update is stale now
            Assert.Throws(Of SqlException)(Sub() A.UpdItem(It))
            Assert.Throws(Of SqlException)(Sub() A.DelItem(It))

            ' The filter is a raw SQL condition; restricting to the new store gives exactly one
            ' row.
            Dim Lista = A.ItemList(Nothing, "IDPV = " & IDPV)
            Assert.Equal(1, Lista.Rows.Count)
            ' The list's key column must be IDArtPV, which the later AddItems writes back into.
            Assert.Equal("IDArtPV", Lista.PrimaryKey(0).ColumnName)
            ' CodPV is not stored on the row but joined from the store, so it must equal the
            ' generated code.
            Assert.Equal(CodPV(IDPV), CStr(Lista.Rows(0)("CodPV")))

            A.DelItem(Letto)
            ' After deletion the pair lookup gives -1, the value used throughout for no row.
            Assert.Equal(-1L, A.GetItemID(IDArt, IDPV))

            ' AddItems writes each new key into its row; an empty picking side is stored as None
            Dim R = Lista.Rows(0)
            R("PickingLato") = DBNull.Value
            A.AddItems(Lista)
            ' The row, reused from the list after its item was deleted, now carries the key of the
            ' row AddItems inserted.
            Assert.Equal(A.GetItemID(IDArt, IDPV), CLng(R("IDArtPV")))
            Assert.Equal(APV.PickingLato.None, A.GetItem(IDArt, IDPV).PickingLato)
        End Using
    End Sub

    <Fact>
    Public Sub ArticoloPV_UltimoPrezzoAcqDelClusterDelNegozio()
        ' A cluster is needed because purchase prices are kept per cluster, not per store.
        Dim IDCluster = CInt(Sql(F.DBParams, "INSERT INTO ClusterPrezzi (Codice) VALUES ('CLA'); SELECT MAX(IDClusterPrezzi) FROM ClusterPrezzi"))
        Dim IDPV = NuovoPV(IDCluster), IDArt = NuovoArt()
        ' Four prices: three for the store's cluster on 10 January, 10 February at 09:30 and 10
        ' March, plus one of 9 for another cluster on 15 February.
        For Each Riga In {IDCluster & ", '2024-01-10 00:00:00.000', 1.11111", IDCluster & ", '2024-02-10 09:30:00.000', 2.22255",
                          IDCluster & ", '2024-03-10 00:00:00.000', 3.5", IDCluster + 100 & ", '2024-02-15 00:00:00.000', 9"}
            Sql(F.DBParams, String.Format("INSERT INTO Articolo_StoricoPrezziAcq (IDArt, CodCausale, IDClusterPrezzi, Data, PrezzoAcq) VALUES ({0}, 1, {1})", IDArt, Riga))
        Next
        Using A As New APV(F.DBParams)
            ' 9 January is before every price of the cluster, so the result is 0.
            Assert.Equal(0D, A.GetUltimoPrezzoAcq(IDPV, IDArt, #1/9/2024#))
            ' On 10 January the first price 1.11111 applies, giving 1.111.
            Assert.Equal(1.111D, A.GetUltimoPrezzoAcq(IDPV, IDArt, #1/10/2024#))
            ' the whole day counts; rounded to 3 decimals away from zero; another cluster's price is not the store's
            Assert.Equal(2.223D, A.GetUltimoPrezzoAcq(IDPV, IDArt, #2/10/2024#))
            ' On 9 March the 10 March price is not reached yet and the other cluster's 9 from 15
            ' February is ignored, so 2.22255 rounds to 2.223.
            Assert.Equal(2.223D, A.GetUltimoPrezzoAcq(IDPV, IDArt, #3/9/2024#))
        End Using
    End Sub

    <Fact>
    Public Sub Contatori_GetItem()
        Dim IDPV = NuovoPV(), IDArt = NuovoArt()
        ' Counters are written directly with a row already summed, since the class under test only
        ' reads them.
        Sql(F.DBParams, String.Format("INSERT INTO Articolo_PuntoVendita_Contatori (IDPV, IDArt, QtaGiacenzaIniziale, QtaAcquistato, ValAcquistato, " &
                          "QtaVenduto, QtaMisuraGiacenza) VALUES ({0}, {1}, 5, 12, 30.25, 7, 3.25)", IDPV, IDArt))
        Using C As New ArticoliPuntoVenditaContatori(F.DBParams)
            Dim It = C.GetItem(IDPV, IDArt)
            Assert.True(It.ID > 0)
            Assert.Equal(5, It.QtaGiacenzaIniziale)
            Assert.Equal(12, It.QtaAcquistato)
            Assert.Equal(7, It.QtaVenduto)
            Assert.Equal(3.25D, It.QtaMisuraGiacenza)
            ' The row version is read with the counters.
            Assert.NotNull(It.TimeStamp)
            ' An article without counters for the store gives ID -1 instead of throwing.
            Assert.Equal(-1L, C.GetItem(IDPV, IDArt + 1000).ID)
        End Using
    End Sub

#End Region

#Region "Stock movements"

    ''' <summary>
    ''' Builds a movement whose measured quantity is half the quantity, so each test value has a
    ''' known measured twin, e.g. 10 gives 5.
    ''' </summary>
    Private Shared Function Movimento(IDPV As Integer, IDArt As Integer, Tipo As Short, Data As DateTime, Qta As Decimal) As MOV.ArtPuntoVenditaMovimento
        Dim M As MOV.ArtPuntoVenditaMovimento
        M.SetDefault()
        M.IDPV = IDPV : M.IDArt = IDArt : M.CodTipo = CType(Tipo, ArtPuntoVenditaMovimento_Tipo) : M.Data = Data
        M.Quantita = Qta : M.QtaMisura = Qta / 2D
        Return M
    End Function

    <Fact>
    Public Sub Movimenti_CarichiVenditeEGiacenza()
        Dim IDPV = NuovoPV(), IDDep = NuovoPV(Deposito:=1), IDArt = NuovoArt()
        Using M As New MOV(F.DBParams)
            Dim Carico = Movimento(IDPV, IDArt, 2, #3/1/2024 8:00:00 AM#, 10D)
            M.AddItem(Carico)
            Assert.NotNull(Carico.TimeStamp)
            ' Each movement is at a different hour so the list ordered by Data has a fixed order.
            M.AddItem(Movimento(IDPV, IDArt, 1, #3/2/2024 5:00:00 PM#, 3D))      ' sale
            M.AddItem(Movimento(IDPV, IDArt, 6, #3/3/2024 9:00:00 AM#, -2D))     ' adjustment down
            M.AddItem(Movimento(IDPV, IDArt, 4, #3/3/2024 10:00:00 AM#, 1.5D))   ' adjustment up
            ' Type 3 with 50 would dominate every total if it counted, so any total without it
            ' shows it is left out.
            M.AddItem(Movimento(IDPV, IDArt, 3, #3/3/2024 11:00:00 AM#, 50D))    ' a type that moves no stock
            ' The depot's load must not reach the store's stock; it shows up only in the depot
            ' totals.
            M.AddItem(Movimento(IDDep, IDArt, 2, #3/1/2024#, 40D))               ' a depot

            ' Before the first load the stock is 0.
            Assert.Equal(0, M.ComputeQtaGiacenzaArt(IDArt, IDPV, #2/29/2024#))
            ' A plain date covers the whole day, so the 8:00 load on 1 March counts: 10.
            Assert.Equal(10, M.ComputeQtaGiacenzaArt(IDArt, IDPV, #3/1/2024#))
            ' Load 10 minus the sale of 3 on 2 March gives 7.
            Assert.Equal(7, M.ComputeQtaGiacenzaArt(IDArt, IDPV, #3/2/2024#))
            ' Measured: 5 minus 1.5 for the sale, plus -1 and 0.75 for the signed adjustments,
            ' gives 3.25, while type 3's 25 is left out.
            Assert.Equal(3.25D, M.ComputeQtaMisuraGiacenzaArt(IDArt, IDPV, #3/3/2024#))

            ' Vecchio keeps the pre-update values, including the row version, to prove a stale
            ' update is refused.
            Dim Vecchio = Carico
            Carico.Quantita = 20D : Carico.QtaMisura = 10D
            M.UpdItem(Carico)
            ' With the load raised to 20, 20 minus 3 gives 17 on 2 March.
            Assert.Equal(17, M.ComputeQtaGiacenzaArt(IDArt, IDPV, #3/2/2024#))
            Assert.Throws(Of SqlException)(Sub() M.UpdItem(Vecchio))

            ' Ordered by Data, the five store rows come back in the order they were added; the
            ' depot row is filtered out.
            Dim Lista = M.ItemList(Nothing, "IDPV = " & IDPV & " AND IDArt = " & IDArt, "Data")
            Assert.Equal(5, Lista.Rows.Count)
            ' The list key spans four columns.
            Assert.Equal(4, Lista.PrimaryKey.Length)
            ' The load shows as inbound with its updated quantity.
            Assert.Equal(20D, CDec(Lista.Rows(0)("QtaEntrata")))
            Assert.Equal(3D, CDec(Lista.Rows(1)("QtaUscita")))
            ' The downward adjustment lands on the outbound side with its sign kept.
            Assert.Equal(-2D, CDec(Lista.Rows(2)("QtaUscita")))
            Assert.Equal(1.5D, CDec(Lista.Rows(3)("QtaEntrata")))
            ' The type that moves no stock puts nothing on either side.
            Assert.Equal(0D, CDec(Lista.Rows(4)("QtaEntrata")) + CDec(Lista.Rows(4)("QtaUscita")))
        End Using
        ' the store's settings show today's stock from the same calculation
        Using A As New APV(F.DBParams)
            Dim It As APV.ArticoloPuntoVendita
            It.SetDefault() : It.IDArt = IDArt : It.IDPV = IDPV
            A.AddItem(It)
            Dim Letto = A.GetItem(It.ID)
            ' Today's stock: 20 - 3 - 2 + 1.5 = 16.5; measured: 10 - 1.5 - 1 + 0.75 = 8.25.
            Assert.Equal(16.5D, Letto.QtaGiacenza)
            Assert.Equal(8.25D, Letto.QtaMisuraGiacenza)
            ' Depot totals come from the depot's 40 load alone, measured 20.
            Assert.Equal(40, Letto.QtaGiacenzaDepositi)
            Assert.Equal(20D, Letto.QtaMisuraGiacenzaDepositi)
        End Using
    End Sub

#End Region

#Region "Expiry dates"

    ''' <summary>
    ''' DataIns is today, and Data is the expiry date under test.
    ''' </summary>
    Private Shared Function Scadenza(IDPV As Integer, IDArt As Integer, Data As Date) As DS.ArtDataScadenza
        Dim D As DS.ArtDataScadenza
        D.SetDefault()
        D.IDPV = IDPV : D.IDArt = IDArt : D.Data = Data : D.DataIns = Today
        Return D
    End Function

    <Fact>
    Public Sub DateScadenza_AddGetUpdDelEFlag()
        ' Thirty days ahead keeps the date in the future.
        Dim IDPV = NuovoPV(), IDArt = NuovoArt(), Giorno = Today.AddDays(30)
        ' Reads the export flag straight from the table, since the item may not expose it.
        Dim Esportato = Function(ID As Long) CBool(Sql(F.DBParams, "SELECT FLEsportato FROM Articolo_DateScadenza WHERE IDArtDataScadenza = " & ID))
        Using D As New DS(F.DBParams)
            Dim It = Scadenza(IDPV, IDArt, Giorno)
            D.AddItem(It)
            ' A time of 14:00 on the same day still finds the row, so the lookup compares days
            ' only; the next day gives -1.
            Assert.Equal(It.ID, D.GetItemID(IDPV, IDArt, Giorno.AddHours(14)))
            Assert.Equal(-1L, D.GetItemID(IDPV, IDArt, Giorno.AddDays(1)))

            Dim Letto = D.GetItem(It.ID)
            Assert.Equal(Giorno, Letto.Data)
            ' DescrPV is the store's description joined in, "Negozio" from NuovoPV.
            Assert.Equal("Negozio", Letto.DescrPV)

            ' The export flag is set here to show that the next writes clear it.
            D.SetExportFlag(It.ID)
            Assert.True(Esportato(It.ID))
            D.SetEsauritoFlag(It.ID, #6/1/2024 2:30:15 PM#)
            Letto = D.GetItem(It.ID)
            Assert.True(Letto.Esaurito)
            Assert.Equal(#6/1/2024 2:30:15 PM#, Letto.DataEsaurito)
            ' Marking the row sold out clears the export flag again.
            Assert.False(Esportato(It.ID))

            ' the row changed since It was written
            Assert.Throws(Of SqlException)(Sub() D.UpdItem(It))
            ' The flag is set once more so that the update below can be seen to clear it.
            D.SetExportFlag(It.ID)
            Letto = D.GetItem(It.ID)
            Letto.Data = Giorno.AddDays(2)
            D.UpdItem(Letto)
            Assert.Equal(Giorno.AddDays(2), D.GetItem(It.ID).Data)
            ' A normal update clears the export flag as well.
            Assert.False(Esportato(It.ID))
            ' It still holds the first row version, so deleting through it is refused.
            Assert.Throws(Of SqlException)(Sub() D.DelItem(It))

            ' The always-false filter gives an empty table with the list's columns, used only to
            ' make a row for Item2DataRow.
            Dim Riga = D.ItemList(Nothing, "1 = 0").NewRow()
            ' Item2DataRow fills the row, joined store description included.
            DS.Item2DataRow(Letto, Riga)
            Assert.Equal(Letto.Data, CDate(Riga("Data")))
            Assert.Equal("Negozio", CStr(Riga("DescrPV")))

            D.DelItem(Letto)
            ' Reading a deleted ID gives an item whose ID is -1.
            Assert.Equal(-1L, D.GetItem(It.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub DateScadenza_CheckItem()
        Dim IDPV = NuovoPV(), IDArt = NuovoArt(), Giorno = Today.AddDays(10)
        Using D As New DS(F.DBParams)
            ' Yesterday is a past date, while today itself is accepted.
            Assert.Equal(DS.CheckItemResult.DataPassata, D.CheckItem(Scadenza(IDPV, IDArt, Today.AddDays(-1))))
            Assert.Equal(DS.CheckItemResult.OK, D.CheckItem(Scadenza(IDPV, IDArt, Today)))
            Dim Primo = Scadenza(IDPV, IDArt, Giorno)
            D.AddItem(Primo)
            ' its own row is no duplicate; another row on the same day is
            Assert.Equal(DS.CheckItemResult.OK, D.CheckItem(Primo))
            ' A new item with no ID on the same store, article and day is reported as already
            ' used.
            Assert.Equal(DS.CheckItemResult.DataGiaAssociata, D.CheckItem(Scadenza(IDPV, IDArt, Giorno)))
            ' a row marked deleted counts no more
            D.SetDeletedFlag(Primo.ID)
            Assert.True(D.GetItem(Primo.ID).Cancellato)
            Assert.Equal(DS.CheckItemResult.OK, D.CheckItem(Scadenza(IDPV, IDArt, Giorno)))
            ' adding the day again takes the deleted row back: one row per store, article and day
            Dim Secondo = Scadenza(IDPV, IDArt, Giorno)
            D.AddItem(Secondo)
            ' The second add gives back the first row's key rather than a new one, and the lookup
            ' finds that same key.
            Assert.Equal({Primo.ID, Primo.ID}, {Secondo.ID, D.GetItemID(IDPV, IDArt, Giorno)})
            Assert.False(D.GetItem(Secondo.ID).Cancellato)
            Assert.Single(D.ItemList(Nothing, "IDArt = " & IDArt).Rows)
        End Using
    End Sub

#End Region

#Region "Lots"

    ''' <summary>
    ''' Every lot gets the same dates and note, so tests vary only article, document and code.
    ''' </summary>
    Private Shared Function NuovoLotto(IDArt As Integer, Tipo As ArtStoricoLotti_TipoDoc, IDDoc As Long, Cod As String) As SL.Lotto
        Dim L As SL.Lotto
        L.SetDefault()
        L.IDArt = IDArt : L.CodTipoDoc = Tipo : L.IDDoc = IDDoc : L.Codice = Cod
        L.Data = #7/1/2024# : L.DataScadenza = #9/1/2024# : L.Nota = "nota"
        Return L
    End Function

    <Fact>
    Public Sub Lotti_AddGetUpdDelListEDocumenti()
        Dim IDPV = NuovoPV(), IDPV2 = NuovoPV(), IDArt = NuovoArt()
        ' The supplier and purchase document exist so that the lot can show the joined document
        ' data.
        Dim IDForn = Sql(F.DBParams, "INSERT INTO Fornitore (Codice) VALUES ('FLOT'); SELECT MAX(IDFornitore) FROM Fornitore")
        Dim IDDoc = CLng(Sql(F.DBParams, String.Format("INSERT INTO DocAcqTestata (CodTipoDocAcq, IDPV, IDFornitore, Data, Numero) " &
                                           "VALUES (3, {0}, {1}, '2024-07-01 00:00:00.000', 'DDT-7')", IDPV, IDForn) & "; SELECT MAX(IDDocAcqTestata) FROM DocAcqTestata"))
        Using S As New SL(F.DBParams)
            ' The code holds a single quote, so lookups and writes must cope with it in the value.
            Dim L = NuovoLotto(IDArt, ArtStoricoLotti_TipoDoc.DocAcq, IDDoc, "L'01")
            L.ConservazioneATM = True
            S.AddItem(L)
            Assert.Equal(L.ID, S.GetItemID("L'01", IDArt))
            ' The lookup can be narrowed to one document; the next document's ID gives -1.
            Assert.Equal(L.ID, S.GetItemID("L'01", IDArt, ArtStoricoLotti_TipoDoc.DocAcq, IDDoc))
            Assert.Equal(-1L, S.GetItemID("L'01", IDArt, ArtStoricoLotti_TipoDoc.DocAcq, IDDoc + 1))

            Dim Letto = S.GetItem(L.ID)
            Assert.Equal("L'01", Letto.Codice)
            Assert.Equal(#9/1/2024#, Letto.DataScadenza)
            Assert.True(Letto.ConservazioneATM)
            ' Supplier code, document type, date and store come from the purchase document the lot
            ' points to.
            Assert.Equal("FLOT", Letto.DocCodForn)
            Assert.Equal(CShort(3), Letto.DocCodTipoDocAcq)
            Assert.Equal(#7/1/2024#, Letto.DocData)
            Assert.Equal(CodPV(IDPV), Letto.DocCodPV)

            Letto.Nota = "cambiata"
            S.UpdItem(Letto)
            Assert.Equal("cambiata", S.GetItem(L.ID).Nota)
            Assert.Throws(Of SqlException)(Sub() S.UpdItem(L))
            Assert.Throws(Of SqlException)(Sub() S.DelItem(L))

            ' The last argument names the returned table.
            Dim Lista = S.ItemList(Nothing, "IDArt = " & IDArt, Nothing, "Lotti")
            Assert.Equal("Lotti", Lista.TableName)
            Assert.Equal("IDLotto", Lista.PrimaryKey(0).ColumnName)

            S.DelItem(Letto)
            Assert.Equal(-1L, S.GetItem(L.ID).ID)

            ' a transfer: the lot is found on its own rows, or on the transfer's row that carries it
            Dim IDDocT = CLng(Sql(F.DBParams, String.Format("INSERT INTO DocTrasfMerciTestata (IDPV, IDPV2, Numero) VALUES ({0}, {1}, 'TR-1')", IDPV2, IDPV) & "; SELECT MAX(IDDocTrasfMerciTestata) FROM DocTrasfMerciTestata"))
            Dim T = NuovoLotto(IDArt, ArtStoricoLotti_TipoDoc.DocTraf, IDDocT, "LT2")
            S.AddItem(T)
            ' The transfer row points to lot 77 under code LT1, with no lot row of that code.
            Sql(F.DBParams, String.Format("INSERT INTO DocTrasfMerciRighe (IDDocTrasfMerciTestata, IDArt, IDLotto, Lotto) VALUES ({0}, {1}, 77, 'LT1')", IDDocT, IDArt))
            ' Narrowed to the transfer, the lookup finds LT1 on the transfer's row and gives its
            ' lot key 77.
            Assert.Equal(77L, S.GetItemID("LT1", IDArt, ArtStoricoLotti_TipoDoc.DocTraf, IDDocT))
            Letto = S.GetItem(T.ID)
            Assert.Equal(CodPV(IDPV), Letto.DocCodPV2)
            Assert.Equal("TR-1", Letto.DocNumero)
        End Using
    End Sub

#End Region

#Region "Label print queue"

    ''' <summary>
    ''' Ordered by the till-code flag then the product flag, so a shelf row comes before a product
    ''' row of the same article.
    ''' </summary>
    Private Shared Function Coda(E As ArtEtichetteCodaStampa, IDArt As Integer) As DataRow()
        Return E.ItemList(Nothing, "IDArt = " & IDArt, "FLEtichettaCodiceCassa, FLEtichettaProdotto").Select()
    End Function

    <Fact>
    Public Sub Etichette_ScaffaleProdottoCodiceCassaLottoEReset()
        Dim IDLayout = CInt(Sql(F.DBParams, "INSERT INTO LayoutEtichetta (CodTipo, Codice) VALUES (1, 'LS'); SELECT MAX(IDLayoutEtichetta) FROM LayoutEtichetta"))
        ' The article gets a standard layout with 2 labels and a lot layout 50 above it, for which
        ' no layout row is made.
        Dim IDArt = NuovoArt(", IDLayoutEtichettaStandard, NumEtichetteStandard, IDLayoutEtichettaLotto", String.Format(", {0}, 2, {1}", IDLayout, IDLayout + 50))
        Using E As New ArtEtichetteCodaStampa(F.DBParams)
            Assert.Empty(Coda(E, IDArt))
            E.SetFlagEtichettaScaffale(IDArt, 0, ArtNuovo:=True, VarPrzVendInc:=True)
            ' The second call merges into the same queue row, adding its reason to those of the
            ' first.
            E.SetFlagEtichettaScaffale(IDArt, 0, VarStatoAssortimento:=True, CodTerminale:="T1")
            Dim Righe = Coda(E, IDArt)
            Assert.Single(Righe)
            ' The count and layout code come from the article's standard settings: 2 and "LS".
            Assert.Equal(2, CInt(Righe(0)("NumEtichetteStampare")))
            Assert.Equal("LS", CStr(Righe(0)("CodLayoutEtichettaStampare")))
            Assert.Equal("10000101000000000000", CStr(Righe(0)("CodCausaleEtichetteStampare")))
            ' The description joins the reasons of both calls into one text.
            Assert.Equal("Nuovo Prezzo+ Assortimento", CStr(Righe(0)("DescrCausaleEtichetteStampare")))
            Assert.True(CInt(Righe(0)("OrdEtichetteFlussoTerm")) > 0)

            E.UpdNumEtichetteStampare(IDArt, 7)
            ' -1 is stored as given.
            E.UpdIDLayoutEtichettaStampare(IDArt, -1)
            Righe = Coda(E, IDArt)
            Assert.Equal(7, CInt(Righe(0)("NumEtichetteStampare")))
            Assert.Equal(-1, CInt(Righe(0)("IDLayoutEtichettaStampare")))

            E.SetFlagEtichettaProdotto(IDArt, 3)
            ' shelf and product rows with the same layout (-1) are both listed
            Assert.Equal(2, Coda(E, IDArt).Length)
            E.UpdIDLayoutEtichettaProdottoStampare(IDArt, IDLayout)
            Righe = Coda(E, IDArt)
            ' By the ordering in Coda the product row is the second.
            Assert.True(CBool(Righe(1)("FLEtichettaProdotto")))
            Assert.Equal(IDLayout, CInt(Righe(1)("IDLayoutEtichettaStampare")))
            E.UpdNumEtichetteProdottoStampare(IDArt, 4)

            E.ResetFlagStampaEtichetteScaffale(IDArt)
            ' Resetting the shelf flags leaves only the product row, with 4 labels.
            Assert.Equal(4, CInt(Coda(E, IDArt).Single()("NumEtichetteStampare")))
            ' The reset also clears the reason code stored on the article.
            Assert.Equal("00000000000000000000", CStr(Sql(F.DBParams, "SELECT CodCausaleEtichetteStampare FROM Articolo WHERE IDArt = " & IDArt)))
            E.ResetFlagStampaEtichetteProdotto(IDArt)
            ' Resetting the product flags empties the queue for the article.
            Assert.Empty(Coda(E, IDArt))

            ' with a till code only that row changes, whatever IDArt says
            Dim IDCod = CInt(Sql(F.DBParams, String.Format("INSERT INTO Articolo_CodiciCassa (IDArt, Codice, Prezzo) VALUES ({0}, '{1}', 2.5)", IDArt, Codice("200")) & "; SELECT MAX(IDArtCodCassa) FROM Articolo_CodiciCassa"))
            ' IDArt+1000 names no real article, yet the till code row is found and changed.
            E.UpdNumEtichetteStampare(IDArt + 1000, 2, IDCod)
            E.UpdIDLayoutEtichettaStampare(IDArt + 1000, 9, IDCod)
            Dim Riga = Coda(E, IDArt).Single()
            Assert.Equal(IDCod, CInt(Riga("IDArtCodCassa")))
            Assert.Equal(9, CInt(Riga("IDLayoutEtichettaStampare")))
            ' The till code's own price 2.5 is shown on its row.
            Assert.Equal(2.5D, CDec(Riga("PrezzoVendIvato")))
            E.ResetFlagStampaEtichetteScaffaleCodiceCassa(IDCod)
            Assert.Empty(Coda(E, IDArt))

            ' a lot's labels: product labels of its article, with the lot layout
            Dim L = NuovoLotto(IDArt, ArtStoricoLotti_TipoDoc.DocAcq, 1, "LE1")
            Using S As New SL(F.DBParams)
                S.AddItem(L)
            End Using
            E.SetFlagEtichettaProdottoLotto(IDArt, 5, L.ID)
            Righe = Coda(E, IDArt)
            Assert.Equal(5, CInt(Righe.Single()("NumEtichetteStampare")))
            ' Lot labels use the lot layout, 50 above the standard one.
            Assert.Equal(IDLayout + 50, CInt(Righe(0)("IDLayoutEtichettaStampare")))
            Assert.Equal(L.ID, CLng(Righe(0)("IDLotto")))
            ' A lot key that was never added is refused.
            Assert.Throws(Of SqlException)(Sub() E.SetFlagEtichettaProdottoLotto(IDArt, 5, L.ID + 1000))
        End Using
    End Sub

    <Fact>
    Public Sub Etichette_ItemListOfferta()
        ' 74 is used only as a group key shared by the second and third articles.
        Dim IDGruppo = 74
        Dim IDArt1 = NuovoArt(", NumEtichetteOfferta", ", 3")
        Dim IDArt2 = NuovoArt(", IDGruppoArt", ", " & IDGruppo), IDArt3 = NuovoArt(", IDGruppoArt", ", " & IDGruppo)
        Dim IDOff(2) As Integer
        For i = 0 To 2
            IDOff(i) = CInt(Sql(F.DBParams, "INSERT INTO OffertaTestata (CodStato) VALUES (0); SELECT MAX(IDOffertaTestata) FROM OffertaTestata"))
        Next
        ' Offer 0 prices IDArt1 by article (type 2), offer 1 prices group 74 (type 3), and offer 2
        ' prices IDArt1 again at 9.
        For Each Riga In {IDOff(0) & ", 2, " & IDArt1 & ", 1.99", IDOff(1) & ", 3, " & IDGruppo & ", 4.5", IDOff(2) & ", 2, " & IDArt1 & ", 9"}
            Sql(F.DBParams, "INSERT INTO OffertaDettaglio (IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag, PrezzoVendIvato) VALUES (" & Riga & ")")
        Next
        Using E As New ArtEtichetteCodaStampa(F.DBParams)
            ' No offer list, empty or missing, gives Nothing instead of an empty table.
            Assert.Null(E.ItemListOfferta(Nothing))
            Assert.Null(E.ItemListOfferta(New String() {}))
            Dim Tab = E.ItemListOfferta({IDOff(0).ToString(), IDOff(1).ToString()})
            ' Offers 0 and 1 give three rows: IDArt1 directly and both group articles; offer 2's
            ' price 9 is not asked for.
            Assert.Equal(3, Tab.Rows.Count)
            Dim Art1 = Tab.Select("IDArt = " & IDArt1).Single()
            Assert.Equal(1.99D, CDec(Art1("PrezzoVendIvato")))
            ' The label count comes from the article's NumEtichetteOfferta, 3.
            Assert.Equal(3, CInt(Art1("NumEtichetteStampare")))
            Assert.Equal(4.5D, CDec(Tab.Select("IDArt = " & IDArt3)(0)("PrezzoVendIvato")))
            ' An article without that setting is expected to get 1 label.
            Assert.Equal(1, CInt(Tab.Select("IDArt = " & IDArt2)(0)("NumEtichetteStampare")))
        End Using
    End Sub

#End Region

End Class
