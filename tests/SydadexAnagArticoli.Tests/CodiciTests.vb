Imports System.Data.SqlClient
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base.Enumerati
Imports Xunit
Imports Tipo = Sydadex.Base.Enumerati.ArtCodiceCassa_Tipo
Imports Esito = Sydadex.Base.Enumerati.ArtCodiceCassa_CheckItemResult
Imports EsitoBil = Sydadex.Anag.Articoli.ArtCodiciBilancia.CheckItemResult

''' <summary>ArtCodiciCassa (POS codes) and ArtCodiciBilancia (scale codes) against the SQL Server stand-in.</summary>
Public Class CodiciTests
    Implements IClassFixture(Of StandInFixture)

    Implements IDisposable

    ''' <summary>
    ''' The fixture comes from xUnit's IClassFixture, so one instance and its DBParams are shared by
    ''' every test in this class, while the class itself is built again for each test.
    ''' </summary>
    Private ReadOnly DB As StandInFixture
    ''' <summary>
    ''' These two accessors are created in the constructor and disposed in Dispose for each test, so
    ''' no test sees another's instance.
    ''' </summary>
    Private ReadOnly Cas As ArtCodiciCassa
    Private ReadOnly Bil As ArtCodiciBilancia

    ''' <summary>
    ''' xUnit passes the shared fixture to each new instance, and the two code accessors are opened
    ''' on its connection parameters.
    ''' </summary>
    Public Sub New(Fixture As StandInFixture)
        DB = Fixture
        Cas = New ArtCodiciCassa(DB.DBParams)
        Bil = New ArtCodiciBilancia(DB.DBParams)
    End Sub

    ''' <summary>
    ''' xUnit calls this after each test, so the accessors opened in the constructor are released
    ''' even when an assertion fails.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Cas.Dispose()
        Bil.Dispose()
    End Sub

#Region "Dati di prova"
    ''' <summary>
    ''' Inserts an article through Articoli and returns the ID it was given. That ID is read from
    ''' Item after AddItem, so the call is what fills it. IDGruppoArt stays -1 unless a test groups
    ''' the article.
    ''' </summary>
    Private Function NuovoArticolo(Codice As String, Optional IDGruppoArt As Integer = -1) As Integer
        Using Art As New Articoli(DB.DBParams)
            Dim Item As New Articoli.Articolo
            Item.SetDefault()
            ' The description is built from the code, which is why later lookups can assert
            ' "Articolo " followed by the article code.
            Item.Codice = Codice : Item.Descrizione = "Articolo " & Codice : Item.IDGruppoArt = IDGruppoArt
            Art.AddItem(Item)
            Return Item.ID
        End Using
    End Function

    ''' <summary>
    ''' Builds an unsaved POS code that is already Attivo. Tests that only call CheckItem pass -1 as
    ''' IDArt because no article row is needed there.
    ''' </summary>
    Private Shared Function NuovoCodCassa(IDArt As Integer, Codice As String, CodTipo As Tipo) As ArtCodiciCassa.ArtCodiceCassa
        Dim Item As New ArtCodiciCassa.ArtCodiceCassa
        Item.SetDefault()
        Item.IDArt = IDArt : Item.Codice = Codice : Item.CodTipo = CodTipo : Item.CodStato = ArtCodiceCassa_Stato.Attivo
        Return Item
    End Function

    ''' <summary>
    ''' Builds an unsaved scale code for one scale counter. Its description is "PLU " followed by
    ''' the code.
    ''' </summary>
    Private Shared Function NuovoCodBilancia(IDArt As Integer, Codice As String, IDBanco As Integer) As ArtCodiciBilancia.ArtCodiceBilancia
        Dim Item As New ArtCodiciBilancia.ArtCodiceBilancia
        Item.SetDefault()
        Item.IDArt = IDArt : Item.Codice = Codice : Item.IDBancoBilancia = IDBanco : Item.Descrizione = "PLU " & Codice
        Return Item
    End Function

    ''' <summary>
    ''' Sorts the code strings so that assertions on lists do not depend on the row order the query
    ''' returns.
    ''' </summary>
    Private Shared Function Codici(DT As DataTable) As String()
        Return DT.Rows.Cast(Of DataRow).Select(Function(R) R("Codice").ToString).OrderBy(Function(C) C).ToArray()
    End Function

    ''' <summary>
    ''' Arguments alternate code and description, so an odd count makes Righe(i + 1) run past the
    ''' end.
    ''' </summary>
    Private Shared Function Lookup(ParamArray Righe() As Object) As DataTable
        Dim DT As New DataTable
        ' Codice is typed Short so that it compares with the short enum codes (1S, 2S) the tests
        ' pass in.
        DT.Columns.Add("Codice", GetType(Short))
        DT.Columns.Add("Descrizione", GetType(String))
        For i As Integer = 0 To Righe.Length - 1 Step 2
            DT.Rows.Add(Righe(i), Righe(i + 1))
        Next
        Return DT
    End Function
#End Region

#Region "Codici cassa"
    <Fact>
    Public Sub CodiciCassa_AddGetUpdDel()
        Dim IDArt = NuovoArticolo("CC-ART1")
        Dim Item = NuovoCodCassa(IDArt, "CC-0001", Tipo.Altro)
        Item.Prezzo = 1.25D : Item.NumEtichetteStampare = 3
        ' AddItem fills Item.ID and the insert timestamp. Both are used later to show that an
        ' outdated copy is refused.
        Cas.AddItem(Item)
        Assert.True(Item.ID > 0)

        Dim Letto = Cas.GetItem("CC-0001")
        Assert.Equal(IDArt, Letto.IDArt)
        Assert.Equal(1.25D, Letto.Prezzo)
        Assert.Equal(CByte(3), Letto.NumEtichetteStampare)
        Assert.Equal("Articolo CC-ART1", Letto.DescrArt)
        ' A code that has never been sold reads back with 1/1/1900 rather than an empty date.
        Assert.Equal(#1/1/1900#, Letto.DataUltimaVendita)
        ' An unknown code gives an item with ID -1, not Nothing, so callers test the ID.
        Assert.Equal(-1, Cas.GetItem("CC-NONE").ID)

        ' IDCategoriaTessFid is the parameter named without "@" in uspUpdArtCodCassa
        Letto.Descrizione = "variato" : Letto.IDCategoriaTessFid = 7
        Cas.UpdItem(Letto)
        ' Reads again by ID rather than by code, covering the other GetItem overload.
        Dim Riletto = Cas.GetItem(Item.ID)
        Assert.Equal("variato", Riletto.Descrizione)
        Assert.Equal(7, Riletto.IDCategoriaTessFid)

        ' Item still holds the timestamp of the insert
        Assert.Throws(Of SqlException)(Sub() Cas.UpdItem(Item))
        ' DelItem checks the timestamp as well, so the outdated copy cannot delete the row either.
        Assert.Throws(Of SqlException)(Sub() Cas.DelItem(Item))
        Cas.DelItem(Riletto)
        ' Once the row is gone, a read by ID falls back to the ID -1 item.
        Assert.Equal(-1, Cas.GetItem(Item.ID).ID)
        ' the newest ID is not given again after a delete
        Dim Nuovo = NuovoCodCassa(IDArt, "CC-0002", Tipo.Altro)
        Cas.AddItem(Nuovo)
        Assert.True(Nuovo.ID > Item.ID)
    End Sub

    <Fact>
    Public Sub CodiciCassa_LookUps_ResetCodStato_UpdItemIDArt()
        Dim IDArt1 = NuovoArticolo("CL-ART1")
        Dim IDArt2 = NuovoArticolo("CL-ART2")
        Dim Ean = NuovoCodCassa(IDArt1, "8001234567899", Tipo.EAN)
        Cas.AddItem(Ean)
        ' GetItemCodArt gives the article's code, and String.Empty when the POS code is unknown.
        Assert.Equal("CL-ART1", Cas.GetItemCodArt("8001234567899"))
        Assert.Equal(String.Empty, Cas.GetItemCodArt("CL-NONE"))
        Assert.Equal(IDArt1, Cas.GetItemIDArt("8001234567899"))
        Assert.Equal(-1, Cas.GetItemIDArt("CL-NONE"))
        ' An empty code is treated like an unknown one and yields -1.
        Assert.Equal(-1, Cas.GetItemIDArt(""))
        Assert.Equal(IDArt1, Cas.GetItemIDArt(Ean.ID))
        ' The overload taking a POS code ID also answers -1 for an ID that does not exist.
        Assert.Equal(-1, Cas.GetItemIDArt(-5))

        ' the newest code of a POS type wins; PLUBase and TicketFid codes never count
        Assert.Equal(Ean.ID, Cas.GetLastItemID(IDArt1))
        ' Each pause makes the following insert clearly newer, so GetLastItemID can tell the codes
        ' apart by recency.
        Threading.Thread.Sleep(20)
        Dim Negozio = NuovoCodCassa(IDArt1, "212345", Tipo.PLUNegozio)
        Cas.AddItem(Negozio)
        Threading.Thread.Sleep(20)
        ' The PLUBase code is inserted last, yet the next assertion still expects the PLUNegozio
        ' code.
        Cas.AddItem(NuovoCodCassa(IDArt1, "77", Tipo.PLUBase))
        Assert.Equal(Negozio.ID, Cas.GetLastItemID(IDArt1))
        ' An article with no POS codes gives -1.
        Assert.Equal(-1, Cas.GetLastItemID(IDArt2))

        ' Only the given code drops to NonDefinito. The other code of the same article stays
        ' Attivo.
        Cas.ResetCodStato(Ean.ID)
        Assert.Equal(ArtCodiceCassa_Stato.NonDefinito, Cas.GetItem(Ean.ID).CodStato)
        Assert.Equal(ArtCodiceCassa_Stato.Attivo, Cas.GetItem(Negozio.ID).CodStato)

        ' Moving the code to another article changes both lookups. The same EAN now resolves to
        ' CL-ART2.
        Cas.UpdItemIDArt(Ean.ID, IDArt2)
        Assert.Equal(IDArt2, Cas.GetItemIDArt(Ean.ID))
        Assert.Equal("CL-ART2", Cas.GetItemCodArt("8001234567899"))
    End Sub

    <Theory>
    <InlineData("ABC", Tipo.Altro)>
    <InlineData("212345", Tipo.PLUNegozio)>
    <InlineData("112345", Tipo.PLUBase)>
    <InlineData("1234567", Tipo.Altro)>
    <InlineData("96385074", Tipo.EAN)>
    <InlineData("10012345678902", Tipo.EANCartone)>
    Public Sub GetTipoArtCodiceCassa_Classifies(Codice As String, Atteso As Tipo)
        ' The cases show the expected rules. Six digits starting with 2 is PLUNegozio. Six digits
        ' starting with 1 is PLUBase. Seven digits is Altro. Eight digits is EAN, and "96385074"
        ' passes the EAN-8 check digit: 9·3+6+3·3+8+5·3+0+7·3=86, giving 4. Fourteen digits is
        ' EANCartone.
        Assert.Equal(Atteso, Cas.GetTipoArtCodiceCassa(Codice))
    End Sub

    <Theory>
    <InlineData("", Tipo.EAN, Esito.CodiceVuoto)>
    <InlineData("A-1", Tipo.Altro, Esito.CodiceValido)>
    <InlineData("A-1", Tipo.EAN, Esito.CodiceNonValido)>
    <InlineData("4006381333931", Tipo.EAN, Esito.CodiceValido)>
    <InlineData("4006381333932", Tipo.EAN, Esito.CheckDigitNonValido)>
    <InlineData("400638133", Tipo.EAN, Esito.FormatoCodiceNonValido)>
    <InlineData("10012345678902", Tipo.EANCartone, Esito.CodiceValido)>
    <InlineData("10012345678903", Tipo.EANCartone, Esito.CheckDigitNonValido)>
    <InlineData("4006381333931", Tipo.EANCartone, Esito.FormatoCodiceNonValido)>
    <InlineData("112345", Tipo.PLUNegozio, Esito.PrefissoPLUNegozioNonValido)>
    <InlineData("21234", Tipo.NegozioOut, Esito.LunghezzaPLUNegozioNonValida)>
    <InlineData("2123456", Tipo.NegozioOut, Esito.CodiceValido)>
    <InlineData("112345", Tipo.PLUBase, Esito.CodiceValido)>
    <InlineData("1234567", Tipo.PLUBase, Esito.LunghezzaPLUBaseNonValida)>
    Public Sub CheckItem_CodeRules(Codice As String, CodTipo As Tipo, Atteso As Esito)
        Dim Item = NuovoCodCassa(-1, Codice, CodTipo)
        ' By the EAN-13 rule, 400638133393 weighted 1,3,… sums to 89, so the check digit is 1 and
        ' …932 fails. A 9-digit or a 13-digit code in the wrong type fails on format before any
        ' check digit is computed.
        Assert.Equal(Atteso, Cas.CheckItem(Item))
    End Sub

    <Fact>
    Public Sub CheckItem_TicketFidNeedsPointsCollectionAndCardCategory()
        Dim Item = NuovoCodCassa(-1, "9900001", Tipo.TicketFid)
        ' Checks run in a fixed order: point cost, then collection, then card category. Each
        ' assignment below clears one failure and exposes the next.
        Assert.Equal(Esito.CostoPuntiNonDefinito, Cas.CheckItem(Item))
        Item.CostoPunti = 150
        Assert.Equal(Esito.RaccoltaFidNonDefinita, Cas.CheckItem(Item))
        Item.IDRaccoltaFid = 2
        Assert.Equal(Esito.CategoriaTesseraFidNonDefinita, Cas.CheckItem(Item))
        Item.IDCategoriaTessFid = 3
        Assert.Equal(Esito.CodiceValido, Cas.CheckItem(Item))
    End Sub

    <Fact>
    Public Sub AutoGenEAN_ContinuesThePrefixSequenceWithCheckDigit()
        Dim IDArt = NuovoArticolo("GE-ART1")
        ' neither a code of another type nor one of another length continues the sequence
        Cas.AddItem(NuovoCodCassa(IDArt, "29000099", Tipo.Altro))
        ' A 12-digit EAN with the same prefix is skipped because its length differs from the 8
        ' requested.
        Cas.AddItem(NuovoCodCassa(IDArt, "290000000009", Tipo.EAN))

        ' The prefix "29" is padded to a 7-digit body, 2900001. The EAN-8 weights 3,1,3,… give
        ' 2·3+9+1·3=18, so the check digit is 2 and the code is 29000012.
        Cas.AutoGenEAN(IDArt, "29", 8)
        Dim Primo = Cas.GetItem("29000012")
        Assert.Equal(IDArt, Primo.IDArt)
        Assert.Equal(Tipo.EAN, Primo.CodTipo)
        Assert.Equal(ArtCodiceCassa_Stato.Attivo, Primo.CodStato)
        ' The next body is 2900002, which weights to 21, so the check digit is 9 and the code is
        ' 29000029.
        Cas.AutoGenEAN(IDArt, "29", 8)
        Assert.Equal(IDArt, Cas.GetItemIDArt("29000029"))
        Assert.Equal(Esito.CodiceValido, Cas.CheckItem(Cas.GetItem("29000029")))

        ' restricted-circulation EAN-8 codes may start with 0: the leading zeros stay
        Cas.AutoGenEAN(IDArt, "0", 8)
        ' The body 0000002 weights to 6, so the check digit is 4. The code keeps its seven leading
        ' zeros as "00000024".
        Cas.AutoGenEAN(IDArt, "0", 8)
        Assert.Equal(IDArt, Cas.GetItemIDArt("00000024"))

        ' A prefix that is not numeric, and a length other than the one accepted here, are both
        ' refused with ArgumentException before anything is stored.
        Assert.Throws(Of ArgumentException)(Sub() Cas.AutoGenEAN(IDArt, "2A", 8))
        Assert.Throws(Of ArgumentException)(Sub() Cas.AutoGenEAN(IDArt, "29", 12))
    End Sub

    <Fact>
    Public Sub AutoGenPLUBreve_StoresTheNextShortPLU()
        Dim IDArt = NuovoArticolo("PB-ART1")
        Cas.AddItem(NuovoCodCassa(IDArt, "500", Tipo.PLUBase))
        ' The six-digit PLUBase code does not shift the short sequence, which carries on from 500.
        Cas.AddItem(NuovoCodCassa(IDArt, "600000", Tipo.PLUBase))
        Cas.AutoGenPLUBreve(IDArt)
        ' Two calls store 501 and then 502, so each call reads the highest short PLU again.
        Cas.AutoGenPLUBreve(IDArt)
        Dim Primo = Cas.GetItem("501")
        Assert.Equal(IDArt, Primo.IDArt)
        Assert.Equal(Tipo.PLUBase, Primo.CodTipo)
        Assert.Equal(Esito.CodiceValido, Cas.CheckItem(Primo))
        Assert.Equal(IDArt, Cas.GetItemIDArt("502"))
    End Sub

    <Fact>
    Public Sub OfferteECoupon_ListsForTheTills()
        Dim IDArtG1 = NuovoArticolo("OF-G1", 71)
        Dim IDArtG2 = NuovoArticolo("OF-G2", 71)
        Dim IDArtS = NuovoArticolo("OF-S")
        Dim CodS = NuovoCodCassa(IDArtS, "OF-S-1", Tipo.Altro)
        Cas.AddItem(CodS)
        Cas.AddItem(NuovoCodCassa(IDArtG1, "OF-G1-1", Tipo.Altro))
        Cas.AddItem(NuovoCodCassa(IDArtG1, "OF-G1-2", Tipo.Altro))
        Cas.AddItem(NuovoCodCassa(IDArtG2, "OF-G2-1", Tipo.Altro))
        Cas.AddItem(NuovoCodCassa(IDArtG2, "OF-G2-T", Tipo.TicketFid))
        Dim BilS = NuovoCodBilancia(IDArtS, "7101", 1)
        Bil.AddItem(BilS)
        ' The same scale code on a second counter is a separate row, so the offer yields two scale
        ' rows for this article.
        Bil.AddItem(NuovoCodBilancia(IDArtS, "7101", 2))
        ' Offer header 81 holds detail 811, an article line for OF-S flagged as changed, and
        ' detail 812, a group line for group 71 not flagged.
        Sql(DB.DBParams, "INSERT INTO OffertaTestata (IDOffertaTestata, CodStato) VALUES (81, 2)")
        Sql(DB.DBParams, String.Format("INSERT INTO OffertaDettaglio (IDOffertaDettaglio, IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag, FLVariato) VALUES (811, 81, 2, {0}, 1)", IDArtS))
        Sql(DB.DBParams, "INSERT INTO OffertaDettaglio (IDOffertaDettaglio, IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag, FLVariato) VALUES (812, 81, 3, 71, 0)")

        Dim DT = Cas.ItemListOfferta(81, OffertaDettaglio_CodTipoEntitaAnag.Art)
        Assert.Equal(1, DT.Rows.Count)
        ' The key pairs the offer line with the POS code, because one line can expand to several
        ' codes.
        Assert.Equal({"IDOffertaDettaglio", "IDArtCodCassa"}, DT.PrimaryKey.Select(Function(C) C.ColumnName).ToArray())
        Assert.Equal("OF-S-1", DT.Rows.Find(New Object() {811, CodS.ID})("Codice").ToString)
        DT = Cas.ItemListOfferta(81, OffertaDettaglio_CodTipoEntitaAnag.GruppoArt)
        ' The group line expands to every code of both group articles, and here the TicketFid code
        ' is included.
        Assert.Equal({"OF-G1-1", "OF-G1-2", "OF-G2-1", "OF-G2-T"}, Codici(DT))
        Assert.True(DT.Rows.Cast(Of DataRow).All(Function(R) CInt(R("IDOffertaDettaglio")) = 812))

        ' only the changed line (FLVariato) goes to the tills and the scales
        DT = Cas.ItemListVarOfferte()
        Assert.Equal({"OF-S-1"}, Codici(DT))

        DT = Bil.ItemListOfferta(81)
        ' Both counters' rows for "7101" come back under detail 811, each keyed by its own
        ' IDArtCodBilancia.
        Assert.Equal(2, DT.Rows.Count)
        Assert.Equal("IDArtCodBilancia", DT.PrimaryKey(1).ColumnName)
        Assert.NotNull(DT.Rows.Find(New Object() {811, BilS.ID}))
        Assert.Equal(2, Bil.ItemListVarOfferte().Rows.Count)

        ' coupons in the states InLavorazione, Confermata, InVigore; TicketFid codes left out
        Sql(DB.DBParams, "INSERT INTO Coupon (IDCoupon, CodStato) VALUES (91, 3), (92, 9)")
        Sql(DB.DBParams, String.Format("INSERT INTO Coupon_Articoli (IDCoupon, IDArt) VALUES (91, {0}), (92, {1})", IDArtG2, IDArtG1))
        DT = Cas.ItemListVarCoupons()
        ' G2's TicketFid code is dropped, and G1 is absent because coupon 92 is filtered out by
        ' its state.
        Assert.Equal({"OF-G2-1"}, Codici(DT))
        Assert.Equal("Codice", DT.PrimaryKey(0).ColumnName)
    End Sub

    <Fact>
    Public Sub CodiciCassa_Item2DataRowAndBack()
        Dim Tipi = Lookup(1S, "EAN", 4S, "Altro")
        Dim Stati = Lookup(1S, "Attivo")
        ' The filter "1 = 0" returns no rows but keeps the list's columns, which gives a blank row
        ' to fill.
        Dim DT = Cas.ItemList(Filter:="1 = 0")
        Dim Item = NuovoCodCassa(12, "4006381333931", Tipo.EAN)
        Item.ID = 5 : Item.Prezzo = 2.5D : Item.CostoPunti = 40 : Item.EtichettaProdotto = True
        Dim Riga = DT.NewRow()
        ' The test relies on Tipo.EAN being 1 and Attivo being 1, the keys the lookup tables use
        ' to fill DescrTipo and DescrStato.
        ArtCodiciCassa.Item2DataRow(Item, Riga, Tipi, Stati)
        DT.Rows.Add(Riga)
        Assert.Equal("EAN", Riga("DescrTipo").ToString)
        Assert.Equal("Attivo", Riga("DescrStato").ToString)

        ' Converting back must restore the fields set above, as well as the 1/1/1900 default for
        ' the last sale date.
        Dim Torna = ArtCodiciCassa.DataRow2Item(Riga)
        Assert.Equal(5, Torna.ID)
        Assert.Equal(12, Torna.IDArt)
        Assert.Equal(Tipo.EAN, Torna.CodTipo)
        Assert.Equal(ArtCodiceCassa_Stato.Attivo, Torna.CodStato)
        Assert.Equal(2.5D, Torna.Prezzo)
        Assert.True(Torna.EtichettaProdotto)
        Assert.Equal(#1/1/1900#, Torna.DataUltimaVendita)

        ' NonDefinito has no row in the status lookup, so DescrStato comes out empty. Altro
        ' matches code 4.
        Item.CodStato = ArtCodiceCassa_Stato.NonDefinito
        Item.CodTipo = Tipo.Altro
        ArtCodiciCassa.Item2DataRow(Item, Riga, Tipi, Stati)
        Assert.Equal("Altro", Riga("DescrTipo").ToString)
        Assert.Equal(String.Empty, Riga("DescrStato").ToString)
    End Sub
#End Region

#Region "Codici bilancia"
    <Fact>
    Public Sub CodiciBilancia_AddGetUpdDelLookUpsAndCheck()
        Dim IDArt1 = NuovoArticolo("CB-ART1")
        Dim IDArt2 = NuovoArticolo("CB-ART2")
        Dim Item = NuovoCodBilancia(IDArt1, "4401", 1)
        Item.Prezzo = 12.9D : Item.Etichetta10 = "riga 10" : Item.FLTracciabilita = True
        Bil.AddItem(Item)
        ' The same code "4401" on counter 2 is allowed, because uniqueness holds for the pair of
        ' code and counter.
        Dim Altro = NuovoCodBilancia(IDArt2, "4401", 2)
        Bil.AddItem(Altro)

        ' ItemCodExist is True when the pair is still free
        Assert.False(Bil.ItemCodExist("4401", 1))
        Assert.True(Bil.ItemCodExist("4402", 1))
        ' GetItemID needs both code and counter. Counter 3 has no "4401", so it returns -1.
        Assert.Equal(Altro.ID, Bil.GetItemID("4401", 2))
        Assert.Equal(-1, Bil.GetItemID("4401", 3))
        Assert.Equal(-1, Bil.GetItemIDArt("4499"))
        ' Two articles share "4401", so either article ID is accepted here.
        Assert.Contains(Bil.GetItemIDArt("4401"), {IDArt1, IDArt2})

        Dim Letto = Bil.GetItem("4401", 1)
        Assert.Equal(Item.ID, Letto.ID)
        Assert.Equal(IDArt1, Letto.IDArt)
        Assert.Equal(12.9D, Letto.Prezzo)
        Assert.Equal("riga 10", Letto.Etichetta10)
        Assert.True(Letto.FLTracciabilita)

        ' The status is set from the raw value 2 and checked below as a Short.
        Letto.Tara = 0.015D : Letto.Stato = CType(2, ArtCodiceBilancia_Stato)
        Bil.UpdItem(Letto)
        Dim Riletto = Bil.GetItem(Item.ID)
        Assert.Equal(0.015D, Riletto.Tara)
        Assert.Equal(2S, CShort(Riletto.Stato))
        ' Item still holds its insert timestamp, so both the update and the delete are refused.
        Assert.Throws(Of SqlException)(Sub() Bil.UpdItem(Item))
        Assert.Throws(Of SqlException)(Sub() Bil.DelItem(Item))

        ' The reset puts the status back to NonDefinito after the update set it to 2.
        Bil.ResetCodStato(Item.ID)
        Assert.Equal(ArtCodiceBilancia_Stato.NonDefinito, Bil.GetItem(Item.ID).Stato)

        Bil.DelItem(Altro)
        Assert.Equal(-1, Bil.GetItem(Altro.ID).ID)
        ' With counter 2's row deleted, "4401" can only resolve to the first article.
        Assert.Equal(IDArt1, Bil.GetItemIDArt("4401"))

        ' Checks run in order: code present, then code numeric, then counter set. An IDBanco of -1
        ' counts as no counter.
        Assert.Equal(EsitoBil.CodiceObbligatorio, Bil.CheckItem(NuovoCodBilancia(1, "", -1)))
        Assert.Equal(EsitoBil.CodiceNonNumerico, Bil.CheckItem(NuovoCodBilancia(1, "44A", -1)))
        Assert.Equal(EsitoBil.BancoBilanciaObbligatorio, Bil.CheckItem(NuovoCodBilancia(1, "44", -1)))
        Assert.Equal(EsitoBil.OK, Bil.CheckItem(NuovoCodBilancia(1, "44", 2)))
    End Sub

    <Fact>
    Public Sub CodiciBilancia_Item2DataRowAndBack()
        Dim Banchi As New DataTable
        ' The counter table is searched by IDBancoBilancia, and Numero and Descrizione are joined
        ' as "3 - Carni".
        Banchi.Columns.Add("IDBancoBilancia", GetType(Integer))
        Banchi.Columns.Add("Numero", GetType(Integer))
        Banchi.Columns.Add("Descrizione", GetType(String))
        Banchi.Rows.Add(4, 3, "Carni")
        Dim DT = Bil.ItemList(Filter:="1 = 0")
        Dim Item = NuovoCodBilancia(33, "4410", 4)
        Item.ID = 8 : Item.IDArtCodCassa = 21 : Item.Stato = CType(2, ArtCodiceBilancia_Stato)
        Item.GGConservazione = 5 : Item.Origine = "IT"
        Dim Riga = DT.NewRow()
        ' Each lookup pairs a short code with its text, so DescrTipo and DescrStato are filled
        ' from the item's codes 1 and 2.
        ArtCodiciBilancia.Item2DataRow(Item, Riga, Lookup(1S, "Peso"), Lookup(2S, "Da inviare"), Banchi)
        DT.Rows.Add(Riga)
        Assert.Equal("Peso", Riga("DescrTipo").ToString)
        Assert.Equal("Da inviare", Riga("DescrStato").ToString)
        Assert.Equal("3 - Carni", Riga("DescrBancoBilancia").ToString)

        ' The round trip also carries fields with no lookup, such as IDArtCodCassa,
        ' GGConservazione and Origine.
        Dim Torna = ArtCodiciBilancia.DataRow2Item(Riga)
        Assert.Equal(8, Torna.ID)
        Assert.Equal(33, Torna.IDArt)
        Assert.Equal(21, Torna.IDArtCodCassa)
        Assert.Equal(2S, CShort(Torna.Stato))
        Assert.Equal(5S, Torna.GGConservazione)
        Assert.Equal("IT", Torna.Origine)
    End Sub
#End Region

End Class
