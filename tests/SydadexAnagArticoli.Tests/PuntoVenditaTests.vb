Imports System.Data.SqlClient
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer
Imports Xunit

''' <summary>
''' Per-store data of an article against the stand-in: store settings (ArticoliPuntoVendita), counters,
''' stock movements and stock, expiry dates, lots and the label print queue. Stores, articles, documents,
''' offers and counters come from other systems, so they are written here with plain SQL.
''' </summary>
Public Class PuntoVenditaTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly F As StandInFixture
    Private Shared Progressivo As Integer = 0

    Public Sub New(Fixture As StandInFixture)
        F = Fixture
        Assert.Empty(F.LoadErrors)
    End Sub

#Region "Helpers"

    Private Function Scalar(SQL As String) As Object
        Dim Ser As New MSSqlServer()
        Using Conn As SqlConnection = Ser.OpenDBConn(F.DBParams, 10, 30)
            Return Ser.ExecuteScalar(SQL, Conn)
        End Using
    End Function

    Private Sub Exec(SQL As String)
        Dim Ser As New MSSqlServer()
        Using Conn As SqlConnection = Ser.OpenDBConn(F.DBParams, 10, 30)
            Ser.ExecuteNonQuery(SQL, Conn, 30)
        End Using
    End Sub

    Private Shared Function Codice(Prefisso As String) As String
        Return Prefisso & Threading.Interlocked.Increment(Progressivo).ToString()
    End Function

    Private Function NuovoPV(Optional IDClusterPrezzi As Integer = -1, Optional Deposito As Boolean = False) As Integer
        Exec(String.Format("INSERT INTO PuntoVendita (Codice, Descrizione, IDClusterPrezzi, FLDeposito) VALUES ('{0}', 'Negozio', {1}, {2})",
                           Codice("PV"), IDClusterPrezzi, If(Deposito, 1, 0)))
        Return CInt(Scalar("SELECT MAX(IDPV) FROM PuntoVendita"))
    End Function

    Private Function NuovoArt(Optional Extra As String = "", Optional ExtraVal As String = "") As Integer
        Exec(String.Format("INSERT INTO Articolo (Codice, Descrizione{1}) VALUES ('{0}', 'Articolo {0}'{2})", Codice("ART"), Extra, ExtraVal))
        Return CInt(Scalar("SELECT MAX(IDArt) FROM Articolo"))
    End Function

    Private Function ArtCol(IDArt As Integer, Col As String) As Object
        Return Scalar(String.Format("SELECT {0} FROM Articolo WHERE IDArt = {1}", Col, IDArt))
    End Function

#End Region

#Region "Store settings"

    <Fact>
    Public Sub ArticoloPV_AddGetUpdDelList()
        Dim IDPV = NuovoPV(), IDArt = NuovoArt()
        Using APV As New ArticoliPuntoVendita(F.DBParams)
            Dim It As ArticoliPuntoVendita.ArticoloPuntoVendita
            It.SetDefault()
            It.IDArt = IDArt : It.IDPV = IDPV : It.ScortaMin = 2.5D : It.ScortaMax = 10D
            It.DataInventario = #3/1/2024# : It.PickingCorridoio = 3
            It.PickingLato = ArticoliPuntoVendita.PickingLato.Destra : It.PickingHPos = 4 : It.PickingVPos = 5
            APV.AddItem(It)
            Assert.True(It.ID > 0)
            Assert.Equal(It.ID, APV.GetItemID(IDArt, IDPV))

            Dim Letto = APV.GetItem(IDArt, IDPV)
            Assert.Equal(It.ID, Letto.ID)
            Assert.Equal(2.5D, Letto.ScortaMin)
            Assert.Equal(#3/1/2024#, Letto.DataInventario)
            Assert.Equal(ArticoliPuntoVendita.PickingLato.Destra, Letto.PickingLato)
            Assert.Equal(CShort(5), Letto.PickingVPos)
            Assert.Equal(-1, Letto.IDFornUltimoAcq)
            Assert.Equal(0D, Letto.QtaGiacenza)

            Letto.ScortaMax = 20D
            APV.UpdItem(Letto)
            Assert.Equal(20D, APV.GetItem(Letto.ID).ScortaMax)

            ' the row version read before the update is stale now
            It.ScortaMin = 1D
            Assert.Throws(Of SqlException)(Sub() APV.UpdItem(It))
            Assert.Throws(Of SqlException)(Sub() APV.DelItem(It))

            Dim Lista = APV.ItemList(Nothing, "IDPV = " & IDPV)
            Assert.Equal(1, Lista.Rows.Count)
            Assert.Equal("IDArtPV", Lista.PrimaryKey(0).ColumnName)
            Assert.Equal(CStr(Scalar("SELECT Codice FROM PuntoVendita WHERE IDPV = " & IDPV)), CStr(Lista.Rows(0)("CodPV")))

            APV.DelItem(Letto)
            Assert.Equal(-1L, APV.GetItemID(IDArt, IDPV))
            Assert.Equal(-1L, APV.GetItem(IDArt, IDPV).ID)
        End Using
    End Sub

    <Fact>
    Public Sub ArticoloPV_AddItemsScriveGliIDNellaTabella()
        Dim IDPV = NuovoPV(), IDArt1 = NuovoArt(), IDArt2 = NuovoArt()
        Using APV As New ArticoliPuntoVendita(F.DBParams)
            Dim Righe = APV.ItemList(Nothing, "1 = 0")
            For Each Art In {IDArt1, IDArt2}
                Dim R = Righe.NewRow()
                R("IDArtPV") = -Art : R("IDArt") = Art : R("IDPV") = IDPV : R("ScortaMin") = 1D : R("ScortaMax") = 5D
                R("DataInventario") = #1/1/1900# : R("PickingCorridoio") = 1 : R("PickingHPos") = 0 : R("PickingVPos") = 0
                Righe.Rows.Add(R)
            Next
            APV.AddItems(Righe)
            Assert.Equal(APV.GetItemID(IDArt1, IDPV), CLng(Righe.Rows(0)("IDArtPV")))
            Assert.Equal(APV.GetItemID(IDArt2, IDPV), CLng(Righe.Rows(1)("IDArtPV")))
            ' an empty picking side is stored as None
            Assert.Equal(ArticoliPuntoVendita.PickingLato.None, APV.GetItem(IDArt2, IDPV).PickingLato)
        End Using
    End Sub

    <Fact>
    Public Sub ArticoloPV_UltimoPrezzoAcqDelClusterDelNegozio()
        Exec("INSERT INTO ClusterPrezzi (Codice, Descrizione) VALUES ('CLA', 'A')")
        Dim IDCluster = CInt(Scalar("SELECT MAX(IDClusterPrezzi) FROM ClusterPrezzi"))
        Dim IDPV = NuovoPV(IDCluster), IDArt = NuovoArt()
        For Each Riga In {"'2024-01-10 00:00:00.000', 1, 1.11111", "'2024-02-10 09:30:00.000', 1, 2.22255", "'2024-03-10 00:00:00.000', 1, 3.5"}
            Exec(String.Format("INSERT INTO Articolo_StoricoPrezziAcq (IDClusterPrezzi, IDArt, Data, CodCausale, PrezzoAcq) VALUES ({0}, {1}, {2})",
                               IDCluster, IDArt, Riga))
        Next
        ' another cluster's price is not the store's
        Exec(String.Format("INSERT INTO Articolo_StoricoPrezziAcq (IDClusterPrezzi, IDArt, Data, CodCausale, PrezzoAcq) VALUES ({0}, {1}, '2024-02-15 00:00:00.000', 1, 9)",
                           IDCluster + 100, IDArt))
        Using APV As New ArticoliPuntoVendita(F.DBParams)
            Assert.Equal(0D, APV.GetUltimoPrezzoAcq(IDPV, IDArt, #1/9/2024#))
            Assert.Equal(1.111D, APV.GetUltimoPrezzoAcq(IDPV, IDArt, #1/10/2024#))
            ' the day counts whole; rounded to 3 decimals away from zero
            Assert.Equal(2.223D, APV.GetUltimoPrezzoAcq(IDPV, IDArt, #2/10/2024#))
            Assert.Equal(2.223D, APV.GetUltimoPrezzoAcq(IDPV, IDArt, #3/9/2024#))
            Assert.Equal(3.5D, APV.GetUltimoPrezzoAcq(IDPV, IDArt, #12/31/2024#))
        End Using
    End Sub

#End Region

#Region "Counters"

    <Fact>
    Public Sub Contatori_GetItem()
        Dim IDPV = NuovoPV(), IDArt = NuovoArt()
        Exec(String.Format("INSERT INTO Articolo_PuntoVendita_Contatori (IDPV, IDArt, QtaGiacenzaIniziale, QtaAcquistato, QtaMisuraAcquistato, " &
                           "ValAcquistato, QtaVenduto, ValVenduto, QtaGiacenza, QtaMisuraGiacenza, ValGiacenza) " &
                           "VALUES ({0}, {1}, 5, 12, 6.5, 30.25, 7, 21.5, 10, 3.25, 25)", IDPV, IDArt))
        Using C As New ArticoliPuntoVenditaContatori(F.DBParams)
            Dim It = C.GetItem(IDPV, IDArt)
            Assert.True(It.ID > 0)
            Assert.Equal(5, It.QtaGiacenzaIniziale)
            Assert.Equal(12, It.QtaAcquistato)
            Assert.Equal(6.5D, It.QtaMisuraAcquistato)
            Assert.Equal(30.25D, It.ValAcquistato)
            Assert.Equal(7, It.QtaVenduto)
            Assert.Equal(21.5D, It.ValVenduto)
            Assert.Equal(10, It.QtaGiacenza)
            Assert.Equal(3.25D, It.QtaMisuraGiacenza)
            Assert.NotNull(It.TimeStamp)
            Assert.Equal(-1L, C.GetItem(IDPV, IDArt + 1000).ID)
        End Using
    End Sub

#End Region

#Region "Stock movements"

    Private Shared Function Movimento(IDPV As Integer, IDArt As Integer, Tipo As Short, Data As DateTime, Qta As Decimal) As ArtPuntoVenditaMovimenti.ArtPuntoVenditaMovimento
        Dim M As ArtPuntoVenditaMovimenti.ArtPuntoVenditaMovimento
        M.SetDefault()
        M.IDPV = IDPV : M.IDArt = IDArt : M.CodTipo = CType(Tipo, ArtPuntoVenditaMovimento_Tipo) : M.Data = Data
        M.Quantita = Qta : M.QtaMisura = Qta / 2D : M.ValAcq = Qta * 2D
        Return M
    End Function

    <Fact>
    Public Sub Movimenti_CarichiVenditeEGiacenza()
        Dim IDPV = NuovoPV(), IDArt = NuovoArt()
        Using Mov As New ArtPuntoVenditaMovimenti(F.DBParams)
            Dim Carico = Movimento(IDPV, IDArt, 2, #3/1/2024 8:00:00 AM#, 10D)
            Mov.AddItem(Carico)
            Assert.NotNull(Carico.TimeStamp)
            Mov.AddItem(Movimento(IDPV, IDArt, 1, #3/2/2024 5:00:00 PM#, 3D))      ' sale
            Mov.AddItem(Movimento(IDPV, IDArt, 6, #3/3/2024 9:00:00 AM#, -2D))     ' adjustment down
            Mov.AddItem(Movimento(IDPV, IDArt, 4, #3/3/2024 10:00:00 AM#, 1.5D))   ' adjustment up
            Mov.AddItem(Movimento(IDPV, IDArt, 3, #3/3/2024 11:00:00 AM#, 50D))    ' a type that moves no stock
            Mov.AddItem(Movimento(IDPV + 1000, IDArt, 2, #3/1/2024#, 99D))           ' another store

            Assert.Equal(0, Mov.ComputeQtaGiacenzaArt(IDArt, IDPV, #2/29/2024#))
            Assert.Equal(10, Mov.ComputeQtaGiacenzaArt(IDArt, IDPV, #3/1/2024#))
            Assert.Equal(7, Mov.ComputeQtaGiacenzaArt(IDArt, IDPV, #3/2/2024#))
            Assert.Equal(6.5D, Mov.ComputeQtaMisuraGiacenzaArt(IDArt, IDPV, #3/3/2024#) * 2D)

            Carico.Quantita = 20D : Carico.QtaMisura = 10D
            Mov.UpdItem(Carico)
            Assert.Equal(17, Mov.ComputeQtaGiacenzaArt(IDArt, IDPV, #3/2/2024#))

            Dim Lista = Mov.ItemList(Nothing, "IDPV = " & IDPV & " AND IDArt = " & IDArt, "Data")
            Assert.Equal(5, Lista.Rows.Count)
            Assert.Equal(4, Lista.PrimaryKey.Length)
            Assert.Equal(20D, CDec(Lista.Rows(0)("QtaEntrata")))
            Assert.Equal(3D, CDec(Lista.Rows(1)("QtaUscita")))
            Assert.Equal(-2D, CDec(Lista.Rows(2)("QtaUscita")))
            Assert.Equal(1.5D, CDec(Lista.Rows(3)("QtaEntrata")))
            Assert.Equal(0D, CDec(Lista.Rows(4)("QtaEntrata")) + CDec(Lista.Rows(4)("QtaUscita")))
        End Using
        ' the store's settings show today's stock from the same calculation
        Using APV As New ArticoliPuntoVendita(F.DBParams)
            Dim It As ArticoliPuntoVendita.ArticoloPuntoVendita
            It.SetDefault() : It.IDArt = IDArt : It.IDPV = IDPV
            APV.AddItem(It)
            Assert.Equal(16.5D, APV.GetItem(It.ID).QtaGiacenza)
            Assert.Equal(8.25D, APV.GetItem(It.ID).QtaMisuraGiacenza)
        End Using
    End Sub

    <Fact>
    Public Sub Movimenti_UpdItemConVersioneVecchiaFallisce()
        Dim IDPV = NuovoPV(), IDArt = NuovoArt()
        Using Mov As New ArtPuntoVenditaMovimenti(F.DBParams)
            Dim Primo = Movimento(IDPV, IDArt, 2, #4/1/2024#, 5D)
            Mov.AddItem(Primo)
            Dim Secondo = Primo
            Primo.Quantita = 6D
            Mov.UpdItem(Primo)
            Secondo.Quantita = 7D
            Assert.Throws(Of SqlException)(Sub() Mov.UpdItem(Secondo))
            Assert.Equal(6, Mov.ComputeQtaGiacenzaArt(IDArt, IDPV, #4/1/2024#))
        End Using
    End Sub

    <Fact>
    Public Sub Movimenti_GiacenzaDepositi()
        Dim IDPV = NuovoPV(), IDDep = NuovoPV(Deposito:=True), IDArt = NuovoArt()
        Using Mov As New ArtPuntoVenditaMovimenti(F.DBParams)
            Mov.AddItem(Movimento(IDDep, IDArt, 2, #5/1/2024#, 40D))
            Mov.AddItem(Movimento(IDPV, IDArt, 2, #5/1/2024#, 4D))
        End Using
        Using APV As New ArticoliPuntoVendita(F.DBParams)
            Dim It As ArticoliPuntoVendita.ArticoloPuntoVendita
            It.SetDefault() : It.IDArt = IDArt : It.IDPV = IDPV
            APV.AddItem(It)
            Dim Letto = APV.GetItem(It.ID)
            Assert.Equal(4D, Letto.QtaGiacenza)
            Assert.Equal(40, Letto.QtaGiacenzaDepositi)
            Assert.Equal(20D, Letto.QtaMisuraGiacenzaDepositi)
        End Using
    End Sub

#End Region

#Region "Expiry dates"

    Private Shared Function Scadenza(IDPV As Integer, IDArt As Integer, Data As Date) As ArtDateScadenza.ArtDataScadenza
        Dim D As ArtDateScadenza.ArtDataScadenza
        D.SetDefault()
        D.IDPV = IDPV : D.IDArt = IDArt : D.Data = Data : D.DataIns = Today
        Return D
    End Function

    <Fact>
    Public Sub DateScadenza_AddGetUpdDelEFlag()
        Dim IDPV = NuovoPV(), IDArt = NuovoArt()
        Dim Giorno = Today.AddDays(30)
        Using DS As New ArtDateScadenza(F.DBParams)
            Dim It = Scadenza(IDPV, IDArt, Giorno)
            Assert.Equal(ArtDateScadenza.CheckItemResult.OK, DS.CheckItem(It))
            DS.AddItem(It)
            Assert.True(It.ID > 0)
            Assert.Equal(It.ID, DS.GetItemID(IDPV, IDArt, Giorno.AddHours(14)))
            Assert.Equal(-1L, DS.GetItemID(IDPV, IDArt, Giorno.AddDays(1)))

            Dim Letto = DS.GetItem(It.ID)
            Assert.Equal(Giorno, Letto.Data)
            Assert.Equal(Today, Letto.DataIns)
            Assert.False(Letto.Esaurito)
            Assert.Equal(CStr(Scalar("SELECT Codice FROM Articolo WHERE IDArt = " & IDArt)), Letto.CodArt)
            Assert.Equal("Negozio", Letto.DescrPV)

            DS.SetExportFlag(It.ID)
            Assert.True(CBool(Scalar("SELECT FLEsportato FROM Articolo_DateScadenza WHERE IDArtDataScadenza = " & It.ID)))
            DS.SetEsauritoFlag(It.ID, #6/1/2024 2:30:15 PM#)
            Letto = DS.GetItem(It.ID)
            Assert.True(Letto.Esaurito)
            Assert.Equal(#6/1/2024 2:30:15 PM#, Letto.DataEsaurito)
            Assert.False(CBool(Scalar("SELECT FLEsportato FROM Articolo_DateScadenza WHERE IDArtDataScadenza = " & It.ID)))

            ' the row changed since It was written
            Assert.Throws(Of SqlException)(Sub() DS.UpdItem(It))
            Letto.Data = Giorno.AddDays(2)
            DS.UpdItem(Letto)
            Assert.Equal(Giorno.AddDays(2), DS.GetItem(It.ID).Data)
            Assert.Throws(Of SqlException)(Sub() DS.DelItem(It))

            Dim Tab = DS.ItemList(Nothing, "IDArtDataScadenza = " & It.ID)
            Dim Riga = Tab.NewRow()
            ArtDateScadenza.Item2DataRow(Letto, Riga)
            Assert.Equal(Letto.Data, CDate(Riga("Data")))
            Assert.Equal(Letto.DescrPV, CStr(Riga("DescrPV")))
            Assert.True(CBool(Riga("FLEsaurito")))

            DS.DelItem(Letto)
            Assert.Equal(-1L, DS.GetItem(It.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub DateScadenza_CheckItem()
        Dim IDPV = NuovoPV(), IDArt = NuovoArt()
        Dim Giorno = Today.AddDays(10)
        Using DS As New ArtDateScadenza(F.DBParams)
            Assert.Equal(ArtDateScadenza.CheckItemResult.DataPassata, DS.CheckItem(Scadenza(IDPV, IDArt, Today.AddDays(-1))))
            Assert.Equal(ArtDateScadenza.CheckItemResult.OK, DS.CheckItem(Scadenza(IDPV, IDArt, Today)))
            Dim Primo = Scadenza(IDPV, IDArt, Giorno)
            DS.AddItem(Primo)
            ' its own row is no duplicate; another row on the same day is
            Assert.Equal(ArtDateScadenza.CheckItemResult.OK, DS.CheckItem(Primo))
            Assert.Equal(ArtDateScadenza.CheckItemResult.DataGiaAssociata, DS.CheckItem(Scadenza(IDPV, IDArt, Giorno)))
            Assert.Equal(ArtDateScadenza.CheckItemResult.OK, DS.CheckItem(Scadenza(IDPV + 1000, IDArt, Giorno)))
            ' a row marked deleted counts no more
            DS.SetDeletedFlag(Primo.ID)
            Assert.True(DS.GetItem(Primo.ID).Cancellato)
            Assert.Equal(ArtDateScadenza.CheckItemResult.OK, DS.CheckItem(Scadenza(IDPV, IDArt, Giorno)))
        End Using
    End Sub

#End Region

#Region "Lots"

    Private Shared Function NuovoLotto(IDArt As Integer, Tipo As ArtStoricoLotti_TipoDoc, IDDoc As Long, Cod As String) As ArtStoricoLotti.Lotto
        Dim L As ArtStoricoLotti.Lotto
        L.SetDefault()
        L.IDArt = IDArt : L.CodTipoDoc = Tipo : L.IDDoc = IDDoc : L.Codice = Cod
        L.Data = #7/1/2024# : L.DataScadenza = #9/1/2024# : L.CodBilancia = "B1" : L.Nota = "nota"
        Return L
    End Function

    <Fact>
    Public Sub Lotti_AddGetUpdDelList()
        Dim IDPV = NuovoPV(), IDArt = NuovoArt()
        Exec("INSERT INTO Fornitore (Codice, Descrizione) VALUES ('FLOT', 'Fornitore lotti')")
        Exec(String.Format("INSERT INTO DocAcqTestata (CodTipoDocAcq, IDPV, IDFornitore, Data, Numero) " &
                           "VALUES (3, {0}, (SELECT MAX(IDFornitore) FROM Fornitore), '2024-07-01 00:00:00.000', 'DDT-7')", IDPV))
        Dim IDDoc = CLng(Scalar("SELECT MAX(IDDocAcqTestata) FROM DocAcqTestata"))
        Using SL As New ArtStoricoLotti(F.DBParams)
            Dim L = NuovoLotto(IDArt, ArtStoricoLotti_TipoDoc.DocAcq, IDDoc, "L'01")
            L.ConservazioneATM = True
            SL.AddItem(L)
            Assert.True(L.ID > 0)
            Assert.Equal(L.ID, SL.GetItemID("L'01", IDArt))
            Assert.Equal(L.ID, SL.GetItemID("L'01", IDArt, ArtStoricoLotti_TipoDoc.DocAcq, IDDoc))
            Assert.Equal(-1L, SL.GetItemID("L'01", IDArt, ArtStoricoLotti_TipoDoc.DocAcq, IDDoc + 1))
            Assert.Equal(-1L, SL.GetItemID("L02", IDArt))

            Dim Letto = SL.GetItem(L.ID)
            Assert.Equal("L'01", Letto.Codice)
            Assert.Equal(ArtStoricoLotti_TipoDoc.DocAcq, Letto.CodTipoDoc)
            Assert.Equal(#9/1/2024#, Letto.DataScadenza)
            Assert.True(Letto.ConservazioneATM)
            Assert.Equal("FLOT", Letto.DocCodForn)
            Assert.Equal(CShort(3), Letto.DocCodTipoDocAcq)
            Assert.Equal("DDT-7", Letto.DocNumero)
            Assert.Equal(#7/1/2024#, Letto.DocData)
            Assert.Equal(CStr(Scalar("SELECT Codice FROM PuntoVendita WHERE IDPV = " & IDPV)), Letto.DocCodPV)

            Letto.Nota = "cambiata"
            SL.UpdItem(Letto)
            Assert.Equal("cambiata", SL.GetItem(L.ID).Nota)
            Assert.Throws(Of SqlException)(Sub() SL.UpdItem(L))
            Assert.Throws(Of SqlException)(Sub() SL.DelItem(L))

            Dim Lista = SL.ItemList(Nothing, "IDArt = " & IDArt, Nothing, "Lotti")
            Assert.Equal("Lotti", Lista.TableName)
            Assert.Equal(1, Lista.Rows.Count)
            Assert.Equal("IDLotto", Lista.PrimaryKey(0).ColumnName)

            SL.DelItem(Letto)
            Assert.Equal(-1L, SL.GetItem(L.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub Lotti_GetItemIDDaDocumentoDiTrasferimento()
        Dim IDPV = NuovoPV(), IDPV2 = NuovoPV(), IDArt = NuovoArt()
        Exec(String.Format("INSERT INTO DocTrasfMerciTestata (IDPV, IDPV2, Data, Numero) VALUES ({0}, {1}, '2024-07-02 00:00:00.000', 'TR-1')", IDPV, IDPV2))
        Dim IDDoc = CLng(Scalar("SELECT MAX(IDDocTrasfMerciTestata) FROM DocTrasfMerciTestata"))
        Using SL As New ArtStoricoLotti(F.DBParams)
            Dim L = NuovoLotto(IDArt, ArtStoricoLotti_TipoDoc.DocAcq, 1, "LT1")
            SL.AddItem(L)
            ' the lot was bought, then moved with the transfer: its row carries the lot
            Exec(String.Format("INSERT INTO DocTrasfMerciRighe (IDDocTrasfMerciTestata, IDArt, IDLotto, Lotto) VALUES ({0}, {1}, {2}, 'LT1')", IDDoc, IDArt, L.ID))
            Assert.Equal(L.ID, SL.GetItemID("LT1", IDArt, ArtStoricoLotti_TipoDoc.DocTraf, IDDoc))
            Assert.Equal(-1L, SL.GetItemID("LT1", IDArt, ArtStoricoLotti_TipoDoc.DocTraf, IDDoc + 1))
            Assert.Equal(-1L, SL.GetItemID("", IDArt, ArtStoricoLotti_TipoDoc.DocTraf, IDDoc))

            Dim T = NuovoLotto(IDArt, ArtStoricoLotti_TipoDoc.DocTraf, IDDoc, "LT2")
            SL.AddItem(T)
            Assert.Equal(T.ID, SL.GetItemID("LT2", IDArt, ArtStoricoLotti_TipoDoc.DocTraf, IDDoc))
            Dim Letto = SL.GetItem(T.ID)
            Assert.Equal(CStr(Scalar("SELECT Codice FROM PuntoVendita WHERE IDPV = " & IDPV2)), Letto.DocCodPV2)
            Assert.Equal("TR-1", Letto.DocNumero)
            Assert.Equal(CShort(-1), Letto.DocCodTipoDocAcq)
        End Using
    End Sub

#End Region

#Region "Label print queue"

    Private Function Coda(E As ArtEtichetteCodaStampa, IDArt As Integer) As DataRow()
        Return E.ItemList(Nothing, "IDArt = " & IDArt, "FLEtichettaCodiceCassa, FLEtichettaProdotto").Select()
    End Function

    <Fact>
    Public Sub Etichette_ScaffaleProdottoLottoEReset()
        Exec("INSERT INTO LayoutEtichetta (CodTipo, Codice, Descrizione) VALUES (1, 'LS', 'Scaffale')")
        Dim IDLayout = CInt(Scalar("SELECT MAX(IDLayoutEtichetta) FROM LayoutEtichetta"))
        Dim IDArt = NuovoArt(", IDLayoutEtichettaStandard, NumEtichetteStandard, IDLayoutEtichettaLotto",
                             String.Format(", {0}, 2, {1}", IDLayout, IDLayout + 50))
        Using E As New ArtEtichetteCodaStampa(F.DBParams)
            Assert.Empty(Coda(E, IDArt))
            E.SetFlagEtichettaScaffale(IDArt, 0, ArtNuovo:=True, VarPrzVendInc:=True)
            E.SetFlagEtichettaScaffale(IDArt, 0, VarStatoAssortimento:=True, CodTerminale:="T1")
            Dim Righe = Coda(E, IDArt)
            Assert.Single(Righe)
            Assert.Equal(2, CInt(Righe(0)("NumEtichetteStampare")))
            Assert.Equal(IDLayout, CInt(Righe(0)("IDLayoutEtichettaStampare")))
            Assert.Equal("LS", CStr(Righe(0)("CodLayoutEtichettaStampare")))
            Assert.Equal("10000101000000000000", CStr(Righe(0)("CodCausaleEtichetteStampare")))
            Assert.Equal("Nuovo Prezzo+ Assortimento", CStr(Righe(0)("DescrCausaleEtichetteStampare")))
            Assert.Equal("T1", CStr(Righe(0)("EtichetteCodTerm")))
            Assert.True(CInt(Righe(0)("OrdEtichetteFlussoTerm")) > 0)

            E.UpdNumEtichetteStampare(IDArt, 7)
            E.UpdIDLayoutEtichettaStampare(IDArt, -1)
            Righe = Coda(E, IDArt)
            Assert.Equal(7, CInt(Righe(0)("NumEtichetteStampare")))
            Assert.Equal(-1, CInt(Righe(0)("IDLayoutEtichettaStampare")))

            E.SetFlagEtichettaProdotto(IDArt, 3)
            E.UpdIDLayoutEtichettaProdottoStampare(IDArt, IDLayout)
            Righe = Coda(E, IDArt)
            Assert.Equal(2, Righe.Length)
            Assert.True(CBool(Righe(1)("FLEtichettaProdotto")))
            Assert.Equal(3, CInt(Righe(1)("NumEtichetteStampare")))
            E.UpdNumEtichetteProdottoStampare(IDArt, 4)
            Assert.Equal(4, CInt(Coda(E, IDArt)(1)("NumEtichetteStampare")))

            E.ResetFlagStampaEtichetteScaffale(IDArt)
            Righe = Coda(E, IDArt)
            Assert.Single(Righe)
            Assert.True(CBool(Righe(0)("FLEtichettaProdotto")))
            Assert.Equal("00000000000000000000", CStr(ArtCol(IDArt, "CodCausaleEtichetteStampare")))
            E.ResetFlagStampaEtichetteProdotto(IDArt)
            Assert.Empty(Coda(E, IDArt))

            ' a lot's labels: product labels of its article with the lot layout
            Dim L As ArtStoricoLotti.Lotto
            L.SetDefault() : L.IDArt = IDArt : L.Codice = "LE1"
            Using SL As New ArtStoricoLotti(F.DBParams)
                SL.AddItem(L)
            End Using
            E.SetFlagEtichettaProdottoLotto(IDArt, 5, L.ID)
            Righe = Coda(E, IDArt)
            Assert.Single(Righe)
            Assert.Equal(5, CInt(Righe(0)("NumEtichetteStampare")))
            Assert.Equal(IDLayout + 50, CInt(Righe(0)("IDLayoutEtichettaStampare")))
            Assert.Equal(L.ID, CLng(Righe(0)("IDLotto")))
            Assert.Throws(Of SqlException)(Sub() E.SetFlagEtichettaProdottoLotto(IDArt, 5, L.ID + 1000))
        End Using
    End Sub

    <Fact>
    Public Sub Etichette_CodiceCassa()
        Dim IDArt = NuovoArt()
        Exec(String.Format("INSERT INTO Articolo_CodiciCassa (IDArt, Codice, Prezzo) VALUES ({0}, '{1}', 2.5)", IDArt, Codice("200")))
        Dim IDCod = CInt(Scalar("SELECT MAX(IDArtCodCassa) FROM Articolo_CodiciCassa"))
        Using E As New ArtEtichetteCodaStampa(F.DBParams)
            ' with a till code only that row changes, whatever IDArt says
            E.UpdNumEtichetteStampare(IDArt + 1000, 2, IDCod)
            E.UpdIDLayoutEtichettaStampare(IDArt + 1000, 9, IDCod)
            Dim Righe = Coda(E, IDArt)
            Assert.Single(Righe)
            Assert.Equal(IDCod, CInt(Righe(0)("IDArtCodCassa")))
            Assert.True(CBool(Righe(0)("FLEtichettaCodiceCassa")))
            Assert.Equal(9, CInt(Righe(0)("IDLayoutEtichettaStampare")))
            Assert.Equal(2.5D, CDec(Righe(0)("PrezzoVendIvato")))
            Assert.Equal(0, CInt(ArtCol(IDArt, "NumEtichetteStampare")))
            E.ResetFlagStampaEtichetteScaffaleCodiceCassa(IDCod)
            Assert.Empty(Coda(E, IDArt))
        End Using
    End Sub

    <Fact>
    Public Sub Etichette_ItemListOfferta()
        Exec("INSERT INTO GruppoArticoli (Codice, Descrizione) VALUES ('GO', 'Gruppo')")
        Dim IDGruppo = CInt(Scalar("SELECT MAX(IDGruppoArt) FROM GruppoArticoli"))
        Dim IDArt1 = NuovoArt(", NumEtichetteOfferta", ", 3")
        Dim IDArt2 = NuovoArt(", IDGruppoArt", ", " & IDGruppo), IDArt3 = NuovoArt(", IDGruppoArt", ", " & IDGruppo)
        Dim IDOff(2) As Integer
        For i = 0 To 2
            Exec("INSERT INTO OffertaTestata (Descrizione) VALUES ('Offerta')")
            IDOff(i) = CInt(Scalar("SELECT MAX(IDOffertaTestata) FROM OffertaTestata"))
        Next
        Exec(String.Format("INSERT INTO OffertaDettaglio (IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag, PrezzoVendIvato) VALUES ({0}, 2, {1}, 1.99)", IDOff(0), IDArt1))
        Exec(String.Format("INSERT INTO OffertaDettaglio (IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag, PrezzoVendIvato) VALUES ({0}, 3, {1}, 4.5)", IDOff(1), IDGruppo))
        Exec(String.Format("INSERT INTO OffertaDettaglio (IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag, PrezzoVendIvato) VALUES ({0}, 2, {1}, 9)", IDOff(2), IDArt1))
        Using E As New ArtEtichetteCodaStampa(F.DBParams)
            Assert.Null(E.ItemListOfferta(Nothing))
            Assert.Null(E.ItemListOfferta(New String() {}))
            Dim Tab = E.ItemListOfferta({IDOff(0).ToString(), IDOff(1).ToString()})
            Assert.Equal(3, Tab.Rows.Count)
            Dim Art1 = Tab.Select("IDArt = " & IDArt1)
            Assert.Single(Art1)
            Assert.Equal(1.99D, CDec(Art1(0)("PrezzoVendIvato")))
            Assert.Equal(3, CInt(Art1(0)("NumEtichetteStampare")))
            Assert.Equal(4.5D, CDec(Tab.Select("IDArt = " & IDArt3)(0)("PrezzoVendIvato")))
            Assert.Equal(1, CInt(Tab.Select("IDArt = " & IDArt2)(0)("NumEtichetteStampare")))
            Assert.Single(E.ItemListOfferta({IDOff(2).ToString()}).Rows)
        End Using
    End Sub

#End Region

End Class
