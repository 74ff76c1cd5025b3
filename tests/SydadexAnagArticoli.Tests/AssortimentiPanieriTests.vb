Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Sydadex.Anag.Articoli
Imports Sydadex.DB.SqlServer
Imports Xunit

''' <summary>AssortimentiArt, AssortimentiArt_Art, PanieriArt and PanieriArtArt against the SQL Server stand-in.</summary>
Public Class AssortimentiPanieriTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' One fixture is shared by every test in the class, so the codes carry per-test prefixes (AS-,
    ''' PA-).
    ''' </summary>
    Private ReadOnly DB As StandInFixture

    Public Sub New(Fixture As StandInFixture)
        DB = Fixture
    End Sub

    ''' <summary>
    ''' The articles get only a code and a description on top of SetDefault; their IDs come back in
    ''' the same order as the codes.
    ''' </summary>
    Private Function NuoviArticoli(ParamArray Codici() As String) As Collection(Of Integer)
        Dim IDs As New Collection(Of Integer)
        Using Art As New Articoli(DB.DBParams)
            For Each Codice In Codici
                Dim Item As New Articoli.Articolo
                Item.SetDefault()
                Item.Codice = Codice : Item.Descrizione = "Articolo " & Codice
                Art.AddItem(Item)
                IDs.Add(Item.ID)
            Next
        End Using
        Return IDs
    End Function

    <Fact>
    Public Sub Assortimenti_AddGetUpdDelCheck_WithArticles()
        Dim IDs = NuoviArticoli("AS-A1", "AS-A2")
        Using Ass As New AssortimentiArt(DB.DBParams), AssArt As New AssortimentiArt_Art(DB.DBParams)
            Dim Item As New AssortimentiArt.AssortimentoArt
            Item.SetDefault()
            Item.Codice = "AS-01" : Item.Descrizione = "Assortimento" : Item.Nota = "nota"
            Ass.AddItem(Item)
            AssArt.AddItems(Item.ID, IDs)
            ' A billing customer pointing at the assortment is what makes NumCliFatt 1; NumArt
            ' counts the two linked articles.
            Sql(DB.DBParams, "INSERT INTO ClienteFatt (IDAssortimentoArt) VALUES ({0})", Item.ID)
            Dim Letto = Ass.GetItem(Item.ID)
            Assert.Equal("nota", Letto.Nota)
            Assert.Equal(2, Letto.NumArt)
            Assert.Equal(1, Letto.NumCliFatt)
            Dim Righe = AssArt.ItemList(Filter:="IDAssortimentoArt = " & Item.ID, Sort:="CodArt")
            Assert.Equal({"AS-A1", "AS-A2"}, Righe.Rows.Cast(Of DataRow).Select(Function(R) R(AssortimentiArt_Art.TableField_CodArt).ToString).ToArray())

            ' AssortimentoArt is a structure, so Nuovo is a copy and Item keeps its real ID. An ID
            ' of -1 makes the check treat Nuovo as new, so code AS-01 clashes.
            Dim Nuovo = Item
            Nuovo.ID = -1
            Assert.Equal(AssortimentiArt.CheckItemResult.CodiceNonUnivoco, Ass.CheckItem(Nuovo))
            Nuovo.Codice = "AS-02" : Nuovo.Descrizione = ""
            Assert.Equal(AssortimentiArt.CheckItemResult.DescrizioneObbligatoria, Ass.CheckItem(Nuovo))
            Assert.Equal(AssortimentiArt.CheckItemResult.OK, Ass.CheckItem(Letto))

            Letto.Descrizione = "variato"
            Ass.UpdItem(Letto)
            Assert.Equal("variato", Ass.GetItem(Item.ID).Descrizione)
            ' Item still holds the row version from AddItem, which is stale after Letto's update,
            ' so both calls fail.
            Assert.Throws(Of SqlException)(Sub() Ass.UpdItem(Item))
            Assert.Throws(Of SqlException)(Sub() Ass.DelItem(Item))

            AssArt.ClearAll(Item.ID)
            Assert.Equal(0, Ass.GetItem(Item.ID).NumArt)
            ' The articles are linked again before the delete, and DelItem is expected to remove
            ' those link rows as well.
            AssArt.AddItems(Item.ID, IDs)
            Ass.DelItem(Letto)
            Assert.Equal(-1, Ass.GetItem(Item.ID).ID)
            Assert.Equal(0, CInt(Sql(DB.DBParams, "SELECT COUNT(*) FROM AssortimentoArt_Articoli WHERE IDAssortimentoArt = " & Item.ID)))
        End Using
    End Sub

    <Fact>
    Public Sub Panieri_AddGetUpdDelCheck_WithArticles()
        Dim IDs = NuoviArticoli("PA-A1", "PA-A2", "PA-A3")
        Using Pan As New PanieriArt(DB.DBParams), PanArt As New PanieriArtArt(DB.DBParams)
            Dim Item As New PanieriArt.PaniereArt
            Item.SetDefault()
            Item.Codice = "PA-01" : Item.Descrizione = "Paniere"
            Pan.AddItem(Item)
            Dim Letto = Pan.GetItem(Item.ID)
            Assert.Equal("Paniere", Letto.Descrizione)

            Dim Conta = "SELECT COUNT(*) FROM PaniereArt_Articoli WHERE IDPaniereArt = " & Item.ID
            PanArt.AddItems(Item.ID, IDs)
            Assert.Equal(3, CInt(Sql(DB.DBParams, Conta)))
            ' The link is identified by the basket and article pair; deleting it removes only that
            ' article, leaving 2 of 3.
            Dim Legame As New PanieriArtArt.PaniereArtArt With {.IDPaniereArt = Item.ID, .IDArt = IDs(1)}
            PanArt.DelItem(Legame)
            Assert.Equal(0, CInt(Sql(DB.DBParams, Conta & " AND IDArt = " & IDs(1))))
            Assert.Equal(2, CInt(Sql(DB.DBParams, Conta)))
            PanArt.AddItem(Legame)
            Assert.Equal(3, CInt(Sql(DB.DBParams, Conta)))
            PanArt.ClearAll(Item.ID)
            Assert.Equal(0, CInt(Sql(DB.DBParams, Conta)))

            Dim Nuovo As New PanieriArt.PaniereArt
            Nuovo.SetDefault()
            Nuovo.Descrizione = "Nuovo"
            ' The second argument turns the required-code rule on; with False, an empty code
            ' passes.
            Assert.Equal(PanieriArt.CheckItemResult.CodiceObbligatorio, Pan.CheckItem(Nuovo, True))
            Assert.Equal(PanieriArt.CheckItemResult.OK, Pan.CheckItem(Nuovo, False))
            Nuovo.Codice = "PA-01"
            Assert.Equal(PanieriArt.CheckItemResult.CodiceNonUnivoco, Pan.CheckItem(Nuovo, True))
            Nuovo.Codice = "PA-02" : Nuovo.Descrizione = ""
            Assert.Equal(PanieriArt.CheckItemResult.DescrizioneObbligatoria, Pan.CheckItem(Nuovo, True))
            Assert.Equal(PanieriArt.CheckItemResult.OK, Pan.CheckItem(Letto, True))

            Letto.Nota = "nota variata"
            Pan.UpdItem(Letto)
            Assert.Equal("nota variata", Pan.GetItem(Item.ID).Nota)
            ' Item's row version is from before Letto's update, so both calls fail.
            Assert.Throws(Of SqlException)(Sub() Pan.UpdItem(Item))
            Assert.Throws(Of SqlException)(Sub() Pan.DelItem(Item))
            ' After re-linking the three articles, deleting the basket also removes its link rows.
            PanArt.AddItems(Item.ID, IDs)
            Pan.DelItem(Letto)
            Assert.Equal(-1, Pan.GetItem(Item.ID).ID)
            Assert.Equal(0, CInt(Sql(DB.DBParams, Conta)))
        End Using
    End Sub

End Class
