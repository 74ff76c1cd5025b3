Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer
Imports Xunit
Imports Art = Sydadex.Anag.Articoli.Articoli.Articolo
Imports R = Sydadex.Anag.Articoli.Articoli.CheckItemResult

' Articoli (src/Articoli.vb) against the stand-in: one test per job, then the rules they rest on.
Public Class ArticoliTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' One fixture is shared by every test in the class, so each test keeps to its own code prefix
    ''' and filters on that prefix.
    ''' </summary>
    Private ReadOnly _Fx As StandInFixture

    Public Sub New(Fx As StandInFixture)
        _Fx = Fx
    End Sub

    ''' <summary>
    ''' Each test gets a fresh Articoli on the fixture's connection parameters, and its Using block
    ''' disposes it.
    ''' </summary>
    Private Function Biz() As Articoli
        Return New Articoli(_Fx.DBParams)
    End Function

    ' Wider-system rows (stores, offers, codes of other families) have no call in Articoli: plain SQL.
    Private Sub AddCodCassa(IDArt As Integer, Codice As String, Optional UltimaVendita As String = Nothing)
        ' The values are formatted straight into the SQL text, so codes and dates must not contain
        ' quotes. CodTipo depends on the code's length: "2000777" (7 characters) gets 3,
        ' "8000000000024" (13) gets 1. A missing sale date is written as NULL.
        Sql(_Fx.DBParams, "INSERT INTO Articolo_CodiciCassa (IDArt, Codice, CodTipo, DataUltimaVendita) VALUES ({0}, '{1}', {2}, {3})", IDArt, Codice, If(Codice.Length = 7, 3, 1), If(UltimaVendita Is Nothing, "NULL", "'" & UltimaVendita & "'"))
    End Sub

    ' a look-up row (RepartoCassa, AliquotaIVA ...) and its ID
    Private Function AddLookup(Table As String, Cols As String, Values As String, IDCol As String) As Integer
        ' The new row's ID is read back as MAX of the ID column. This works only while inserts get
        ' increasing IDs and nothing else writes to the table at the same time.
        Sql(_Fx.DBParams, "INSERT INTO {0} ({1}) VALUES ({2})", Table, Cols, Values)
        Return CInt(Sql(_Fx.DBParams, "SELECT MAX({0}) FROM {1}", IDCol, Table))
    End Function

    ' an offer of the cluster in state 2 (confirmed)
    Private Function NewOfferta(IDClusterPrezzi As Integer) As Integer
        ' The offer is created with no DataInizio or DataFine; tests that need it active set the
        ' dates afterwards.
        Sql(_Fx.DBParams, "INSERT INTO OffertaTestata (IDClusterPrezzi, CodStato) VALUES ({0}, 2)", IDClusterPrezzi)
        Return CInt(Sql(_Fx.DBParams, "SELECT MAX(IDOffertaTestata) FROM OffertaTestata"))
    End Function

    Private Function NewArt(Codice As String, Optional Descrizione As String = Nothing) As Art
        ' Unit, VAT rate and department are set to ID 1 so that the required-field rules in
        ' CheckItem pass. When no description is given it becomes "Articolo " plus the code.
        Dim Item As New Art
        Item.SetDefault()
        Item.Codice = Codice
        Item.Descrizione = If(Descrizione, "Articolo " & Codice)
        Item.IDUnitaMisuraConf = 1
        Item.IDAliquotaIVA = 1
        Item.IDRepartoCassa = 1
        Return Item
    End Function

    ''' <summary>
    ''' The returned object already carries the ID and TimeStamp that AddItem filled in.
    ''' </summary>
    Private Function AddArt(BizArt As Articoli, Codice As String, Optional Descrizione As String = Nothing) As Art
        Dim Item As Art = NewArt(Codice, Descrizione)
        BizArt.AddItem(Item)
        Return Item
    End Function

    <Fact>
    Public Sub Crud_AddGetUpdDel_RoundTripWithViewColumns()
        ' The view takes DescrStato from this row, and a new article's state is expected to be
        ' Nuovo.
        Sql(_Fx.DBParams, "INSERT INTO Articolo_Stati (Codice, Descrizione) VALUES (1, 'Nuovo')")
        Using BizArt As Articoli = Biz()
            Dim Item As Art = NewArt("CRUD1")
            ' Real look-up rows are needed because the view columns DescrRepartoCassa,
            ' AliquotaIVA, SiglaUnitaMisura and CodUnitaMisura come from joins on these IDs.
            Item.IDRepartoCassa = AddLookup("RepartoCassa", "Codice, Descrizione", "'R1', 'Alimentari'", "IDRepartoCassa")
            Item.IDAliquotaIVA = AddLookup("AliquotaIVA", "Aliquota", "22", "IDAliquotaIVA")
            Item.IDUnitaMisuraConf = AddLookup("UnitaMisura", "Codice, Sigla", "'PZ', 'pz'", "IDUnitaMisura")
            Item.QtaConf = 1.25D
            Item.PrefissoLotto = "LT"
            Item.TabacchiCodArt = "T001"
            Item.OpzioniVendita_CodImpostaPrezzo = Articoli.OpzioniVendita_TipoImpostaPrezzo.Obbligata
            BizArt.AddItem(Item)
            Assert.True(Item.ID > 0)
            Assert.NotNull(Item.TimeStamp)

            Dim Got As Art = BizArt.GetItem(Item.ID)
            Assert.Equal(Item.ID, Got.ID)
            Assert.Equal("CRUD1", Got.Codice)
            Assert.Equal(Articolo_CodStato.Nuovo, Got.CodStato)
            Assert.Equal(1.25D, Got.QtaConf)
            Assert.Equal("LT", Got.PrefissoLotto)
            Assert.Equal(Articoli.OpzioniVendita_TipoImpostaPrezzo.Obbligata, Got.OpzioniVendita_CodImpostaPrezzo)
            Assert.Equal("Alimentari", Got.DescrRepartoCassa)
            Assert.Equal(22D, Got.AliquotaIVA)
            Assert.Equal("pz", Got.SiglaUnitaMisura)
            Assert.Equal("PZ", Got.CodUnitaMisura)
            Assert.Equal("Nuovo", Got.DescrStato)
            ' FLTabacchi is read back true once TabacchiCodArt has been set.
            Assert.True(Got.FLTabacchi)
            ' Nothing has yet given this article a bill of materials or an offer line, so both
            ' derived flags are false.
            Assert.False(Got.HasDiBa OrElse Got.InOfferta)
            Assert.Equal(CType(Item.TimeStamp, Byte()), CType(Got.TimeStamp, Byte()))

            Dim OldTS As Byte() = CType(Got.TimeStamp, Byte())
            Got.Descrizione = "Cambiata"
            BizArt.UpdItem(Got)
            ' UpdItem writes the new row version back into Got, which the DelItem below relies on.
            Assert.NotEqual(OldTS, CType(Got.TimeStamp, Byte()))
            Assert.Equal("Cambiata", BizArt.GetItem(Item.ID).Descrizione)

            BizArt.DelItem(Got)
            Assert.False(BizArt.ItemExist(Item.ID))
            Assert.Equal(-1, BizArt.GetItem(Item.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub GetItem_ComputedColumns_OfferBomStockLastCode()
        Using BizArt As Articoli = Biz()
            ' The group ID 88 matters: an offer line of entity type 3 on group 88 reaches this
            ' article through its group.
            Dim A As Art = NewArt("VC-1") : A.IDGruppoArt = 88
            BizArt.AddItem(A)
            AddCodCassa(A.ID, "8000000000024")
            AddCodCassa(A.ID, "2000777")
            ' A single bill-of-materials row is enough to make HasDiBa true.
            Sql(_Fx.DBParams, "INSERT INTO Articolo_DistintaBase (IDArt) VALUES ({0})", A.ID)
            ' Stock is summed over both stores. From the expected values, type 2 adds and type 1
            ' subtracts: Quantita 10 - 3 = 7 and QtaMisura 5 - 1.5 = 3.5.
            Sql(_Fx.DBParams, "INSERT INTO Articolo_PuntoVendita_Movimenti (IDPV, IDArt, CodTipo, Data, Quantita, QtaMisura) VALUES (1, {0}, 2, '2024-01-01 00:00:00.000', 10, 5)", A.ID)
            Sql(_Fx.DBParams, "INSERT INTO Articolo_PuntoVendita_Movimenti (IDPV, IDArt, CodTipo, Data, Quantita, QtaMisura) VALUES (2, {0}, 1, '2024-01-02 00:00:00.000', 3, 1.5)", A.ID)
            Dim T As Integer = NewOfferta(1)
            Sql(_Fx.DBParams, "INSERT INTO OffertaDettaglio (IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag) VALUES ({0}, 3, 88)", T)
            ' The offer is confirmed but has no dates yet, so the article is not yet reported as
            ' on offer.
            Assert.False(BizArt.GetItem(A.ID).InOfferta)
            Sql(_Fx.DBParams, "UPDATE OffertaTestata SET DataInizio = '2000-01-01 00:00:00.000', DataFine = '2099-12-31 00:00:00.000' WHERE IDOffertaTestata = {0}", T)

            Dim Got As Art = BizArt.GetItem(A.ID)
            Assert.True(Got.InOfferta AndAlso Got.HasDiBa)
            ' UltimoCodiceCassa is the code added last, "2000777", not the 13-digit one added
            ' before it.
            Assert.Equal("2000777", Got.UltimoCodiceCassa)
            ' Passing Nothing as the column list returns every view column, including the stock
            ' totals.
            Dim Row As DataRow = BizArt.ItemList(Nothing, "IDArt = " & A.ID).Rows(0)
            Assert.Equal(7D, CDec(Row("QtaGiacenza")))
            Assert.Equal(3.5D, CDec(Row("QtaMisuraGiacenza")))
        End Using
    End Sub

    <Fact>
    Public Sub Crud_StaleTimeStamp_UpdAndDelRaise()
        Using BizArt As Articoli = Biz()
            Dim Item As Art = AddArt(BizArt, "CONC1")
            ' Other is a separate object read from the database. Updating it changes the row
            ' version and leaves Item holding the old one.
            Dim Other As Art = BizArt.GetItem(Item.ID)
            Other.Descrizione = "primo"
            BizArt.UpdItem(Other)

            Item.Descrizione = "secondo"
            Assert.Throws(Of SqlException)(Sub() BizArt.UpdItem(Item))
            Assert.Throws(Of SqlException)(Sub() BizArt.DelItem(Item))
            Assert.Equal("primo", BizArt.GetItem(Item.ID).Descrizione)
        End Using
    End Sub

    <Fact>
    Public Sub CheckItem_RulesInOrder()
        Using BizArt As Articoli = Biz()
            ' With this third argument CheckItem does not require a category; the final-rules step
            ' below passes True to show the difference.
            Dim Chk As Func(Of Art, R) = Function(X) BizArt.CheckItem(X, True, False)
            AddArt(BizArt, "DUP1")
            ' The rules are checked in a fixed order. From the lot settings onward one item is
            ' carried forward, and each fix exposes the next rule that fails.
            Dim It As Art = NewArt("")
            Assert.Equal(R.CodiceObbligatorio, Chk(It))
            It = NewArt("DUP1")
            Assert.Equal(R.CodiceNonUnivoco, Chk(It))
            ' Blanks around the code are ignored by the uniqueness check, so " DUP1 " still
            ' clashes.
            It = NewArt(" DUP1 ")
            Assert.Equal(R.CodiceNonUnivoco, Chk(It))
            ' the article itself does not clash with its own code
            It = BizArt.GetItem(BizArt.GetItemID("DUP1"))
            Assert.Equal(R.OK, Chk(It))

            It = NewArt("CHK1") : It.Descrizione = ""
            Assert.Equal(R.DescrizioneObbligatoria, Chk(It))
            It = NewArt("CHK1") : It.IDUnitaMisuraConf = -1
            Assert.Equal(R.UnitaMisuraConfezioneObbligatoria, Chk(It))
            It = NewArt("CHK1") : It.IDAliquotaIVA = -1
            Assert.Equal(R.AliquotaIVAObbligatoria, Chk(It))
            It = NewArt("CHK1") : It.IDRepartoCassa = -1
            Assert.Equal(R.RepartoCassaObbligatorio, Chk(It))
            It = NewArt("CHK1")
            Assert.Equal(R.OK, Chk(It))
            Assert.Equal(R.CategoriaObbligatoria, BizArt.CheckItem(It, True, True))
            It.FLAbilitaGestLotti = True
            ' Enabling lot management makes the lot storage days required, first
            ' GGConservazioneLotto and then GGConservazioneLottoATM.
            Assert.Equal(R.GGConservazioneLottoZero, Chk(It))
            It.GGConservazioneLotto = 3
            Assert.Equal(R.GGConservazioneLottoATMZero, Chk(It))
            It.GGConservazioneLottoATM = 2
            ' A variant article with the default variant type is rejected with
            ' HoReCaTipoVarianteErrato.
            It.HoReCaCodTipoArt = Articolo_HoReCaTipoArt.Variante
            Assert.Equal(R.HoReCaTipoVarianteErrato, Chk(It))
            It.HoReCaCodTipoVariante = Articoli.HoReCaTipoVar.Standard
            ' The body-measure movement flag and the B2B stock constraint cannot both be on.
            It.FLArtMovMisuraCorpo = True : It.PortaleB2B_FLOrdVincoloGiac = True
            Assert.Equal(R.PortaleB2B_ArtMovMisuraCorpo_VincoloGiacNonAttivabile, Chk(It))
        End Using
    End Sub

    <Fact>
    Public Sub Lookups_ByCodeTobaccoAndID()
        Using BizArt As Articoli = Biz()
            Dim A As Art = NewArt("LK1")
            A.TabacchiCodArt = "TB9" : A.TabacchiCodArtForn = "F9"
            A.IDRepartoCassa = 7
            BizArt.AddItem(A)
            Dim V As Art = NewArt("LK2")
            V.HoReCaCodTipoArt = Articolo_HoReCaTipoArt.Variante : V.HoReCaCodTipoVariante = Articoli.HoReCaTipoVar.Standard
            BizArt.AddItem(V)

            Assert.True(BizArt.ItemExist(A.ID))
            Assert.Equal(A.ID, BizArt.GetItemID("LK1"))
            ' The lookup ignores case and trailing blanks.
            Assert.Equal(A.ID, BizArt.GetItemID("lk1 "))     ' case and trailing blanks do not count
            Assert.Equal(-1, BizArt.GetItemID("NOPE"))
            ' An empty code gives -1, the same as an unknown code.
            Assert.Equal(-1, BizArt.GetItemID(""))
            Assert.Equal(A.ID, BizArt.Tabacchi_GetItemID("TB9"))
            ' When a supplier code is given it must match as well, so "F0" finds nothing.
            Assert.Equal(A.ID, BizArt.Tabacchi_GetItemID("TB9", "F9"))
            Assert.Equal(-1, BizArt.Tabacchi_GetItemID("TB9", "F0"))
            Assert.Equal("LK1", BizArt.GetItemCode(A.ID))
            Assert.Equal(7, BizArt.GetItemIDRepartoCassa(A.ID))
            Assert.Equal(-1, BizArt.GetItemIDRepartoCassa(999999))
            ' An article that is not a variant has variant number 0, as a Short.
            Assert.Equal(0S, BizArt.GetItemHoReCaCodeVariante(A.ID))
            ' a variant gets a variant number from uspInsArt
            Assert.True(BizArt.GetItemHoReCaCodeVariante(V.ID) > 0)
        End Using
    End Sub

    <Fact>
    Public Sub Lookups_VatLastSaleAndBomPairing()
        Using BizArt As Articoli = Biz()
            Dim A As Art = NewArt("LK10")
            A.IDAliquotaIVA = AddLookup("AliquotaIVA", "Aliquota", "10", "IDAliquotaIVA")
            BizArt.AddItem(A)
            Assert.Equal(10D, BizArt.GetAliquotaIVA(A.ID))
            ' An article with no POS sale date reports 1 January 1900.
            Assert.Equal(#1/1/1900#, BizArt.GetDataUltimaVenditaCasse(A.ID))

            AddCodCassa(A.ID, "2000101", "2024-03-05 10:00:00.000")
            AddCodCassa(A.ID, "2000102", "2024-06-07 18:30:00.000")
            ' The latest sale across all the article's POS codes is returned: 7 June 18:30 beats 5
            ' March.
            Assert.Equal(#6/7/2024 6:30:00 PM#, BizArt.GetDataUltimaVenditaCasse(A.ID))

            ' Before any composition rows exist the result is -1.
            Assert.Equal(-1, BizArt.GetIDUltimoAbbinamentoCompDistintaBase(1, A.ID))
            For Riga As Integer = 1 To 2
                Sql(_Fx.DBParams, "INSERT INTO Articolo_PuntoVendita_HoReCaArtComposto (IDPV, IDArt, CodSottoMenu, NumRiga, CodTipoEntitaAnag, IDEntitaAnag) VALUES (1, {0}, 1, {1}, 1, {2})", A.ID, Riga, 500 + Riga)
            Next
            ' Of the two rows for store 1, entity 502 (NumRiga 2) is returned. Store 2 has no rows
            ' and gives -1.
            Assert.Equal(502, BizArt.GetIDUltimoAbbinamentoCompDistintaBase(1, A.ID))
            Assert.Equal(-1, BizArt.GetIDUltimoAbbinamentoCompDistintaBase(2, A.ID))
        End Using
    End Sub

    <Fact>
    Public Sub GetIDArtByAllCode_OwnPosScaleAndSupplierCodes()
        Using BizArt As Articoli = Biz()
            Dim A As Art = AddArt(BizArt, "AC-100")
            Dim B As Art = AddArt(BizArt, "AC-200")
            Dim C As Art = AddArt(BizArt, "XX-300")
            AddCodCassa(B.ID, "8001112223334")
            Sql(_Fx.DBParams, "INSERT INTO Articolo_CodiciBilancia (IDArt, IDBancoBilancia, Codice) VALUES ({0}, 1, '4455')", C.ID)
            Sql(_Fx.DBParams, "INSERT INTO Fornitore_Articoli (IDFornitore, IDArt, CodArtForn) VALUES (1, {0}, 'FZ-77')", A.ID)

            ' The result is an array of IDs as strings. Each search below reaches its article
            ' through a different code family: own code, POS code, scale code, supplier code.
            Assert.Equal({A.ID.ToString}, BizArt.GetIDArtByAllCode("AC-100"))
            Assert.Equal({B.ID.ToString}, BizArt.GetIDArtByAllCode("8001112223334"))
            Assert.Equal({C.ID.ToString}, BizArt.GetIDArtByAllCode("4455"))
            ' The supplier code matches once the surrounding blanks are trimmed.
            Assert.Equal({A.ID.ToString}, BizArt.GetIDArtByAllCode(" FZ-77 "))
            ' "*" acts as a wildcard. It matches both AC- articles, returned in A, B order, and
            ' not XX-300.
            Assert.Equal({A.ID.ToString, B.ID.ToString}, BizArt.GetIDArtByAllCode("AC-*"))
            Assert.Empty(BizArt.GetIDArtByAllCode("NESSUNO"))
        End Using
    End Sub

    <Fact>
    Public Sub Lists_ItemListIDsCountSchema()
        Using BizArt As Articoli = Biz()
            Dim B As Art = AddArt(BizArt, "LS-B", "Beta")
            Dim A As Art = AddArt(BizArt, "LS-A", "Alfa")

            ' The arguments are the column list, filter and sort. Because IDArt is among the
            ' columns, the table gets it as its primary key, so Rows.Find works.
            Dim Dt As DataTable = BizArt.ItemList(New String() {"IDArt", "Codice", "DescrRepartoCassa"}, "Codice LIKE 'LS-%'", "Codice")
            Assert.Equal(2, Dt.Rows.Count)
            Assert.Equal("LS-A", CStr(Dt.Rows(0)("Codice")))
            Assert.Equal("IDArt", Dt.PrimaryKey.Single.ColumnName)
            Assert.NotNull(Dt.Rows.Find(B.ID))
            Assert.True(BizArt.ItemList(Nothing, "Codice = 'LS-A'").Columns.Contains("FLInOfferta"))
            ' When IDArt is left out of the columns, no primary key is set.
            Dim SenzaChiave As DataTable = BizArt.ItemList(New String() {"Codice", "Descrizione"}, "IDArt = " & A.ID, Nothing)
            Assert.Equal(1, SenzaChiave.Rows.Count) : Assert.Equal("Alfa", CStr(SenzaChiave.Rows(0)("Descrizione")))
            Assert.Empty(SenzaChiave.PrimaryKey)

            ' Sorting by Descrizione DESC puts "Beta" (B) before "Alfa" (A).
            Assert.Equal(New Collection(Of Integer)({B.ID, A.ID}), BizArt.GetItemIDs("Codice LIKE 'LS-%'", "Descrizione DESC"))
            Assert.Equal(2, BizArt.Count("Codice LIKE 'LS-%'"))

            Dim Schema As DataTable = BizArt.ItemListSchema()
            ' The schema is an empty table, but it already has its column types and the IDArt key.
            Assert.Equal(0, Schema.Rows.Count)
            Assert.Equal("IDArt", Schema.PrimaryKey.Single.ColumnName)
            Assert.Equal(GetType(Decimal), Schema.Columns("QtaGiacenza").DataType)
        End Using
    End Sub

    <Fact>
    Public Sub Lists_SelectionWithSupplierAndHoReCaStore()
        Using BizArt As Articoli = Biz()
            Dim A As Art = AddArt(BizArt, "SEL-1")
            Dim B As Art = AddArt(BizArt, "SEL-2")
            Sql(_Fx.DBParams, "INSERT INTO Fornitore_Articoli (IDFornitore, IDArt, CodArtForn) VALUES (42, {0}, 'S1')", B.ID)
            Sql(_Fx.DBParams, "INSERT INTO Articolo_PuntoVendita_HoReCa (IDPV, IDArt, FLAttivo) VALUES (9, {0}, 1)", A.ID)

            Const F As String = "Codice LIKE 'SEL-%'"
            ' The optional arguments are supplier ID, store ID, columns, filter and sort, in that
            ' order.
            Assert.Equal(2, BizArt.SelectionItemList(, , , F, "Codice").Rows.Count)
            ' Column names are qualified with the view name; with supplier 42 only B, which that
            ' supplier has, comes back.
            Dim Forn As DataTable = BizArt.SelectionItemList(42, , New String() {"viewElencoArticoli.IDArt", "Codice"}, F)
            Assert.Equal(1, Forn.Rows.Count)
            Assert.Equal(B.ID, CInt(Forn.Rows(0)("IDArt")))
            ' Store 9's HoReCa data is joined without dropping articles: SEL-1 shows its active
            ' flag, and SEL-2, which has no row there, gets DBNull.
            Dim HoReCa As DataTable = BizArt.SelectionItemList(, 9, New String() {"Codice", "viewArticolo_PuntoVendita_HoReCa.FLAttivo"}, F, "Codice")
            Assert.Equal(2, HoReCa.Rows.Count)
            Assert.True(CBool(HoReCa.Rows(0)("FLAttivo")))
            Assert.True(IsDBNull(HoReCa.Rows(1)("FLAttivo")))
        End Using
    End Sub

    <Fact>
    Public Sub Lists_VarOfferte_ArticlesAndGroupsOfChangedLines()
        Using BizArt As Articoli = Biz()
            Dim A As Art = AddArt(BizArt, "VO-1")
            Dim G As Art = NewArt("VO-2") : G.IDGruppoArt = 77
            BizArt.AddItem(G)
            Dim T As Integer = NewOfferta(1)
            ' Lines marked as changed select articles: A directly (type 2) and G through group 77
            ' (type 3). G's own line is unchanged, yet G still appears through its group.
            Sql(_Fx.DBParams, "INSERT INTO OffertaDettaglio (IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag, FLVariato) VALUES ({0}, 2, {1}, 1)", T, A.ID)
            Sql(_Fx.DBParams, "INSERT INTO OffertaDettaglio (IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag, FLVariato) VALUES ({0}, 3, 77, 1)", T)
            Sql(_Fx.DBParams, "INSERT INTO OffertaDettaglio (IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag, FLVariato) VALUES ({0}, 2, {1}, 0)", T, G.ID)

            Dim Dt As DataTable = BizArt.ItemListVarOfferte()
            Assert.Equal(2, Dt.Select(String.Format("IDArt IN ({0},{1})", A.ID, G.ID)).Length)
            ' The result is keyed on two columns.
            Assert.Equal(2, Dt.PrimaryKey.Length)
        End Using
    End Sub

    <Fact>
    Public Sub Paging_ByCodeAndByDescription()
        Using BizArt As Articoli = Biz()
            Dim Ids As New List(Of String)
            For I As Integer = 1 To 5
                ' Descriptions run opposite to codes: PG-1 gets "Pagina 5" and PG-5 gets "Pagina
                ' 1", so the two sort orders give different pages.
                Ids.Add(AddArt(BizArt, "PG-" & I, "Pagina " & (6 - I)).ID.ToString)
            Next
            Const F As String = "Codice LIKE 'PG-%'"
            ' Pages are rounded up: 5 rows in pages of 2 make 3 pages, in pages of 5 make 1, and 0
            ' rows make 0 pages.
            Assert.Equal(3, BizArt.GetPageCount(2, F))
            Assert.Equal(1, BizArt.GetPageCount(5, F))
            Assert.Equal(0, BizArt.GetPageCount(5, "Codice = 'nessuno'"))
            ' The page number starts at 1, so page 2 of size 2 by code holds PG-3 and PG-4. By
            ' description, page 1 holds "Pagina 1" (PG-5) and "Pagina 2" (PG-4).
            Assert.Equal({Ids(2), Ids(3)}, BizArt.GetPageIDs(2, 2, F))
            Assert.Equal({Ids(4), Ids(3)}, BizArt.GetPageIDs(1, 2, F, Articoli.TipoOrdinamentoElencoPaginato.Descrizione))
            ' A page past the last one comes back empty.
            Assert.Empty(BizArt.GetPageIDs(4, 2, F))
        End Using
    End Sub

    <Fact>
    Public Sub TPTouch_ItemList_CodePatternAndDescription()
        Using BizArt As Articoli = Biz()
            Dim A As Art = AddArt(BizArt, "TP-10", "Caffe espresso")
            Dim B As Art = AddArt(BizArt, "TP-20", "Cornetto vuoto")
            ' Cluster 5 has two prices for A; the last argument of TPTouch_ItemList picks which
            ' one is returned as PrezzoVendIvato (1 gives 1.1, 2 gives 0.9).
            Sql(_Fx.DBParams, "INSERT INTO Articolo_PrezzoVendCluster (IDClusterPrezzi, IDArt, PrezzoVendIvato, PrezzoVendIvato2) VALUES (5, {0}, 1.1, 0.9)", A.ID)
            AddCodCassa(B.ID, "2000555")

            Dim Dt As DataTable = BizArt.TPTouch_ItemList("TP-10", 5, 1)
            Assert.Equal(1, Dt.Rows.Count)
            Assert.Equal(A.ID, CInt(Dt.Rows(0)("IDArt")))
            Assert.Equal(1.1D, CDec(Dt.Rows(0)("PrezzoVendIvato")))
            Assert.Equal(0.9D, CDec(BizArt.TPTouch_ItemList("TP-10", 5, 2).Rows(0)("PrezzoVendIvato")))
            ' The search text is read in several ways: "*" acts as a code wildcard, a leading "?"
            ' searches descriptions ("vuot" finds "Cornetto vuoto"), and a POS code finds its
            ' article.
            Assert.Equal(2, BizArt.TPTouch_ItemList("TP-*", 5, 1).Rows.Count)
            Assert.Equal(B.ID, CInt(BizArt.TPTouch_ItemList("?vuot", 5, 1).Rows(0)("IDArt")))
            Assert.Equal(B.ID, CInt(BizArt.TPTouch_ItemList("2000555", 5, 1).Rows(0)("IDArt")))
        End Using
    End Sub

    <Fact>
    Public Sub Status_ResetAndSetArtStatus()
        Using BizArt As Articoli = Biz()
            Dim A As Art = AddArt(BizArt, "ST-1")
            Assert.Equal(Articolo_CodStato.Nuovo, BizArt.GetItem(A.ID).CodStato)
            ' CheckCodStatoZero: only an article in state 0 (closed) changes
            BizArt.SetArtStatus(A.ID, Articolo_CodStato.Aperto, True)
            Assert.Equal(Articolo_CodStato.Nuovo, BizArt.GetItem(A.ID).CodStato)
            BizArt.ResetCodStato(A.ID)
            Assert.Equal(Articolo_CodStato.Chiuso, BizArt.GetItem(A.ID).CodStato)
            BizArt.SetArtStatus(A.ID, Articolo_CodStato.Aperto, True)
            Assert.Equal(Articolo_CodStato.Aperto, BizArt.GetItem(A.ID).CodStato)
            ' Without the check flag the state is set whatever it was before.
            BizArt.SetArtStatus(A.ID, Articolo_CodStato.Nuovo)
            Assert.Equal(Articolo_CodStato.Nuovo, BizArt.GetItem(A.ID).CodStato)
        End Using
    End Sub

    <Fact>
    Public Sub Status_InitialLoads_ECRWithStoreOffersAndScale()
        Using BizArt As Articoli = Biz()
            Dim WithCode As Art = AddArt(BizArt, "IL-1")
            Dim NoCode As Art = AddArt(BizArt, "IL-2")
            Dim OnScale As Art = AddArt(BizArt, "IL-3")
            AddCodCassa(WithCode.ID, "8000000000017")
            Sql(_Fx.DBParams, "INSERT INTO Articolo_CodiciBilancia (IDArt, IDBancoBilancia, Codice) VALUES ({0}, 1, '9911')", OnScale.ID)
            ' The store belongs to cluster Cl. Only the offer on that cluster is expected to move
            ' from state 2 to 3; the offer on cluster -5 stays at 2.
            Dim Cl As Integer = AddLookup("ClusterPrezzi", "Codice", "'C8'", "IDClusterPrezzi")
            Dim PV As Integer = AddLookup("PuntoVendita", "Codice, IDClusterPrezzi", "'PV8', " & Cl, "IDPV")
            Dim OffPV As Integer = NewOfferta(Cl)
            Dim OffAltro As Integer = NewOfferta(-5)

            BizArt.SetAllArticleStatusForECRInitialLoad(New Collection(Of Integer)({PV}))
            ' For the POS initial load, only articles with a POS code move to In_TBC; the article
            ' without one stays Nuovo.
            Assert.Equal(Articolo_CodStato.In_TBC, BizArt.GetItem(WithCode.ID).CodStato)
            Assert.Equal(Articolo_CodStato.Nuovo, BizArt.GetItem(NoCode.ID).CodStato)
            Assert.Equal(3, CInt(Sql(_Fx.DBParams, "SELECT CodStato FROM OffertaTestata WHERE IDOffertaTestata = " & OffPV)))
            Assert.Equal(2, CInt(Sql(_Fx.DBParams, "SELECT CodStato FROM OffertaTestata WHERE IDOffertaTestata = " & OffAltro)))

            ' The scale load moves articles that have a scale code, and the code-less article is
            ' still untouched.
            BizArt.SetAllArticleStatusForScaleInitialLoad()
            Assert.Equal(Articolo_CodStato.In_TBC, BizArt.GetItem(OnScale.ID).CodStato)
            Assert.Equal(Articolo_CodStato.Nuovo, BizArt.GetItem(NoCode.ID).CodStato)
        End Using
    End Sub

    <Fact>
    Public Sub FlagsAndItem2DataRow()
        Using BizArt As Articoli = Biz()
            Dim A As Art = NewArt("FL-1") : A.FLImgToEComm = True
            A.IDUnitaMisuraConf = AddLookup("UnitaMisura", "Codice, Sigla", "'KG', 'kg'", "IDUnitaMisura")
            BizArt.AddItem(A)
            Assert.True(BizArt.GetItem(A.ID).FLImgToEComm)
            BizArt.ResetFLImgTOEComm(A.ID)
            Assert.False(BizArt.GetItem(A.ID).FLImgToEComm)

            ' The preferred-stock flag is read through Count with a filter on the view.
            Dim F As String = String.Format("IDArt = {0} AND FLArtGiacPV_Preferito = 1", A.ID)
            BizArt.SetFLArtGiacPV_Preferito(A.ID, True)
            Assert.Equal(1, BizArt.Count(F))
            BizArt.SetFLArtGiacPV_Preferito(A.ID, False)
            Assert.Equal(0, BizArt.Count(F))

            ' Item2DataRow into a new row of ItemListSchema, the unit looked up in the caller's table
            Dim UM As New DataTable
            UM.Columns.Add("IDUnitaMisura", GetType(Integer)) : UM.Columns.Add("Codice") : UM.Columns.Add("Sigla")
            UM.PrimaryKey = {UM.Columns(0)} : UM.Rows.Add(A.IDUnitaMisuraConf, "KG", "kg")
            Dim Dt As DataTable = BizArt.ItemListSchema()
            Dim Row As DataRow = Dt.NewRow()
            ' Item2DataRow is called on the class and fills a detached row; the row must be added
            ' to Dt before Rows.Find can see it.
            Articoli.Item2DataRow(BizArt.GetItem(A.ID), Row, UM)
            Dt.Rows.Add(Row)
            Assert.Equal("FL-1", CStr(Dt.Rows.Find(A.ID)("Codice")))
            Assert.Equal("kg", CStr(Row("UnitaMisuraConf")))
            Assert.Equal(CShort(Articolo_CodStato.Nuovo), CShort(Row("CodStato")))
            ' An article with no stock movements gets a stock quantity of 0, not DBNull.
            Assert.Equal(0D, CDec(Row("QtaGiacenza")))
        End Using
    End Sub

End Class
