Imports System.Data
Imports Sydadex.Anag.Articoli
Imports Sydadex.DB.SqlServer

' A caller of the library: connects with the settings on its command line, stores an article and reads it back.
' Usage: dotnet run --project example -- <server,port> <database> <user> <password>
Module Program

    ''' <summary>
    ''' Main returns 1 when there are fewer than four arguments, 2 when CheckItem does not return
    ''' OK, and 0 after the item has been added, read back and listed.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length < 4 Then
            Console.WriteLine("Uso: SydadexAnagArticoli.Example <server,porta> <database> <utente> <password>")
            Return 1
        End If

        ' The four arguments fill the settings in order: server (host or host,port), database, SQL
        ' login and password.
        Dim DBParams As New MSSqlServer.DBParams With {.Server = args(0), .Database = args(1), .UserID = args(2), .Password = args(3)}

        ' Using disposes BizArt at End Using and also on the early Return 2.
        Using BizArt As New Articoli(DBParams)
            Dim Item As New Articoli.Articolo
            Item.SetDefault()
            ' A time-of-day suffix keeps codes apart between runs: at 14:05:09 the code is
            ' "ESEMPIO140509". Two runs in the same second get the same code.
            Item.Codice = "ESEMPIO" & DateTime.Now.ToString("HHmmss")
            Item.Descrizione = "Articolo di esempio"
            Item.IDUnitaMisuraConf = 1
            Item.IDAliquotaIVA = 1
            Item.IDRepartoCassa = 1
            Item.QtaConf = 1.5D

            Dim Check As Articoli.CheckItemResult = BizArt.CheckItem(Item, True, False)
            Console.WriteLine("CheckItem: {0}", Check)
            ' Any result other than OK stops here, before AddItem writes anything.
            If Check <> Articoli.CheckItemResult.OK Then Return 2

            BizArt.AddItem(Item)
            ' The ID and TimeStamp are read from Item after AddItem. TimeStamp must hold a Byte()
            ' for the cast, and BitConverter prints its bytes as hex pairs joined by dashes.
            Console.WriteLine("AddItem: IDArt {0}, TimeStamp {1}", Item.ID, BitConverter.ToString(CType(Item.TimeStamp, Byte())))

            Dim Letto As Articoli.Articolo = BizArt.GetItem(Item.ID)
            Console.WriteLine("GetItem: {0} {1} '{2}' QtaConf {3} CodStato {4} DataUltimaVenditaCasse {5:yyyy-MM-dd}",
                              Letto.ID, Letto.Codice, Letto.Descrizione, Letto.QtaConf, Letto.CodStato, Letto.DataUltimaVenditaCasse)

            ' Nothing as the filter lists every row, ordered by Codice. The three names are the
            ' columns the loop below reads by name.
            Dim Elenco As DataTable = BizArt.ItemList(New String() {"IDArt", "Codice", "Descrizione"}, Nothing, "Codice")
            Console.WriteLine("ItemList: {0} articoli", Elenco.Rows.Count)
            For Each Row As DataRow In Elenco.Rows
                Console.WriteLine("  {0,4}  {1,-16} {2}", Row("IDArt"), Row("Codice"), Row("Descrizione"))
            Next
        End Using

        Return 0
    End Function

End Module
