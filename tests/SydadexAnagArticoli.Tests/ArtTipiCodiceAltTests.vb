Imports System.Data.SqlClient
Imports Sydadex.Anag.Articoli
Imports Xunit

''' <summary>ArtTipiCodiceAlt (types of alternative article codes) against the SQL Server stand-in.</summary>
Public Class ArtTipiCodiceAltTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' xUnit builds one fixture for the whole class and passes it to each test, so rows from one
    ''' test stay in the database for the others; each test therefore uses its own code prefix (RT-,
    ''' ST-, CK-), and the filters match on that prefix.
    ''' </summary>
    Private ReadOnly DB As StandInFixture

    Public Sub New(Fixture As StandInFixture)
        DB = Fixture
    End Sub

    ''' <summary>
    ''' Assigning Nothing and then calling SetDefault works because ArtTipoCodiceAlt is a structure:
    ''' Nothing is its zero value, and the stale-timestamp test depends on this copy behaviour. The
    ''' note is built from the code, so "RT-INT" gives "nota RT-INT".
    ''' </summary>
    Private Function NuovoTipo(Codice As String, Descrizione As String) As ArtTipiCodiceAlt.ArtTipoCodiceAlt
        Dim Item As ArtTipiCodiceAlt.ArtTipoCodiceAlt = Nothing
        Item.SetDefault()
        Item.Codice = Codice
        Item.Descrizione = Descrizione
        Item.Nota = "nota " & Codice
        Return Item
    End Function

    <Fact>
    Public Sub AddGetUpdDel_RoundTrip()
        Using Tipi As New ArtTipiCodiceAlt(DB.DBParams)
            Dim A = NuovoTipo("RT-EAN", "Codice EAN")
            Dim B = NuovoTipo("RT-INT", "Codice interno")
            Tipi.AddItem(A)
            Tipi.AddItem(B)
            ' A is a structure, so the new ID and TimeStamp are visible here only because AddItem
            ' writes them back into the caller's variable.
            Assert.True(A.ID > 0)
            Assert.NotEqual(A.ID, B.ID)

            Dim Letto = Tipi.GetItem(B.ID)
            Assert.Equal("RT-INT", Letto.Codice)
            Assert.Equal("Codice interno", Letto.Descrizione)
            Assert.Equal("nota RT-INT", Letto.Nota)
            ' The timestamps are cast to Byte() so that xUnit compares them element by element;
            ' the row read back carries the same row version that AddItem returned.
            Assert.Equal(CType(B.TimeStamp, Byte()), CType(Letto.TimeStamp, Byte()))

            Letto.Descrizione = "Codice interno negozio"
            Dim VecchioTS = CType(Letto.TimeStamp, Byte())
            Tipi.UpdItem(Letto)
            ' UpdItem puts the new row version back into Letto, so Letto can be used for the later
            ' DelItem without being read again.
            Assert.NotEqual(VecchioTS, CType(Letto.TimeStamp, Byte()))
            Assert.Equal("Codice interno negozio", Tipi.GetItem(B.ID).Descrizione)
            Assert.Equal(B.ID, Tipi.GetItemID("RT-INT"))
            ' The filter is a SQL WHERE fragment; the count of 2 holds only while no other test
            ' adds RT- codes.
            Assert.Equal(2, Tipi.ItemList(Filter:="Codice LIKE 'RT-%'").Rows.Count)

            Tipi.DelItem(Letto)
            ' A missing ID does not raise an error: GetItem returns an item whose ID is -1.
            Assert.Equal(-1, Tipi.GetItem(B.ID).ID)
            Assert.Equal("RT-EAN", Tipi.GetItem(A.ID).Codice)
        End Using
    End Sub

    <Fact>
    Public Sub UpdAndDel_WithStaleTimeStamp_AreRejected()
        Using Tipi As New ArtTipiCodiceAlt(DB.DBParams)
            Dim Item = NuovoTipo("ST-1", "Prima")
            Tipi.AddItem(Item)
            ' Vecchio is a value copy that keeps the timestamp from before the update, while
            ' UpdItem refreshes only Item.
            Dim Vecchio = Item
            Item.Descrizione = "Seconda"
            Tipi.UpdItem(Item)

            Vecchio.Descrizione = "Sovrascritta"
            ' Both the update and the delete with the old row version fail with SqlException, and
            ' the stored description stays the one written by the successful update.
            Assert.Throws(Of SqlException)(Sub() Tipi.UpdItem(Vecchio))
            Assert.Throws(Of SqlException)(Sub() Tipi.DelItem(Vecchio))
            Assert.Equal("Seconda", Tipi.GetItem(Item.ID).Descrizione)
        End Using
    End Sub

    <Fact>
    Public Sub CheckItem_FindsDuplicateCodeAndEmptyDescription()
        Using Tipi As New ArtTipiCodiceAlt(DB.DBParams)
            Dim Esistente = NuovoTipo("CK-DUP", "Esistente")
            Tipi.AddItem(Esistente)

            ' The new item's code matches the row already saved, which is enough for
            ' CodiceNonUnivoco even though its description differs.
            Assert.Equal(ArtTipiCodiceAlt.CheckItemResult.CodiceNonUnivoco, Tipi.CheckItem(NuovoTipo("CK-DUP", "Altro")))
            Assert.Equal(ArtTipiCodiceAlt.CheckItemResult.DescrizioneObbligatoria, Tipi.CheckItem(NuovoTipo("CK-NEW", "")))
            ' The saved item does not clash with its own code, so the uniqueness check leaves out
            ' the item's own ID.
            Assert.Equal(ArtTipiCodiceAlt.CheckItemResult.OK, Tipi.CheckItem(Esistente))
        End Using
    End Sub

End Class
