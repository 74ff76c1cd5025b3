Imports System.Data.SqlClient
Imports Sydadex.Anag.Articoli
Imports Sydadex.DB.SqlServer
Imports Xunit

''' <summary>
''' Bills of materials (ArtDistinteBase, ArtDiBaComponenti), sales BOM (ArtDiBaVend), HoReCa settings and
''' menus (ArtPVHoReCa, ArtPVHoReCaArtComposto), e-commerce images (ArtImgEComm) and product label
''' information (ArtInfoEtichettaProdotto) against the SQL Server stand-in. Each test uses its own IDs.
''' </summary>
Public Class DistinteHoReCaTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' The fixture shared by the class. Each test inserts rows with IDs no other test uses, so they
    ''' do not collide.
    ''' </summary>
    Private ReadOnly DB As StandInFixture

    Public Sub New(Fixture As StandInFixture)
        DB = Fixture
    End Sub

    ''' <summary>Master data of the wider system that the views join (one statement per string).</summary>
    Private Sub NuovoArticolo(IDArt As Integer, Codice As String, Descrizione As String)
        ' The IDs are given explicitly so that the views can join on numbers the test already
        ' knows.
        Sql(DB.DBParams, String.Format("INSERT INTO Articolo (IDArt, Codice, Descrizione) VALUES ({0}, '{1}', '{2}')", IDArt, Codice, Descrizione))
    End Sub

    ''' <summary>
    ''' The item is a structure, since it starts as Nothing and still takes SetDefault. Item.ID is
    ''' filled after AddItem, so AddItem receives it by reference, and the returned copy carries the
    ''' new ID and timestamp.
    ''' </summary>
    Private Function NuovaDistinta(DiBa As ArtDistinteBase, IDArt As Integer, Codice As String) As ArtDistinteBase.ArtDistintaBase
        Dim Item As ArtDistinteBase.ArtDistintaBase = Nothing
        Item.SetDefault()
        Item.IDArt = IDArt
        Item.Codice = Codice
        Item.Descrizione = "Distinta " & Codice
        DiBa.AddItem(Item)
        Return Item
    End Function

#Region "ArtDistinteBase"
    <Fact>
    Public Sub DistinteBase_AddGetUpdListDel()
        NuovoArticolo(11, "DB11", "Pane casereccio")
        Using DiBa As New ArtDistinteBase(DB.DBParams)
            Dim Item As ArtDistinteBase.ArtDistintaBase = Nothing
            ' SetDefault must come first because a Nothing structure leaves every field at its
            ' zero value.
            Item.SetDefault()
            Item.IDArt = 11
            Item.Codice = "DB-PANE"
            Item.Descrizione = "Impasto pane"
            Item.Quantita = 2.5D
            Item.Tempo = 90
            Item.Nota = "forno a legna"
            DiBa.AddItem(Item)
            Assert.True(Item.ID > 0)

            Assert.Equal("DB-PANE", DiBa.GetItemCode(Item.ID))
            ' An unknown ID yields an empty code rather than an exception.
            Assert.Equal("", DiBa.GetItemCode(-5))
            ' The timestamp filled by AddItem must equal the stored one. Both are cast to Byte()
            ' so that Assert.Equal compares contents.
            Assert.Equal(CType(Item.TimeStamp, Byte()), CType(DiBa.GetItemTimeStamp(Item.ID), Byte()))
            Dim Letto = DiBa.GetItem(Item.ID)
            Assert.Equal(11, Letto.IDArt)
            Assert.Equal("Impasto pane", Letto.Descrizione)
            Assert.Equal(2.5D, Letto.Quantita)
            Assert.Equal(90, Letto.Tempo)
            Assert.Equal("forno a legna", Letto.Nota)

            Letto.Quantita = 3D
            DiBa.UpdItem(Letto)
            ' UpdItem writes the new timestamp back into Letto, which is what makes the next
            ' update from Letto succeed.
            Assert.Equal(CType(Letto.TimeStamp, Byte()), CType(DiBa.GetItemTimeStamp(Item.ID), Byte()))

            Dim Lista = DiBa.ItemList(Filter:="IDArt = 11")
            Assert.Equal(1, Lista.Rows.Count)
            ' Rows.Find by ID works because the list's primary key is the ID column.
            Dim Riga = Lista.Rows.Find(Item.ID)
            ' CodArt and DescrArt come from the Articolo row inserted at the start.
            Assert.Equal("DB11", CStr(Riga("CodArt")))
            Assert.Equal("Pane casereccio", CStr(Riga("DescrArt")))

            DiBa.DelItem(Letto)
            Assert.Equal(-1, DiBa.GetItem(Item.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub DistinteBase_CheckItemAndUnknownTimeStamp()
        Using DiBa As New ArtDistinteBase(DB.DBParams)
            Dim Item As ArtDistinteBase.ArtDistintaBase = Nothing
            Item.SetDefault()
            ' After SetDefault the article check fails first. The description is checked only once
            ' IDArt is set.
            Assert.Equal(ArtDistinteBase.CheckItemResult.IDArtErrato, DiBa.CheckItem(Item))
            Item.IDArt = 12
            Assert.Equal(ArtDistinteBase.CheckItemResult.DescrizioneObbligatoria, DiBa.CheckItem(Item))
            Item.Descrizione = "Pizza"
            Assert.Equal(ArtDistinteBase.CheckItemResult.OK, DiBa.CheckItem(Item))

            ' An ID with no row yields Nothing rather than an empty array.
            Assert.Null(DiBa.GetItemTimeStamp(-5))
        End Using
    End Sub

    <Fact>
    Public Sub DistinteBase_StaleTimeStampRejected_DelRemovesComponents()
        Using DiBa As New ArtDistinteBase(DB.DBParams), Comp As New ArtDiBaComponenti(DB.DBParams)
            Dim Testa = NuovaDistinta(DiBa, 13, "DB-ST")
            Dim Riga As ArtDiBaComponenti.ArticoloDistintaBaseComponente = Nothing
            Riga.SetDefault()
            Riga.IDArtDistintaBase = Testa.ID
            Riga.IDCompDistintaBase = 1
            Riga.NumRiga = 1
            Riga.Quantita = 1D
            Comp.AddItem(Riga)

            ' Copying the structure freezes the old timestamp in Vecchia, while UpdItem refreshes
            ' only Testa.
            Dim Vecchia = Testa
            Testa.Tempo = 10
            DiBa.UpdItem(Testa)
            Assert.Throws(Of SqlException)(Sub() DiBa.UpdItem(Vecchia))
            Assert.Throws(Of SqlException)(Sub() DiBa.DelItem(Vecchia))
            ' The refused delete left the component row in place.
            Assert.Equal(1, Comp.Count("IDArtDistintaBase = " & Testa.ID))

            ' Deleting the header also removes its component rows.
            DiBa.DelItem(Testa)
            Assert.Equal(0, Comp.Count("IDArtDistintaBase = " & Testa.ID))
        End Using
    End Sub
#End Region

#Region "ArtDiBaComponenti"
    <Fact>
    Public Sub DiBaComponenti_AddGetUpdListDel()
        ' The component 31 gets a unit 21 and a type 0, which the component read and list join for
        ' their extra fields.
        Sql(DB.DBParams, "INSERT INTO UnitaMisura (IDUnitaMisura, Codice, Sigla) VALUES (21, 'KG', 'kg'); " &
               "INSERT INTO ComponentiDiBa_Tipi (Codice, Descrizione) VALUES (0, 'Materia prima'); " &
               "INSERT INTO ComponentiDiBa (IDCompDistintaBase, Descrizione, CodTipo, PercScarto, IDUnitaMisuraRif) VALUES (31, 'Farina', 0, 2.5, 21)")
        Using DiBa As New ArtDistinteBase(DB.DBParams), Comp As New ArtDiBaComponenti(DB.DBParams)
            Dim Testa = NuovaDistinta(DiBa, 14, "DB-COMP")
            Dim Righe As New List(Of ArtDiBaComponenti.ArticoloDistintaBaseComponente)
            ' Rows are added in reverse (2, then 1), so the list sorted by NumRiga differs from
            ' insertion order. Righe(0) is row 2 and Righe(1) is row 1.
            For NumRiga As Integer = 2 To 1 Step -1
                Dim R As ArtDiBaComponenti.ArticoloDistintaBaseComponente = Nothing
                R.SetDefault()
                R.IDArtDistintaBase = Testa.ID
                R.IDCompDistintaBase = 31
                R.NumRiga = NumRiga
                R.IDUnitaMisura = 21
                ' Row 1 gets 0.75 and row 2 gets 1.5, so the quantities tell the rows apart.
                R.Quantita = 0.75D * NumRiga
                R.Costo = 1.2D
                R.Fisso = (NumRiga = 1)
                Assert.Equal(ArtDiBaComponenti.CheckItemResult.OK, Comp.CheckItem(R))
                Comp.AddItem(R)
                Assert.True(R.ID > 0)
                Righe.Add(R)
            Next

            Dim Filtro As String = "IDArtDistintaBase = " & Testa.ID
            ' Sorted by NumRiga, row 1 (Righe(1)) comes before row 2 (Righe(0)). IDs are Long.
            Assert.Equal(New Long() {Righe(1).ID, Righe(0).ID}, Comp.GetItemIDs(Filtro, "NumRiga"))
            Assert.Equal(2, Comp.Count(Filtro))

            Dim Letto = Comp.GetItem(Righe(1).ID)
            Assert.Equal(0.75D, Letto.Quantita)
            Assert.True(Letto.Fisso)
            ' Descrizione, DescrTipo, PercScarto and IDUnitaMisuraRif are joined from the
            ' component master rows, not stored on the line.
            Assert.Equal("Farina", Letto.Descrizione)
            Assert.Equal("Materia prima", Letto.DescrTipo)
            Assert.Equal(2.5D, Letto.PercScarto)
            Assert.Equal(21, Letto.IDUnitaMisuraRif)

            Letto.Quantita = 1D
            Letto.Nota = "setacciata"
            Comp.UpdItem(Letto)
            Assert.Equal(CType(Letto.TimeStamp, Byte()), CType(Comp.GetItemTimeStamp(Letto.ID), Byte()))
            Assert.Equal("setacciata", Comp.GetItem(Letto.ID).Nota)

            Dim Lista = Comp.ItemList(Filter:=Filtro)
            Dim Riga = Lista.Rows.Find(Letto.ID)
            Assert.Equal("kg", CStr(Riga("SiglaUM")))

            Dim UM As New DataTable
            UM.Columns.Add("IDUnitaMisura", GetType(Integer))
            UM.Columns.Add("Sigla", GetType(String))
            ' The unit table is keyed by IDUnitaMisura, and Item2DataRow takes SiglaUM from it.
            UM.PrimaryKey = {UM.Columns(0)}
            UM.Rows.Add(21, "kg")
            ' The schema table has the list's columns and no rows, which gives a blank row to
            ' fill.
            Dim Schema = Comp.ItemListSchema()
            Assert.Equal(0, Schema.Rows.Count)
            Dim Nuova = Schema.NewRow()
            Comp.Item2DataRow(Letto, Nuova, UM)
            Assert.Equal("kg", CStr(Nuova("SiglaUM")))
            Assert.Equal("Farina", CStr(Nuova("Descrizione")))

            ' Righe(1) still holds the insert timestamp, because Letto, a separate copy, took the
            ' update.
            Assert.Throws(Of SqlException)(Sub() Comp.DelItem(Righe(1)))
            Comp.DelItem(Letto)
            ' Only row 2 is left, since row 1 was deleted through its current copy.
            Assert.Equal(1, Comp.Count(Filtro))
        End Using
    End Sub

    <Fact>
    Public Sub DiBaComponenti_CheckItem()
        ' This instance has no DBParams, and the test calls only CheckItem on it.
        Using Comp As New ArtDiBaComponenti()
            Dim R As ArtDiBaComponenti.ArticoloDistintaBaseComponente = Nothing
            R.SetDefault()
            ' The component ID is checked before the quantity.
            Assert.Equal(ArtDiBaComponenti.CheckItemResult.IDComponenteDistintaBaseErrato, Comp.CheckItem(R))
            R.IDCompDistintaBase = 5
            Assert.Equal(ArtDiBaComponenti.CheckItemResult.QuantitaObbligatoria, Comp.CheckItem(R))
        End Using
    End Sub
#End Region

#Region "ArtDiBaVend"
    <Fact>
    Public Sub DiBaVend_AddGetUpdListDel()
        NuovoArticolo(41, "MENU41", "Menu pranzo")
        NuovoArticolo(42, "ACQUA", "Acqua naturale")
        Sql(DB.DBParams, "INSERT INTO UnitaMisura (IDUnitaMisura, Codice, Sigla) VALUES (22, 'PZ', 'pz')")
        Using Vend As New ArtDiBaVend(DB.DBParams)
            ' Article 42 gets its own row 7 first, so GetItemID must match on the article as well
            ' as the row number.
            Sql(DB.DBParams, "INSERT INTO Articolo_DistintaBaseVend (IDArt, IDArtComponente, NumRiga) VALUES (42, 41, 7)")
            Dim Item As ArtDiBaVend.Componente = Nothing
            Item.SetDefault()
            Item.IDArt = 41
            Item.IDArtComponente = 42
            Item.NumRiga = 7
            Item.IDUnitaMisura = 22
            Item.Quantita = 2D
            Item.Nota = "fredda"
            Vend.AddItem(Item)
            Assert.True(Item.ID > 0)
            Assert.Equal(Item.ID, Vend.GetItemID(41, 7))      ' not article 42's row 7
            ' IDs here are Long, and a missing row gives -1L.
            Assert.Equal(-1L, Vend.GetItemID(41, 99))

            Dim Letto = Vend.GetItem(Item.ID)
            Assert.Equal(42, Letto.IDArtComponente)
            Assert.Equal(2D, Letto.Quantita)
            Assert.Equal("fredda", Letto.Nota)

            ' Vecchio is a value copy and keeps the insert timestamp after Letto is updated.
            Dim Vecchio = Letto
            Letto.Quantita = 3D
            Vend.UpdItem(Letto)
            Assert.Throws(Of SqlException)(Sub() Vend.UpdItem(Vecchio))
            Assert.Throws(Of SqlException)(Sub() Vend.DelItem(Vecchio))

            Dim Riga = Vend.ItemList(Filter:="IDArt = 41").Rows.Find(Item.ID)
            ' Codice and Descrizione come from the component article 42. SiglaUM comes from unit
            ' 22.
            Assert.Equal({"ACQUA", "Acqua naturale", "pz"}, {CStr(Riga("Codice")), CStr(Riga("Descrizione")), CStr(Riga("SiglaUM"))})

            Vend.DelItem(Letto)
            Assert.Equal(-1L, Vend.GetItem(Item.ID).ID)
        End Using
    End Sub
#End Region

#Region "ArtPVHoReCa"
    <Fact>
    Public Sub HoReCa_AddGetUpdListDel()
        ' PV 61 belongs to cluster 71, where article 51 has assortment status 3, and reparto 81
        ' exists for the join.
        Sql(DB.DBParams, "INSERT INTO Articolo (IDArt, Codice, Descrizione, IDRepartoCassa) VALUES (51, 'CAFFE', 'Caffe espresso', 5); " &
               "INSERT INTO ClusterPrezzi (IDClusterPrezzi, Codice) VALUES (71, 'BAR'); " &
               "INSERT INTO PuntoVendita (IDPV, Codice, IDClusterPrezzi) VALUES (61, 'PV61', 71); " &
               "INSERT INTO Articolo_PrezzoVendCluster (IDClusterPrezzi, IDArt, CodStatoAssortimento) VALUES (71, 51, 3); " &
               "INSERT INTO HoReCaReparto (IDHoReCaReparto, Codice, Descrizione) VALUES (81, 'BAR', 'Banco bar')")
        Using HoReCa As New ArtPVHoReCa(DB.DBParams)
            ' With no row yet, the article reads as not active and the IDs are -1L.
            Assert.False(HoReCa.ItemAttivo(61, 51))
            Assert.Equal(-1L, HoReCa.GetItemID(61, 51))
            Assert.Equal(-1L, HoReCa.GetItem(61, 51).ID)

            Dim Item As ArtPVHoReCa.ArtHoReCa = Nothing
            Item.SetDefault()
            ' After SetDefault the first failure reported is the missing HoReCa reparto.
            Assert.Equal(ArtPVHoReCa.CheckItemResult.IDHoReCaRepartoObbligatorio, HoReCa.CheckItem(Item))
            Item.IDPV = 61
            Item.IDArt = 51
            Item.Attivo = True
            Item.PreferitiBAR = True
            Item.IDHoReCaReparto = 81
            Item.CodTipoCalcoloPrezzoArtCombinazione = ArtPVHoReCa.TipoCalcoloPrzArtCombinazione.PrezzoMax
            Item.MaxGustiArtCombinazione = 3
            Assert.Equal(ArtPVHoReCa.CheckItemResult.OK, HoReCa.CheckItem(Item))
            HoReCa.AddItem(Item)
            Assert.True(Item.ID > 0)

            Assert.True(HoReCa.ItemAttivo(61, 51))
            Assert.Equal(Item.ID, HoReCa.GetItemID(61, 51))
            Dim Letto = HoReCa.GetItem(61, 51)
            ' The test never set a background colour, so &HFFFFFF is what a new row gets.
            Assert.Equal(&HFFFFFF, Letto.TastoColoreSfondo)
            Assert.True(Letto.PreferitiBAR)
            Assert.Equal(ArtPVHoReCa.TipoCalcoloPrzArtCombinazione.PrezzoMax, Letto.CodTipoCalcoloPrezzoArtCombinazione)
            Assert.Equal(CByte(3), Letto.MaxGustiArtCombinazione)
            ' IDRepartoCassa comes from the Articolo row. CodStatoAssortimento comes from the
            ' cluster price row reached through the PV's cluster.
            Assert.Equal(5, Letto.IDRepartoCassa)
            Assert.Equal(3S, Letto.CodStatoAssortimento)

            Dim Vecchio = Letto
            Letto.Attivo = False
            HoReCa.UpdItem(Letto)
            ' ItemAttivo follows the stored Attivo flag, so the update is seen at once.
            Assert.False(HoReCa.ItemAttivo(61, 51))
            Assert.Throws(Of SqlException)(Sub() HoReCa.UpdItem(Vecchio))
            Assert.Throws(Of SqlException)(Sub() HoReCa.DelItem(Vecchio))

            Dim Lista = HoReCa.ItemList(Filter:="IDPV = 61")
            ' The list is keyed by the pair (IDPV, IDArt).
            Dim Riga = Lista.Rows.Find(New Object() {61, 51})
            ' The reparto code and description are taken from the joined HoReCaReparto columns.
            Dim DaRiga = ArtPVHoReCa.DataRow2Item(Riga)
            Assert.Equal("BAR", DaRiga.HoReCaCodReparto)
            Assert.Equal("Banco bar", DaRiga.HoReCaDescrReparto)
            Assert.Equal(ArtPVHoReCa.TipoCalcoloPrzArtCombinazione.PrezzoMax, DaRiga.CodTipoCalcoloPrezzoArtCombinazione)
            DaRiga.CodTipoCalcoloPrezzoArtCombinazione = ArtPVHoReCa.TipoCalcoloPrzArtCombinazione.Mediata
            ArtPVHoReCa.Item2DataRow(DaRiga, Riga)
            ' Item2DataRow stores the enum as its number, so Mediata is written as 3.
            Assert.Equal(3, CInt(Riga("CodTipoCalcoloPrezzoArtCombinazione")))

            HoReCa.DelItem(Letto)
            Assert.Equal(-1L, HoReCa.GetItemID(61, 51))
        End Using
    End Sub
#End Region

#Region "ArtPVHoReCaArtComposto"
    ''' <summary>
    ''' Every menu row belongs to PV 62 and article 91, so a row differs only by submenu, row number
    ''' and entity.
    ''' </summary>
    Private Function RigaMenu(NumRiga As Integer, SottoMenu As Byte, Tipo As ArtPVHoReCaArtComposto.TipoEntitaAnag,
                              IDEntita As Integer) As ArtPVHoReCaArtComposto.ArtHoReCaArtComposto
        Dim R As ArtPVHoReCaArtComposto.ArtHoReCaArtComposto = Nothing
        R.SetDefault()
        R.IDPV = 62
        R.IDArt = 91
        R.NumRiga = NumRiga
        R.CodSottoMenu = SottoMenu
        R.CodTipoEntitaAnag = Tipo
        R.IDEntitaAnag = IDEntita
        Return R
    End Function

    <Fact>
    Public Sub HoReCaArtComposto_RewriteMenu()
        NuovoArticolo(91, "MENU91", "Menu bar")
        NuovoArticolo(92, "PANINO", "Panino")
        NuovoArticolo(93, "BIBITA", "Bibita")
        Sql(DB.DBParams, "INSERT INTO HoReCa_TipiEntitaAnag (Codice, Descrizione) VALUES (1, 'Articolo'); " &
               "INSERT INTO HoReCa_TipiEntitaAnag (Codice, Descrizione) VALUES (2, 'Variante')")
        Dim Filtro As String = "IDPV = 62 AND IDArt = 91"
        Using Menu As New ArtPVHoReCaArtComposto(DB.DBParams)
            For Each R In {RigaMenu(1, 1, ArtPVHoReCaArtComposto.TipoEntitaAnag.Articolo, 92),
                           RigaMenu(2, 1, ArtPVHoReCaArtComposto.TipoEntitaAnag.Articolo, 93),
                           RigaMenu(1, 2, ArtPVHoReCaArtComposto.TipoEntitaAnag.Variante, 93)}
                Menu.AddItem(R)
            Next
            Assert.Equal(3, Menu.Count(Filtro))

            ' The key order is IDPV, IDArt, CodSottoMenu, NumRiga, so (2, 1) is submenu 2 row 1:
            ' the Variante line.
            Dim Letto = Menu.GetItem(62, 91, 2, 1)
            Assert.Equal(ArtPVHoReCaArtComposto.TipoEntitaAnag.Variante, Letto.CodTipoEntitaAnag)
            Assert.Equal(93, Letto.IDEntitaAnag)

            Dim Lista = Menu.ItemList(Filter:=Filtro, Sort:="CodSottoMenu, NumRiga")
            Assert.Equal(3, Lista.Rows.Count)
            ' Submenu 1 row 2 is the article line for entity 93, so the view shows BIBITA and the
            ' type "Articolo".
            Dim Riga = Lista.Rows.Find(New Object() {62, 91, 1, 2})
            Assert.Equal("BIBITA", CStr(Riga("CodArt")))
            Assert.Equal("Articolo", CStr(Riga("DescrTipoEntitaAnag")))
            Dim DaRiga = Menu.DataRow2Item(Riga)
            Assert.Equal(93, DaRiga.IDEntitaAnag)

            Dim Tipi As New DataTable
            Tipi.Columns.Add("Codice", GetType(Integer))
            Tipi.Columns.Add("Descrizione", GetType(String))
            Tipi.Rows.Add(1, "Articolo")
            Tipi.Rows.Add(2, "Variante")
            Dim TipiVar As New DataTable
            TipiVar.Columns.Add("Codice", GetType(Integer))
            TipiVar.Columns.Add("Descrizione", GetType(String))
            TipiVar.Rows.Add(1, "Standard")
            ' The variant type picks "Standard" from TipiVar, and Item2DataRow appends it to the
            ' entity type text.
            Letto.CodTipoVariante = Articoli.HoReCaTipoVar.Standard
            Dim RigaVar = Lista.Rows.Find(New Object() {62, 91, 2, 1})
            ' Letto is the Variante line, and the result is "Variante - Standard" on the matching
            ' list row.
            Menu.Item2DataRow(Letto, RigaVar, Tipi, TipiVar)
            Assert.Equal("Variante - Standard", CStr(RigaVar("DescrTipoEntitaAnag")))

            ' ClearAllRows empties the menu of PV 62 and article 91, so it can be written again
            ' from the first row.
            Menu.ClearAllRows(62, 91)
            Assert.Equal(0, Menu.Count(Filtro))
            Menu.AddItem(RigaMenu(1, 1, ArtPVHoReCaArtComposto.TipoEntitaAnag.Articolo, 93))
            Assert.Equal(1, Menu.Count(Filtro))
            Assert.Equal(93, Menu.GetItem(62, 91, 1, 1).IDEntitaAnag)
        End Using
    End Sub
#End Region

#Region "ArtImgEComm"
    <Fact>
    Public Sub ImgEComm_AddGetUpdListDel()
        NuovoArticolo(101, "IMG101", "Articolo con immagini")
        Using Img As New ArtImgEComm(DB.DBParams)
            Dim Item As ArtImgEComm.ArtImgECommItem = Nothing
            Item.SetDefault()
            Item.IDArt = 101
            Item.PathImmagine = "img\101\fronte.jpg"
            Img.AddItem(Item)
            Assert.True(Item.ID > 0)

            Dim Letto = Img.GetItem(Item.ID)
            Assert.Equal("img\101\fronte.jpg", Letto.PathImmagine)
            ' The flag starts False after SetDefault and changes only through UpdItem.
            Assert.False(Letto.FLImgToEComm)

            ' Vecchio keeps the insert timestamp, which is why the two calls below are refused.
            Dim Vecchio = Letto
            Letto.FLImgToEComm = True
            Img.UpdItem(Letto)
            Assert.True(Img.GetItem(Item.ID).FLImgToEComm)
            Assert.Throws(Of SqlException)(Sub() Img.UpdItem(Vecchio))
            Assert.Throws(Of SqlException)(Sub() Img.DelItem(Vecchio))

            Dim Lista = Img.ItemList(Filter:="IDArt = 101")
            ' CodArt is joined from the Articolo row inserted at the start.
            Assert.Equal("IMG101", CStr(Lista.Rows.Find(Item.ID)("CodArt")))

            Img.DelItem(Letto)
            Assert.Equal(-1L, Img.GetItem(Item.ID).ID)
        End Using
    End Sub
#End Region

#Region "ArtInfoEtichettaProdotto"
    <Fact>
    Public Sub InfoEtichettaProdotto_AddItemsSavesTheTableAgain()
        Sql(DB.DBParams, "INSERT INTO InfoEtichettaProdotto (Codice, Descrizione) VALUES (1, 'Ingredienti'); " &
               "INSERT INTO InfoEtichettaProdotto (Codice, Descrizione) VALUES (2, 'Allergeni')")
        Using Info As New ArtInfoEtichettaProdotto(DB.DBParams)
            Dim Item As ArtInfoEtichettaProdotto.ArtInfoEtichettaProdottoItem = Nothing
            Item.SetDefault()
            Item.IDArt = 111
            Item.Codice = 1
            Item.ValoreInfo1 = "farina, acqua"
            Info.AddItem(Item)

            Dim Lista = Info.ItemList(Filter:="IDArt = 111")
            ' The list is keyed by (IDArt, Codice), and Descrizione comes from
            ' InfoEtichettaProdotto.
            Assert.Equal("Ingredienti", CStr(Lista.Rows.Find(New Object() {111, 1})("Descrizione")))

            ' the caller edits the list and saves the whole table again
            Lista.Rows.Find(New Object() {111, 1})("ValoreInfo1") = "farina, acqua, sale"
            ' A new row is added only to the in-memory list. It reaches the database through
            ' AddItems below.
            Lista.Rows.Add(111, 2, "Allergeni", "glutine", "", Nothing)
            ' Passing -1 keeps each row's own IDArt. The saved table then holds the edited row 1
            ' and the new row 2.
            Info.AddItems(Lista, -1)
            ' Sorted by Codice, row 0 is code 1 and row 1 is code 2.
            Dim Salvata = Info.ItemList(Filter:="IDArt = 111", Sort:="Codice")
            Assert.Equal(2, Salvata.Rows.Count)
            Assert.Equal("farina, acqua, sale", CStr(Salvata.Rows(0)("ValoreInfo1")))
            Assert.Equal("glutine", CStr(Salvata.Rows(1)("ValoreInfo1")))

            ' copied to another article
            Info.AddItems(Salvata, 112)
            Assert.Equal(2, Info.ItemList(Filter:="IDArt = 112").Rows.Count)
            ' DataRow2Item applies the same override, so a row read from article 111 comes back as
            ' article 112.
            Assert.Equal(112, Info.DataRow2Item(Salvata.Rows(0), 112).IDArt)
        End Using
    End Sub
#End Region

End Class
