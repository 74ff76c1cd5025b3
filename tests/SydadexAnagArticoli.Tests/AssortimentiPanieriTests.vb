Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Sydadex.Anag.Articoli
Imports Sydadex.DB.SqlServer
Imports Xunit

''' <summary>AssortimentiArt, AssortimentiArt_Art, PanieriArt and PanieriArtArt against the SQL Server stand-in.</summary>
Public Class AssortimentiPanieriTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly DB As StandInFixture

    Public Sub New(Fixture As StandInFixture)
        DB = Fixture
    End Sub

    Private Function NuoviArticoli(ByVal ParamArray Codici() As String) As Collection(Of Integer)
        Dim IDs As New Collection(Of Integer)
        Using Art As New Articoli(DB.DBParams)
            For Each Codice In Codici
                Dim Item As New Articoli.Articolo
                Item.SetDefault()
                Item.Codice = Codice
                Item.Descrizione = "Articolo " & Codice
                Art.AddItem(Item)
                IDs.Add(Item.ID)
            Next
        End Using
        Return IDs
    End Function

    Private Function Conta(ByVal SQL As String) As Integer
        Using Conn As SqlConnection = New MSSqlServer().OpenDBConn(DB.DBParams, 400, 120)
            Return CInt(New MSSqlServer().ExecuteScalar(SQL, Conn))
        End Using
    End Function

    <Fact>
    Public Sub Assortimenti_AddGetUpdDel_WithArticles()
        Dim IDs = NuoviArticoli("AS-A1", "AS-A2")
        Using Ass As New AssortimentiArt(DB.DBParams), AssArt As New AssortimentiArt_Art(DB.DBParams)
            Dim Item As New AssortimentiArt.AssortimentoArt
            Item.SetDefault()
            Item.Codice = "AS-01"
            Item.Descrizione = "Assortimento uno"
            Item.Nota = "nota"
            Ass.AddItem(Item)
            Assert.True(Item.ID > 0)

            AssArt.AddItems(Item.ID, IDs)
            Using Conn As SqlConnection = New MSSqlServer().OpenDBConn(DB.DBParams, 400, 120)
                Call New MSSqlServer().ExecuteNonQuery(String.Format("INSERT INTO ClienteFatt (Codice, IDAssortimentoArt) VALUES ('CF1', {0})", Item.ID), Conn, 30)
            End Using
            Dim Letto = Ass.GetItem(Item.ID)
            Assert.Equal("AS-01", Letto.Codice)
            Assert.Equal("nota", Letto.Nota)
            Assert.Equal(2, Letto.NumArt)
            Assert.Equal(1, Letto.NumCliFatt)
            Dim Righe = AssArt.ItemList(Filter:=String.Format("IDAssortimentoArt = {0}", Item.ID), Sort:="CodArt")
            Assert.Equal({"AS-A1", "AS-A2"}, Righe.Rows.Cast(Of DataRow).Select(Function(R) R(AssortimentiArt_Art.TableField_CodArt).ToString).ToArray())

            Letto.Descrizione = "Assortimento variato"
            Ass.UpdItem(Letto)
            Assert.Equal("Assortimento variato", Ass.GetItem(Item.ID).Descrizione)
            Assert.Throws(Of SqlException)(Sub() Ass.UpdItem(Item))
            Assert.Throws(Of SqlException)(Sub() Ass.DelItem(Item))

            AssArt.ClearAll(Item.ID)
            Assert.Equal(0, Ass.GetItem(Item.ID).NumArt)
            AssArt.AddItems(Item.ID, IDs)
            Ass.DelItem(Letto)
            Assert.Equal(-1, Ass.GetItem(Item.ID).ID)
            Assert.Equal(0, Conta(String.Format("SELECT COUNT(*) FROM AssortimentoArt_Articoli WHERE IDAssortimentoArt = {0}", Item.ID)))
        End Using
    End Sub

    <Fact>
    Public Sub Assortimenti_CheckItem()
        Using Ass As New AssortimentiArt(DB.DBParams)
            Dim Esistente As New AssortimentiArt.AssortimentoArt
            Esistente.SetDefault()
            Esistente.Codice = "AS-CK"
            Esistente.Descrizione = "Esistente"
            Ass.AddItem(Esistente)

            Dim Nuovo As New AssortimentiArt.AssortimentoArt
            Nuovo.SetDefault()
            Nuovo.Codice = "AS-CK"
            Nuovo.Descrizione = "Nuovo"
            Assert.Equal(AssortimentiArt.CheckItemResult.CodiceNonUnivoco, Ass.CheckItem(Nuovo))
            Nuovo.Codice = "AS-CK2"
            Nuovo.Descrizione = ""
            Assert.Equal(AssortimentiArt.CheckItemResult.DescrizioneObbligatoria, Ass.CheckItem(Nuovo))
            Assert.Equal(AssortimentiArt.CheckItemResult.OK, Ass.CheckItem(Esistente))
        End Using
    End Sub

    <Fact>
    Public Sub Panieri_AddGetUpdDel_WithArticles()
        Dim IDs = NuoviArticoli("PA-A1", "PA-A2", "PA-A3")
        Using Pan As New PanieriArt(DB.DBParams), PanArt As New PanieriArtArt(DB.DBParams)
            Dim Item As New PanieriArt.PaniereArt
            Item.SetDefault()
            Item.Codice = "PA-01"
            Item.Descrizione = "Paniere uno"
            Pan.AddItem(Item)
            Assert.True(Item.ID > 0)
            Dim Letto = Pan.GetItem(Item.ID)
            Assert.Equal("Paniere uno", Letto.Descrizione)

            Dim Filtro = String.Format("SELECT COUNT(*) FROM PaniereArt_Articoli WHERE IDPaniereArt = {0}", Item.ID)
            PanArt.AddItems(Item.ID, IDs)
            Assert.Equal(3, Conta(Filtro))
            Dim Legame As New PanieriArtArt.PaniereArtArt
            Legame.IDPaniereArt = Item.ID
            Legame.IDArt = IDs(1)
            PanArt.DelItem(Legame)
            Assert.Equal(0, Conta(Filtro & " AND IDArt = " & IDs(1)))
            Assert.Equal(2, Conta(Filtro))
            PanArt.AddItem(Legame)
            Assert.Equal(3, Conta(Filtro))
            PanArt.ClearAll(Item.ID)
            Assert.Equal(0, Conta(Filtro))

            Letto.Nota = "nota variata"
            Pan.UpdItem(Letto)
            Assert.Equal("nota variata", Pan.GetItem(Item.ID).Nota)
            Assert.Throws(Of SqlException)(Sub() Pan.UpdItem(Item))
            Assert.Throws(Of SqlException)(Sub() Pan.DelItem(Item))
            PanArt.AddItems(Item.ID, IDs)
            Pan.DelItem(Letto)
            Assert.Equal(-1, Pan.GetItem(Item.ID).ID)
            Assert.Equal(0, Conta(Filtro))
        End Using
    End Sub

    <Fact>
    Public Sub Panieri_CheckItem()
        Using Pan As New PanieriArt(DB.DBParams)
            Dim Esistente As New PanieriArt.PaniereArt
            Esistente.SetDefault()
            Esistente.Codice = "PA-CK"
            Esistente.Descrizione = "Esistente"
            Pan.AddItem(Esistente)

            Dim Nuovo As New PanieriArt.PaniereArt
            Nuovo.SetDefault()
            Nuovo.Descrizione = "Nuovo"
            Assert.Equal(PanieriArt.CheckItemResult.CodiceObbligatorio, Pan.CheckItem(Nuovo, True))
            Assert.Equal(PanieriArt.CheckItemResult.OK, Pan.CheckItem(Nuovo, False))
            Nuovo.Codice = "PA-CK"
            Assert.Equal(PanieriArt.CheckItemResult.CodiceNonUnivoco, Pan.CheckItem(Nuovo, True))
            Nuovo.Codice = "PA-CK2"
            Nuovo.Descrizione = ""
            Assert.Equal(PanieriArt.CheckItemResult.DescrizioneObbligatoria, Pan.CheckItem(Nuovo, True))
            Assert.Equal(PanieriArt.CheckItemResult.OK, Pan.CheckItem(Esistente, True))
        End Using
    End Sub

End Class
