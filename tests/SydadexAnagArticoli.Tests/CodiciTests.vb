Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer
Imports Xunit

''' <summary>ArtCodiciCassa (POS codes) and ArtCodiciBilancia (scale codes) against the SQL Server stand-in.</summary>
Public Class CodiciTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly DB As StandInFixture

    Public Sub New(Fixture As StandInFixture)
        DB = Fixture
    End Sub

#Region "Dati di prova"
    ''' <summary>Rows of the wider system (offers, coupons, scale counters, lookups) that no class of the library writes.</summary>
    Private Sub Esegui(ByVal SQL As String)
        Using Conn As SqlConnection = New MSSqlServer().OpenDBConn(DB.DBParams, 400, 120)
            Call New MSSqlServer().ExecuteNonQuery(SQL, Conn, 30)
        End Using
    End Sub

    Private Function NuovoArticolo(ByVal Codice As String, Optional ByVal IDGruppoArt As Integer = -1) As Integer
        Using Art As New Articoli(DB.DBParams)
            Dim Item As New Articoli.Articolo
            Item.SetDefault()
            Item.Codice = Codice
            Item.Descrizione = "Articolo " & Codice
            Item.IDGruppoArt = IDGruppoArt
            Art.AddItem(Item)
            Return Item.ID
        End Using
    End Function

    Private Shared Function NuovoCodCassa(ByVal IDArt As Integer, ByVal Codice As String, ByVal Tipo As ArtCodiceCassa_Tipo) As ArtCodiciCassa.ArtCodiceCassa
        Dim Item As New ArtCodiciCassa.ArtCodiceCassa
        Item.SetDefault()
        Item.IDArt = IDArt
        Item.Codice = Codice
        Item.CodTipo = Tipo
        Item.CodStato = ArtCodiceCassa_Stato.Attivo
        Return Item
    End Function

    Private Shared Function NuovoCodBilancia(ByVal IDArt As Integer, ByVal Codice As String, ByVal IDBanco As Integer) As ArtCodiciBilancia.ArtCodiceBilancia
        Dim Item As New ArtCodiciBilancia.ArtCodiceBilancia
        Item.SetDefault()
        Item.IDArt = IDArt
        Item.Codice = Codice
        Item.IDBancoBilancia = IDBanco
        Item.Descrizione = "PLU " & Codice
        Return Item
    End Function

    Private Shared Function Lookup(ByVal ParamArray Righe() As Object) As DataTable
        Dim DT As New DataTable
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
        Using Cas As New ArtCodiciCassa(DB.DBParams)
            Dim Item = NuovoCodCassa(IDArt, "CC-0001", ArtCodiceCassa_Tipo.Altro)
            Item.Prezzo = 1.25D
            Item.NumEtichetteStampare = 3
            Cas.AddItem(Item)
            Assert.True(Item.ID > 0)
            Assert.Equal(8, CType(Item.TimeStamp, Byte()).Length)

            Dim Letto = Cas.GetItem("CC-0001")
            Assert.Equal(Item.ID, Letto.ID)
            Assert.Equal(IDArt, Letto.IDArt)
            Assert.Equal(ArtCodiceCassa_Tipo.Altro, Letto.CodTipo)
            Assert.Equal(1.25D, Letto.Prezzo)
            Assert.Equal(CByte(3), Letto.NumEtichetteStampare)
            Assert.Equal("Articolo CC-ART1", Letto.DescrArt)
            Assert.Equal(#1/1/1900#, Letto.DataUltimaVendita)
            Assert.Equal(-1, Cas.GetItem("CC-NONE").ID)

            ' IDCategoriaTessFid is the parameter named without "@" in uspUpdArtCodCassa
            Letto.Descrizione = "variato"
            Letto.IDCategoriaTessFid = 7
            Cas.UpdItem(Letto)
            Dim Riletto = Cas.GetItem(Item.ID)
            Assert.Equal("variato", Riletto.Descrizione)
            Assert.Equal(7, Riletto.IDCategoriaTessFid)
            Assert.Equal(CType(Letto.TimeStamp, Byte()), CType(Riletto.TimeStamp, Byte()))

            ' Item still holds the timestamp of the insert
            Assert.Throws(Of SqlException)(Sub() Cas.UpdItem(Item))
            Assert.Throws(Of SqlException)(Sub() Cas.DelItem(Item))
            Cas.DelItem(Riletto)
            Assert.Equal(-1, Cas.GetItem(Item.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub CodiciCassa_LookUps_ResetCodStato_UpdItemIDArt()
        Dim IDArt1 = NuovoArticolo("CL-ART1")
        Dim IDArt2 = NuovoArticolo("CL-ART2")
        Using Cas As New ArtCodiciCassa(DB.DBParams)
            Dim Ean = NuovoCodCassa(IDArt1, "8001234567899", ArtCodiceCassa_Tipo.EAN)
            Cas.AddItem(Ean)
            Assert.Equal("CL-ART1", Cas.GetItemCodArt("8001234567899"))
            Assert.Equal(String.Empty, Cas.GetItemCodArt("CL-NONE"))
            Assert.Equal(IDArt1, Cas.GetItemIDArt("8001234567899"))
            Assert.Equal(-1, Cas.GetItemIDArt("CL-NONE"))
            Assert.Equal(-1, Cas.GetItemIDArt(""))
            Assert.Equal(IDArt1, Cas.GetItemIDArt(Ean.ID))
            Assert.Equal(-1, Cas.GetItemIDArt(-5))

            ' the newest code of a POS type wins; PLUBase and TicketFid codes never count
            Assert.Equal(Ean.ID, Cas.GetLastItemID(IDArt1))
            Threading.Thread.Sleep(20)
            Dim Negozio = NuovoCodCassa(IDArt1, "212345", ArtCodiceCassa_Tipo.PLUNegozio)
            Cas.AddItem(Negozio)
            Threading.Thread.Sleep(20)
            Cas.AddItem(NuovoCodCassa(IDArt1, "77", ArtCodiceCassa_Tipo.PLUBase))
            Assert.Equal(Negozio.ID, Cas.GetLastItemID(IDArt1))
            Assert.Equal(-1, Cas.GetLastItemID(IDArt2))

            Cas.ResetCodStato(Ean.ID)
            Assert.Equal(ArtCodiceCassa_Stato.NonDefinito, Cas.GetItem(Ean.ID).CodStato)
            Assert.Equal(ArtCodiceCassa_Stato.Attivo, Cas.GetItem(Negozio.ID).CodStato)

            Cas.UpdItemIDArt(Ean.ID, IDArt2)
            Assert.Equal(IDArt2, Cas.GetItemIDArt(Ean.ID))
            Assert.Equal("CL-ART2", Cas.GetItemCodArt("8001234567899"))
        End Using
    End Sub

    <Theory>
    <InlineData("ABC", ArtCodiceCassa_Tipo.Altro)>
    <InlineData("212345", ArtCodiceCassa_Tipo.PLUNegozio)>
    <InlineData("2123456", ArtCodiceCassa_Tipo.PLUNegozio)>
    <InlineData("112345", ArtCodiceCassa_Tipo.PLUBase)>
    <InlineData("1234567", ArtCodiceCassa_Tipo.Altro)>
    <InlineData("96385074", ArtCodiceCassa_Tipo.EAN)>
    <InlineData("400638133390", ArtCodiceCassa_Tipo.EAN)>
    <InlineData("4006381333931", ArtCodiceCassa_Tipo.EAN)>
    <InlineData("10012345678902", ArtCodiceCassa_Tipo.EANCartone)>
    <InlineData("123456789012345", ArtCodiceCassa_Tipo.Altro)>
    Public Sub GetTipoArtCodiceCassa_Classifies(Codice As String, Atteso As ArtCodiceCassa_Tipo)
        Using Cas As New ArtCodiciCassa(DB.DBParams)
            Assert.Equal(Atteso, Cas.GetTipoArtCodiceCassa(Codice))
        End Using
    End Sub

    <Theory>
    <InlineData("", ArtCodiceCassa_Tipo.EAN, ArtCodiceCassa_CheckItemResult.CodiceVuoto)>
    <InlineData("A-1", ArtCodiceCassa_Tipo.Altro, ArtCodiceCassa_CheckItemResult.CodiceValido)>
    <InlineData("A-1", ArtCodiceCassa_Tipo.EAN, ArtCodiceCassa_CheckItemResult.CodiceNonValido)>
    <InlineData("96385074", ArtCodiceCassa_Tipo.EAN, ArtCodiceCassa_CheckItemResult.CodiceValido)>
    <InlineData("400638133390", ArtCodiceCassa_Tipo.EAN, ArtCodiceCassa_CheckItemResult.CodiceValido)>
    <InlineData("4006381333931", ArtCodiceCassa_Tipo.EAN, ArtCodiceCassa_CheckItemResult.CodiceValido)>
    <InlineData("4006381333932", ArtCodiceCassa_Tipo.EAN, ArtCodiceCassa_CheckItemResult.CheckDigitNonValido)>
    <InlineData("400638133", ArtCodiceCassa_Tipo.EAN, ArtCodiceCassa_CheckItemResult.FormatoCodiceNonValido)>
    <InlineData("10012345678902", ArtCodiceCassa_Tipo.EANCartone, ArtCodiceCassa_CheckItemResult.CodiceValido)>
    <InlineData("10012345678903", ArtCodiceCassa_Tipo.EANCartone, ArtCodiceCassa_CheckItemResult.CheckDigitNonValido)>
    <InlineData("4006381333931", ArtCodiceCassa_Tipo.EANCartone, ArtCodiceCassa_CheckItemResult.FormatoCodiceNonValido)>
    <InlineData("112345", ArtCodiceCassa_Tipo.PLUNegozio, ArtCodiceCassa_CheckItemResult.PrefissoPLUNegozioNonValido)>
    <InlineData("21234", ArtCodiceCassa_Tipo.NegozioOut, ArtCodiceCassa_CheckItemResult.LunghezzaPLUNegozioNonValida)>
    <InlineData("2123456", ArtCodiceCassa_Tipo.NegozioOut, ArtCodiceCassa_CheckItemResult.CodiceValido)>
    <InlineData("12345", ArtCodiceCassa_Tipo.PLUBase, ArtCodiceCassa_CheckItemResult.CodiceValido)>
    <InlineData("123456", ArtCodiceCassa_Tipo.PLUBase, ArtCodiceCassa_CheckItemResult.LunghezzaPLUBaseNonValida)>
    Public Sub CheckItem_CodeRules(Codice As String, Tipo As ArtCodiceCassa_Tipo, Atteso As ArtCodiceCassa_CheckItemResult)
        Using Cas As New ArtCodiciCassa(DB.DBParams)
            Dim Item = NuovoCodCassa(-1, Codice, Tipo)
            Assert.Equal(Atteso, Cas.CheckItem(Item))
        End Using
    End Sub

    <Fact>
    Public Sub CheckItem_TicketFidNeedsPointsCollectionAndCardCategory()
        Using Cas As New ArtCodiciCassa(DB.DBParams)
            Dim Item = NuovoCodCassa(-1, "9900001", ArtCodiceCassa_Tipo.TicketFid)
            Assert.Equal(ArtCodiceCassa_CheckItemResult.CostoPuntiNonDefinito, Cas.CheckItem(Item))
            Item.CostoPunti = 150
            Assert.Equal(ArtCodiceCassa_CheckItemResult.RaccoltaFidNonDefinita, Cas.CheckItem(Item))
            Item.IDRaccoltaFid = 2
            Assert.Equal(ArtCodiceCassa_CheckItemResult.CategoriaTesseraFidNonDefinita, Cas.CheckItem(Item))
            Item.IDCategoriaTessFid = 3
            Assert.Equal(ArtCodiceCassa_CheckItemResult.CodiceValido, Cas.CheckItem(Item))
        End Using
    End Sub

    <Fact>
    Public Sub AutoGenEAN_ContinuesThePrefixSequenceWithCheckDigit()
        Dim IDArt = NuovoArticolo("GE-ART1")
        Using Cas As New ArtCodiciCassa(DB.DBParams)
            ' neither a code of another type nor one of another length continues the sequence
            Cas.AddItem(NuovoCodCassa(IDArt, "29000099", ArtCodiceCassa_Tipo.Altro))
            Cas.AddItem(NuovoCodCassa(IDArt, "290000000009", ArtCodiceCassa_Tipo.EAN))

            Cas.AutoGenEAN(IDArt, "29", 8)
            Dim Primo = Cas.GetItem("29000012")
            Assert.Equal(IDArt, Primo.IDArt)
            Assert.Equal(ArtCodiceCassa_Tipo.EAN, Primo.CodTipo)
            Assert.Equal(ArtCodiceCassa_Stato.Attivo, Primo.CodStato)
            Cas.AutoGenEAN(IDArt, "29", 8)
            Assert.Equal(IDArt, Cas.GetItemIDArt("29000029"))
            Assert.Equal(ArtCodiceCassa_CheckItemResult.CodiceValido, Cas.CheckItem(Cas.GetItem("29000029")))

            Cas.AutoGenEAN(IDArt, "2", 13)
            Assert.Equal(IDArt, Cas.GetItemIDArt("2000000000015"))

            Assert.Throws(Of ArgumentException)(Sub() Cas.AutoGenEAN(IDArt, "2A", 8))
            Assert.Throws(Of ArgumentException)(Sub() Cas.AutoGenEAN(IDArt, "29", 12))
        End Using
    End Sub

    <Fact>
    Public Sub AutoGenPLUBreve_StoresTheNextShortPLU()
        Dim IDArt = NuovoArticolo("PB-ART1")
        Using Cas As New ArtCodiciCassa(DB.DBParams)
            Cas.AddItem(NuovoCodCassa(IDArt, "500", ArtCodiceCassa_Tipo.PLUBase))
            Cas.AddItem(NuovoCodCassa(IDArt, "600000", ArtCodiceCassa_Tipo.PLUBase))
            Cas.AutoGenPLUBreve(IDArt)
            Cas.AutoGenPLUBreve(IDArt)
            Dim Primo = Cas.GetItem("501")
            Assert.Equal(IDArt, Primo.IDArt)
            Assert.Equal(ArtCodiceCassa_Tipo.PLUBase, Primo.CodTipo)
            Assert.Equal(ArtCodiceCassa_CheckItemResult.CodiceValido, Cas.CheckItem(Primo))
            Assert.Equal(IDArt, Cas.GetItemIDArt("502"))
        End Using
    End Sub
#End Region

#Region "Offerte e coupon"
    <Fact>
    Public Sub OfferteECoupon_ListsForTheTills()
        Esegui("INSERT INTO GruppoArticoli (IDGruppoArt, Codice, Descrizione) VALUES (71, 'G71', 'Gruppo')")
        Dim IDArtG1 = NuovoArticolo("OF-G1", 71)
        Dim IDArtG2 = NuovoArticolo("OF-G2", 71)
        Dim IDArtS = NuovoArticolo("OF-S")
        Using Cas As New ArtCodiciCassa(DB.DBParams), Bil As New ArtCodiciBilancia(DB.DBParams)
            Dim CodS = NuovoCodCassa(IDArtS, "OF-S-1", ArtCodiceCassa_Tipo.Altro)
            Cas.AddItem(CodS)
            Cas.AddItem(NuovoCodCassa(IDArtG1, "OF-G1-1", ArtCodiceCassa_Tipo.Altro))
            Cas.AddItem(NuovoCodCassa(IDArtG1, "OF-G1-2", ArtCodiceCassa_Tipo.Altro))
            Cas.AddItem(NuovoCodCassa(IDArtG2, "OF-G2-1", ArtCodiceCassa_Tipo.Altro))
            Cas.AddItem(NuovoCodCassa(IDArtG2, "OF-G2-T", ArtCodiceCassa_Tipo.TicketFid))
            Dim BilS = NuovoCodBilancia(IDArtS, "7101", 1)
            Bil.AddItem(BilS)
            Bil.AddItem(NuovoCodBilancia(IDArtS, "7101", 2))
            Esegui("INSERT INTO OffertaTestata (IDOffertaTestata, CodStato) VALUES (81, 2)")
            Esegui(String.Format("INSERT INTO OffertaDettaglio (IDOffertaDettaglio, IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag, FLVariato) VALUES (811, 81, 2, {0}, 1)", IDArtS))
            Esegui("INSERT INTO OffertaDettaglio (IDOffertaDettaglio, IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag, FLVariato) VALUES (812, 81, 3, 71, 0)")

            Dim DT = Cas.ItemListOfferta(81, OffertaDettaglio_CodTipoEntitaAnag.Art)
            Assert.Equal(1, DT.Rows.Count)
            Assert.Equal({"IDOffertaDettaglio", "IDArtCodCassa"}, DT.PrimaryKey.Select(Function(C) C.ColumnName).ToArray())
            Assert.Equal("OF-S-1", DT.Rows.Find(New Object() {811, CodS.ID})("Codice").ToString)
            DT = Cas.ItemListOfferta(81, OffertaDettaglio_CodTipoEntitaAnag.GruppoArt)
            Assert.Equal({"OF-G1-1", "OF-G1-2", "OF-G2-1", "OF-G2-T"}, DT.Rows.Cast(Of DataRow).Select(Function(R) R("Codice").ToString).OrderBy(Function(C) C).ToArray())
            Assert.True(DT.Rows.Cast(Of DataRow).All(Function(R) CInt(R("IDOffertaDettaglio")) = 812))

            ' only the changed line (FLVariato) goes to the tills and the scales
            DT = Cas.ItemListVarOfferte()
            Assert.Equal({"OF-S-1"}, DT.Rows.Cast(Of DataRow).Select(Function(R) R("Codice").ToString).ToArray())
            Assert.Equal(2, DT.PrimaryKey.Length)

            DT = Bil.ItemListOfferta(81)
            Assert.Equal(2, DT.Rows.Count)
            Assert.Equal("IDArtCodBilancia", DT.PrimaryKey(1).ColumnName)
            Assert.NotNull(DT.Rows.Find(New Object() {811, BilS.ID}))
            Assert.Equal(2, Bil.ItemListVarOfferte().Rows.Count)

            ' coupons in the states InLavorazione, Confermata, InVigore; TicketFid codes left out
            Esegui("INSERT INTO Coupon (IDCoupon, CodStato) VALUES (91, 3), (92, 9)")
            Esegui(String.Format("INSERT INTO Coupon_Articoli (IDCoupon, IDArt) VALUES (91, {0}), (92, {1})", IDArtG2, IDArtG1))
            DT = Cas.ItemListVarCoupons()
            Assert.Equal({"OF-G2-1"}, DT.Rows.Cast(Of DataRow).Select(Function(R) R("Codice").ToString).ToArray())
            Assert.Equal("Codice", DT.PrimaryKey(0).ColumnName)
        End Using
    End Sub
#End Region

#Region "Righe di griglia"
    <Fact>
    Public Sub CodiciCassa_Item2DataRowAndBack()
        Using Cas As New ArtCodiciCassa(DB.DBParams)
            Dim Tipi = Lookup(1S, "EAN", 4S, "Altro")
            Dim Stati = Lookup(1S, "Attivo")
            Dim DT = Cas.ItemList(Filter:="1 = 0")
            Dim Item = NuovoCodCassa(12, "4006381333931", ArtCodiceCassa_Tipo.EAN)
            Item.ID = 5
            Item.Prezzo = 2.5D
            Item.CostoPunti = 40
            Item.EtichettaProdotto = True
            Dim Riga = DT.NewRow()
            ArtCodiciCassa.Item2DataRow(Item, Riga, Tipi, Stati)
            DT.Rows.Add(Riga)
            Assert.Equal("EAN", Riga("DescrTipo").ToString)
            Assert.Equal("Attivo", Riga("DescrStato").ToString)

            Dim Torna = ArtCodiciCassa.DataRow2Item(Riga)
            Assert.Equal(5, Torna.ID)
            Assert.Equal(12, Torna.IDArt)
            Assert.Equal(ArtCodiceCassa_Tipo.EAN, Torna.CodTipo)
            Assert.Equal(ArtCodiceCassa_Stato.Attivo, Torna.CodStato)
            Assert.Equal(2.5D, Torna.Prezzo)
            Assert.Equal(40, Torna.CostoPunti)
            Assert.True(Torna.EtichettaProdotto)
            Assert.Equal(#1/1/1900#, Torna.DataUltimaVendita)

            Item.CodStato = ArtCodiceCassa_Stato.NonDefinito
            Item.CodTipo = ArtCodiceCassa_Tipo.Altro
            ArtCodiciCassa.Item2DataRow(Item, Riga, Tipi, Stati)
            Assert.Equal("Altro", Riga("DescrTipo").ToString)
            Assert.Equal(String.Empty, Riga("DescrStato").ToString)
        End Using
    End Sub
#End Region

#Region "Codici bilancia"
    <Fact>
    Public Sub CodiciBilancia_AddGetUpdDelAndLookUps()
        Dim IDArt1 = NuovoArticolo("CB-ART1")
        Dim IDArt2 = NuovoArticolo("CB-ART2")
        Using Bil As New ArtCodiciBilancia(DB.DBParams)
            Dim Item = NuovoCodBilancia(IDArt1, "4401", 1)
            Item.Prezzo = 12.9D
            Item.Etichetta10 = "riga 10"
            Item.FLTracciabilita = True
            Bil.AddItem(Item)
            Dim Altro = NuovoCodBilancia(IDArt2, "4401", 2)
            Bil.AddItem(Altro)
            Assert.True(Item.ID > 0 AndAlso Altro.ID > Item.ID)

            ' ItemCodExist is True when the pair is still free
            Assert.False(Bil.ItemCodExist("4401", 1))
            Assert.True(Bil.ItemCodExist("4402", 1))
            Assert.Equal(Altro.ID, Bil.GetItemID("4401", 2))
            Assert.Equal(-1, Bil.GetItemID("4401", 3))
            Assert.Equal(-1, Bil.GetItemIDArt("4499"))
            Assert.Contains(Bil.GetItemIDArt("4401"), {IDArt1, IDArt2})

            Dim Letto = Bil.GetItem("4401", 1)
            Assert.Equal(Item.ID, Letto.ID)
            Assert.Equal(IDArt1, Letto.IDArt)
            Assert.Equal(12.9D, Letto.Prezzo)
            Assert.Equal("riga 10", Letto.Etichetta10)
            Assert.True(Letto.FLTracciabilita)
            Assert.Equal(-1, Letto.IDArtCodCassa)
            Assert.Equal(-1, Bil.GetItem("4401", 3).ID)

            Letto.Tara = 0.015D
            Letto.Stato = CType(2, ArtCodiceBilancia_Stato)
            Bil.UpdItem(Letto)
            Dim Riletto = Bil.GetItem(Item.ID)
            Assert.Equal(0.015D, Riletto.Tara)
            Assert.Equal(2S, CShort(Riletto.Stato))
            Assert.Throws(Of SqlException)(Sub() Bil.UpdItem(Item))
            Assert.Throws(Of SqlException)(Sub() Bil.DelItem(Item))

            Bil.ResetCodStato(Item.ID)
            Assert.Equal(ArtCodiceBilancia_Stato.NonDefinito, Bil.GetItem(Item.ID).Stato)

            Bil.DelItem(Altro)
            Assert.Equal(-1, Bil.GetItem(Altro.ID).ID)
            Assert.Equal(IDArt1, Bil.GetItemIDArt("4401"))
        End Using
    End Sub

    <Fact>
    Public Sub CodiciBilancia_CheckItem()
        Using Bil As New ArtCodiciBilancia(DB.DBParams)
            Assert.Equal(ArtCodiciBilancia.CheckItemResult.CodiceObbligatorio, Bil.CheckItem(NuovoCodBilancia(1, "", -1)))
            Assert.Equal(ArtCodiciBilancia.CheckItemResult.CodiceNonNumerico, Bil.CheckItem(NuovoCodBilancia(1, "44A", -1)))
            Assert.Equal(ArtCodiciBilancia.CheckItemResult.BancoBilanciaObbligatorio, Bil.CheckItem(NuovoCodBilancia(1, "44", -1)))
            Assert.Equal(ArtCodiciBilancia.CheckItemResult.OK, Bil.CheckItem(NuovoCodBilancia(1, "44", 2)))
        End Using
    End Sub

    <Fact>
    Public Sub CodiciBilancia_Item2DataRowAndBack()
        Using Bil As New ArtCodiciBilancia(DB.DBParams)
            Dim Banchi As New DataTable
            Banchi.Columns.Add("IDBancoBilancia", GetType(Integer))
            Banchi.Columns.Add("Numero", GetType(Integer))
            Banchi.Columns.Add("Descrizione", GetType(String))
            Banchi.Rows.Add(4, 3, "Carni")
            Dim DT = Bil.ItemList(Filter:="1 = 0")
            Dim Item = NuovoCodBilancia(33, "4410", 4)
            Item.ID = 8
            Item.IDArtCodCassa = 21
            Item.Stato = CType(2, ArtCodiceBilancia_Stato)
            Item.GGConservazione = 5
            Item.Origine = "IT"
            Dim Riga = DT.NewRow()
            ArtCodiciBilancia.Item2DataRow(Item, Riga, Lookup(1S, "Peso"), Lookup(2S, "Da inviare"), Banchi)
            DT.Rows.Add(Riga)
            Assert.Equal("Peso", Riga("DescrTipo").ToString)
            Assert.Equal("Da inviare", Riga("DescrStato").ToString)
            Assert.Equal("3 - Carni", Riga("DescrBancoBilancia").ToString)

            Dim Torna = ArtCodiciBilancia.DataRow2Item(Riga)
            Assert.Equal(8, Torna.ID)
            Assert.Equal(33, Torna.IDArt)
            Assert.Equal(21, Torna.IDArtCodCassa)
            Assert.Equal(4, Torna.IDBancoBilancia)
            Assert.Equal(2S, CShort(Torna.Stato))
            Assert.Equal("4410", Torna.Codice)
            Assert.Equal(5S, Torna.GGConservazione)
            Assert.Equal("IT", Torna.Origine)
        End Using
    End Sub
#End Region

End Class
