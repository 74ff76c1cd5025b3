' Reads and writes scale codes (PLU records tied to an article and a scale counter) in the
' Articolo_CodiciBilancia table, carrying each record in the ArtCodiceBilancia structure. Lookups
' build SQL text and read through the viewArticolo_CodiciBilancia view. Inserts, updates, deletes
' and state resets go through stored procedures and are logged after they run. A record is
' identified either by its integer ID or by the pair of Codice and IDBancoBilancia, and GetItem by
' code resolves the pair to the ID first. The TimeStamp field travels from GetItem or AddItem into
' UpdItem and DelItem, and each write puts the new value back into the caller's structure, while
' Item2DataRow and DataRow2Item copy the same fields to and from a DataRow.
Imports System.Runtime.CompilerServices
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared

''' <summary>
''' <para>Classe di gestione del codici Bilancia</para>
''' </summary>
Public Class ArtCodiciBilancia
    Inherits AnagBaseItemWithIntIDAndStrCode

#Region "Interfaccia pubblica della classe"


#Region "Strutture pubbliche"
    'Dato minimale del del codice bilancia
    Public Structure ArtCodiceBilancia
        'ID del codice Bilancia
        Public ID As Integer
        'ID identificativo dell'articolo
        Public IDArt As Integer
        'ID identificativo dell'articolo CCassa
        Public IDArtCodCassa As Integer
        'Stato dell'articolo
        Public Stato As ArtCodiceBilancia_Stato
        'ID del banco bilancia a cui è associato
        Public IDBancoBilancia As Integer
        'Tipo di articolo per il plu
        Public Tipo As ArtCodiceBilancia_Tipo
        'PLU
        Public Codice As String
        'Codice ausiliario
        Public CodTasto As Short
        'Descrizione associata all'articolo
        Public Descrizione As String
        'Prezzo al KG dell'articolo
        Public Prezzo As Decimal
        'Sconto a valore
        Public ScontoVal As Decimal
        'Giorni di conservazione post confezionamento
        Public GGConservazione As Short
        'Codice Layout
        Public CodLayout As Short
        'Tara dell'articolo
        Public Tara As Decimal
        'Etichetta 1
        Public Etichetta1 As String
        'Etichetta 2
        Public Etichetta2 As String
        'Etichetta 3
        Public Etichetta3 As String
        'Etichetta 4
        Public Etichetta4 As String
        'Etichetta 5
        Public Etichetta5 As String
        'Etichetta 6
        Public Etichetta6 As String
        'Etichetta 7
        Public Etichetta7 As String
        'Etichetta 8
        Public Etichetta8 As String
        'Etichetta 9
        Public Etichetta9 As String
        'Etichetta 10
        Public Etichetta10 As String
        'Flag tracciabilita
        Public FLTracciabilita As Boolean
        'Varieta'
        Public Varieta As String
        'Origine
        Public Origine As String
        'Categoria
        Public Categoria As String
        'Calibro
        Public Calibro As String
        'Note
        Public Nota As String

        ' TimeStamp per verificare se il record è cambiato
        Public TimeStamp As Object

        'Imposta i valori di default
        Public Sub SetDefault()
            ' Sets every ID to -1 and every text to empty, so a structure that GetItem could not
            ' fill from a row can be recognised by ID = -1; CheckItem also treats IDBancoBilancia
            ' = -1 as no counter chosen.
            Me.ID = -1
            Me.IDArt = -1
            Me.IDArtCodCassa = -1
            Me.Stato = ArtCodiceBilancia_Stato.NonDefinito
            Me.IDBancoBilancia = -1
            Me.Tipo = 1
            Me.Codice = String.Empty
            Me.CodTasto = 0
            Me.Descrizione = String.Empty
            Me.Prezzo = 0
            Me.ScontoVal = 0
            Me.GGConservazione = 0
            Me.CodLayout = 0
            Me.Tara = 0.0
            Me.Etichetta1 = String.Empty
            Me.Etichetta2 = String.Empty
            Me.Etichetta3 = String.Empty
            Me.Etichetta4 = String.Empty
            Me.Etichetta5 = String.Empty
            Me.Etichetta6 = String.Empty
            Me.Etichetta7 = String.Empty
            Me.Etichetta8 = String.Empty
            Me.Etichetta9 = String.Empty
            Me.Etichetta10 = String.Empty
            Me.FLTracciabilita = False
            Me.Varieta = String.Empty
            Me.Origine = String.Empty
            Me.Categoria = String.Empty
            Me.Calibro = String.Empty
            Me.Nota = String.Empty

            ' TimeStamp stays Nothing until a record is read or inserted; UpdItem and DelItem send
            ' it back to the database, so a defaulted structure carries no stored version.
            Me.TimeStamp = Nothing

        End Sub
    End Structure
#End Region


#Region "Subroutine e funzioni pubbliche"

    ''' <summary>
    ''' Results returned by CheckItem; because it checks the code before the counter, only the first
    ''' problem found is reported.
    ''' </summary>
    Public Enum CheckItemResult
        OK = 0
        CodiceObbligatorio = 1
        CodiceNonNumerico = 2
        ArticoloGiaAssociato = 3
        BancoBilanciaObbligatorio = 4
    End Enum

    'Subroutine che controlla se il record che si vuole inserire esiste già.
    Public Function ItemCodExist(Codice As String, IDBancoBilancia As Integer) As Boolean
        ' Single quotes in Codice are doubled so the value stays inside its SQL literal, e.g. 12'3
        ' becomes '12''3'; IDBancoBilancia is an Integer and is written as a bare number.
        Dim szSQL As String = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = '{2}' AND {3} = {4}",
                                              "Articolo_CodiciBilancia",
                                              "Codice",
                                              Replace(Codice, "'", "''"),
                                              "IDBancoBilancia",
                                              IDBancoBilancia)

        Dim Risultato As Integer = _MSSqlServer.ExecuteScalar(szSQL, _DBConn)

        ' Returns True only when no row has this code on this counter, so True means the pair is
        ' still free and False means it is already taken.
        Return Risultato = 0
    End Function

    ''' <summary>
    ''' Resolves the Codice plus IDBancoBilancia pair to the IDArtCodBilancia of a matching row,
    ''' with the same quote doubling as ItemCodExist, and returns -1 when nothing is found.
    ''' </summary>
    Public Function GetItemID(Codice As String, IDBancoBilancia As Integer) As Integer
        Dim szSQL As String = String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}' AND {4} = {5}",
                                           "IDArtCodBilancia",
                                           "Articolo_CodiciBilancia",
                                           "Codice",
                                           Replace(Codice, "'", "''"),
                                           "IDBancoBilancia",
                                           IDBancoBilancia)

        Dim objRes As Object = _MSSqlServer.ExecuteScalar(szSQL, _DBConn)

        ' Se ho trovato un valore torno il numero, altrimenti torno il valore di default (-1)
        If objRes IsNot Nothing AndAlso Not IsDBNull(objRes) Then
            ' Both a missing row (Nothing) and a NULL column (DBNull) fall through to -1, the same
            ' value SetDefault uses for an unset ID.
            Return CType(objRes, Integer)
        Else
            Return -1
        End If


    End Function


    ''' <summary>
    ''' Chains GetItemID into the ID overload, so an unknown pair queries ID -1 and, unless a row
    ''' with that ID exists, yields a defaulted structure with ID = -1 rather than an error.
    ''' </summary>
    Public Function GetItem(Codice As String, IDBancoBilancia As Integer) As ArtCodiceBilancia
        Return GetItem(GetItemID(Codice, IDBancoBilancia))
    End Function

    ''' <summary>
    ''' Reads one row from the view by ID; when no row matches, the result keeps all the SetDefault
    ''' values, so callers test ID = -1 to detect a miss.
    ''' </summary>
    Public Function GetItem(IDArtCodBilancia As Integer) As ArtCodiceBilancia
        'Carica il Codice
        Dim szSQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                                         "viewArticolo_CodiciBilancia",
                                         "IDArtCodBilancia", IDArtCodBilancia)


        Dim dbRis As SqlClient.SqlDataReader
        ' SingleResult asks for one result set, and only its first row is read even if several
        ' rows were to match.
        dbRis = _MSSqlServer.ExecuteReader(szSQL, _DBConn, CommandBehavior.SingleResult, _DBCommandTimeout)

        ' Creo il risultato...
        Dim ItemRes As New ArtCodiceBilancia
        ItemRes.SetDefault()

        ' carico il dato se trovato
        If dbRis.Read() Then

            ' Numeric, boolean and timestamp columns are assigned without a DBNull check and rely
            ' on implicit conversion, so they must be non-NULL in the view; text columns go
            ' through ToString, which turns a NULL into an empty string.
            ItemRes.ID = dbRis("IDArtCodBilancia")
            ItemRes.IDArt = dbRis("IDart")
            ItemRes.IDArtCodCassa = dbRis("IDArtCodCassa")
            ' CodStato and CodTipo hold the integer codes of the two enums and are converted
            ' implicitly into ArtCodiceBilancia_Stato and ArtCodiceBilancia_Tipo.
            ItemRes.Stato = dbRis("CodStato")
            ItemRes.IDBancoBilancia = dbRis("IDBancoBilancia")
            ItemRes.Tipo = dbRis("CodTipo")
            ItemRes.Codice = dbRis("Codice").ToString()
            ItemRes.CodTasto = dbRis("CodTasto")
            ItemRes.Descrizione = dbRis("Descrizione").ToString()
            ItemRes.Prezzo = dbRis("Prezzo")
            ItemRes.ScontoVal = dbRis("ScontoVal")
            ItemRes.GGConservazione = dbRis("GGConservazione")
            ItemRes.CodLayout = dbRis("CodLayout")
            ItemRes.Tara = dbRis("Tara")
            ItemRes.Etichetta1 = dbRis("Etichetta1").ToString()
            ItemRes.Etichetta2 = dbRis("Etichetta2").ToString()
            ItemRes.Etichetta3 = dbRis("Etichetta3").ToString()
            ItemRes.Etichetta4 = dbRis("Etichetta4").ToString()
            ItemRes.Etichetta5 = dbRis("Etichetta5").ToString()
            ItemRes.Etichetta6 = dbRis("Etichetta6").ToString()
            ItemRes.Etichetta7 = dbRis("Etichetta7").ToString()
            ItemRes.Etichetta8 = dbRis("Etichetta8").ToString()
            ItemRes.Etichetta9 = dbRis("Etichetta9").ToString()
            ItemRes.Etichetta10 = dbRis("Etichetta10").ToString()
            ItemRes.FLTracciabilita = dbRis("FLTracciabilita")
            ItemRes.Varieta = dbRis("Varieta").ToString()
            ItemRes.Origine = dbRis("Origine").ToString()
            ItemRes.Categoria = dbRis("Categoria").ToString()
            ItemRes.Calibro = dbRis("Calibro").ToString()
            ItemRes.Nota = dbRis("Nota").ToString()
            ' The timestamp is kept as an untyped object so it can be handed back unchanged to
            ' UpdItem and DelItem.
            ItemRes.TimeStamp = dbRis("TimeStampCol")
        End If

        dbRis.Close()

        ' Ritorno il risultato...
        Return ItemRes
    End Function

    ''' <summary>
    ''' Inserts the record through uspInsArtCodBilancia; Item is ByRef because the structure is a
    ''' value type and the caller's copy must receive the new ID and timestamp.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArtCodiceBilancia)

        ' Definisco il codice bilancia
        Dim SQLSP As New SqlDBStoredProc("uspInsArtCodBilancia",
                                          "@TimeStampCol", "@IDArtCodBilancia")
        ' ParamNames and ParamValues are matched by position, so adding a field means inserting
        ' its name and its value at the same index in both arrays.
        SQLSP.ParamNames = {"@IDArt", "@IDArtCodCassa", "@CodStato", "@IDBancoBilancia", "@CodTipo", "@Codice", "@CodTasto",
                            "@Descrizione", "@Prezzo", "@ScontoVal", "@GGConservazione", "@CodLayout", "@Tara", "@Etichetta1",
                            "@Etichetta2", "@Etichetta3", "@Etichetta4", "@Etichetta5", "@Etichetta6", "@Etichetta7", "@Etichetta8",
                            "@Etichetta9", "@Etichetta10", "@FLTracciabilita", "@Varieta", "@Origine", "@Categoria", "@Calibro", "@Nota",
                            "@TimeStampCol", "@IDArtCodBilancia"}
        ' Enum values are sent as decimal digit strings through ToString("D"), e.g. a Stato of 2
        ' is sent as "2"; the last two entries seed @TimeStampCol with Nothing and
        ' @IDArtCodBilancia with -1, the two names given to the constructor whose values are read
        ' back after the call.
        SQLSP.ParamValues = {Item.IDArt, Item.IDArtCodCassa, CType(Item.Stato, Integer).ToString("D"), Item.IDBancoBilancia,
                              CType(Item.Tipo, Integer).ToString("D"), Item.Codice, Item.CodTasto,
                              Item.Descrizione, Item.Prezzo, Item.ScontoVal, Item.GGConservazione, Item.CodLayout, Item.Tara, Item.Etichetta1,
                              Item.Etichetta2, Item.Etichetta3, Item.Etichetta4, Item.Etichetta5, Item.Etichetta6, Item.Etichetta7, Item.Etichetta8,
                              Item.Etichetta9, Item.Etichetta10, Item.FLTracciabilita, Item.Varieta, Item.Origine, Item.Categoria, Item.Calibro, Item.Nota,
                              Nothing, -1}

        ' ...effettuo la chiamata al DB
        _MSSqlServer.ExecStoredProcedure(SQLSP, _DBConn, , _DBCommandTimeout)

        ' Se è andato a buon fine aggiorno il nuovo ID e il timestamp (se presente...)
        Item.ID = SQLSP.IDFieldValue
        ' These lines run only if the procedure call did not throw, so on failure Item keeps its
        ' old ID and timestamp and nothing is logged.
        Item.TimeStamp = SQLSP.TimeStampFieldValue
        Log.WriteSPLog(,, "ArtCodiciBilancia AddItem", SQLSP.ParamNames, SQLSP.ParamValues)
    End Sub

    ''' <summary>
    ''' Updates the row identified by Item.ID through uspUpdArtCodBilancia, keeping the same
    ''' positional name and value pairing as AddItem with the ID moved to the front.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As ArtCodiceBilancia)
        ' Definisco il codice bilancia
        Dim SQLSP As New SqlDBStoredProc("uspUpdArtCodBilancia",
                                          "@TimeStampCol")
        SQLSP.ParamNames = {"@IDArtCodBilancia", "@IDArt", "@IDArtCodCassa", "@CodStato", "@IDBancoBilancia", "@CodTipo", "@Codice",
                            "@CodTasto", "@Descrizione", "@Prezzo", "@ScontoVal", "@GGConservazione", "@CodLayout", "@Tara", "@Etichetta1",
                            "@Etichetta2", "@Etichetta3", "@Etichetta4", "@Etichetta5", "@Etichetta6", "@Etichetta7", "@Etichetta8",
                            "@Etichetta9", "@Etichetta10", "@FLTracciabilita", "@Varieta", "@Origine", "@Categoria", "@Calibro", "@Nota",
                            "@OriginalTimeStampCol", "@TimeStampCol"}
        ' The timestamp from the last read or write is sent as @OriginalTimeStampCol, while
        ' @TimeStampCol starts as Nothing and is the value read back into Item after the call.
        SQLSP.ParamValues = {Item.ID, Item.IDArt, Item.IDArtCodCassa, CType(Item.Stato, Integer).ToString("D"), Item.IDBancoBilancia,
                              CType(Item.Tipo, Integer).ToString("D"), Item.Codice, Item.CodTasto, Item.Descrizione,
                              Item.Prezzo, Item.ScontoVal, Item.GGConservazione, Item.CodLayout, Item.Tara, Item.Etichetta1,
                              Item.Etichetta2, Item.Etichetta3, Item.Etichetta4, Item.Etichetta5, Item.Etichetta6, Item.Etichetta7, Item.Etichetta8,
                              Item.Etichetta9, Item.Etichetta10, Item.FLTracciabilita, Item.Varieta, Item.Origine, Item.Categoria, Item.Calibro, Item.Nota,
                              Item.TimeStamp, Nothing}

        '....effettuo la chiamata al DB
        _MSSqlServer.ExecStoredProcedure(SQLSP, _DBConn, Nothing, _DBCommandTimeout)

        ' Se è andato a buon fine aggiorno il timestamp
        Item.TimeStamp = SQLSP.TimeStampFieldValue
        Log.WriteSPLog(, , "ArtCodiciBilancia UpdItem", SQLSP.ParamNames, SQLSP.ParamValues)
    End Sub

    'Subroutine per resettare lo stato del codice
    Public Sub ResetCodStato(ByVal IDArtCodBilancia As Integer)
        ' Definisco il codice bilancia
        Dim SQLSP As New SqlDBStoredProc("uspResetCodStatoArticoloCodiceBilancia")
        ' Takes only the ID and no timestamp, unlike UpdItem and DelItem, so callers do not need
        ' to load the record first.
        SQLSP.ParamNames = {"@IDArtCodBilancia"}
        SQLSP.ParamValues = {IDArtCodBilancia}

        '....effettuo la chiamata al DB
        _MSSqlServer.ExecStoredProcedure(SQLSP, _DBConn, Nothing, _DBCommandTimeout)

        Log.WriteSPLog(, , "ArtCodiciBilancia ResetCodStato", SQLSP.ParamNames, SQLSP.ParamValues)
    End Sub


    'Subroutine di cancellazioni Bilancia
    Public Sub DelItem(ByRef Item As ArtCodiceBilancia)
        ' Definisco il codice bilancia
        Dim SQLSP As New SqlDBStoredProc("uspDelArtCodBilancia")
        ' Sends the ID with whatever timestamp Item currently holds; after SetDefault or
        ' DataRow2Item that timestamp is Nothing.
        SQLSP.ParamNames = {"@IDArtCodBilancia", "@TimeStampCol"}
        SQLSP.ParamValues = {Item.ID, Item.TimeStamp}

        '....effettuo la chiamata al DB
        _MSSqlServer.ExecStoredProcedure(SQLSP, _DBConn, Nothing, _DBCommandTimeout)

        Log.WriteSPLog(, , "ArtCodiciBilancia DelItem", SQLSP.ParamNames, SQLSP.ParamValues)
    End Sub

    'Funzione che ritorna la lista Bilancia associata alla offerta 
    Public Function ItemListOfferta(IDOffertaTestata As Long) As DataTable
        ' Joins each offer detail row to its article and then to every scale code of that article,
        ' so a detail with several codes appears once per code; only details of the given offer
        ' whose CodTipoEntitaAnag is 2 are kept.
        Dim szSQL As String = "SELECT OffertaDettaglio.IDOffertaDettaglio, viewArticolo_CodiciBilancia.* FROM OffertaDettaglio " &
                              "INNER JOIN viewArticolo ON viewArticolo.IDArt = OffertaDettaglio.IDEntitaAnag " &
                              "INNER JOIN viewArticolo_CodiciBilancia ON viewArticolo_CodiciBilancia.IDArt = viewArticolo.IDArt " &
                              String.Format("WHERE(IDOffertaTestata = {0} And CodTipoEntitaAnag = 2)", IDOffertaTestata)

        ' IDOffertaDettaglio and IDArtCodBilancia are passed together because neither column alone
        ' is unique in the joined rows.
        Return _MSSqlServer.GetDataTable(szSQL, _DBConn, {"IDOffertaDettaglio", "IDArtCodBilancia"}, _DBCommandTimeout)
    End Function


    'Funzione che ritorna le variazioni delle offerte Bilancia 
    Public Function ItemListVarOfferte() As DataTable
        ' Reads the whole variation view with no filter and passes the same column pair as
        ' ItemListOfferta.
        Dim szSQL As String = "SELECT * FROM viewArticolo_CodiciBilancia_VariazioniOfferte"
        Return _MSSqlServer.GetDataTable(szSQL, _DBConn, {"IDOffertaDettaglio", "IDArtCodBilancia"}, _DBCommandTimeout)
    End Function


    'Funzione di controllo dell'archivio Bilancia
    Public Function CheckItem(ByRef Item As ArtCodiceBilancia) As CheckItemResult
        ' Checks run in a fixed order and stop at the first failure: empty code, then non-numeric
        ' code, then missing counter; e.g. Codice "12A" with IDBancoBilancia -1 yields
        ' CodiceNonNumerico, not BancoBilanciaObbligatorio.
        If String.IsNullOrEmpty(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        Else
            ' Only the form of the code is checked; whether the code is already in use is not
            ' queried here, so ItemCodExist or GetItemIDArt must be called separately.
            If Not IsNumeric(Item.Codice) Then
                Return CheckItemResult.CodiceNonNumerico
            ElseIf Item.IDBancoBilancia = -1 Then
                Return CheckItemResult.BancoBilanciaObbligatorio
            Else
                Return CheckItemResult.OK
            End If
        End If
    End Function


    ''' <summary>
    ''' Copies a structure into a DataRow and fills three description columns from lookup tables;
    ''' ItemRow must already have every column written below.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As ArtCodiceBilancia,
                                   ByRef ItemRow As DataRow,
                                   ByVal TipoCodiceBilancia As DataTable,
                                   ByVal StatoCodiceBilancia As DataTable,
                                   ByVal BanchiBilancia As DataTable)

        ItemRow("IDArtCodBilancia") = Item.ID
        ItemRow("IDart") = Item.IDArt
        ItemRow("IDArtCodCassa") = Item.IDArtCodCassa
        ' Stato and Tipo go into the row as digit strings, the same form sent to the stored
        ' procedures.
        ItemRow("CodStato") = CType(Item.Stato, Integer).ToString("D")
        ItemRow("IDBancoBilancia") = Item.IDBancoBilancia
        ItemRow("CodTipo") = CType(Item.Tipo, Integer).ToString("D")
        ItemRow("Codice") = Item.Codice
        ItemRow("CodTasto") = Item.CodTasto
        ItemRow("Descrizione") = Item.Descrizione
        ItemRow("Prezzo") = Item.Prezzo
        ItemRow("ScontoVal") = Item.ScontoVal
        ItemRow("GGConservazione") = Item.GGConservazione
        ItemRow("CodLayout") = Item.CodLayout
        ItemRow("Tara") = Item.Tara
        ItemRow("Etichetta1") = Item.Etichetta1
        ItemRow("Etichetta2") = Item.Etichetta2
        ItemRow("Etichetta3") = Item.Etichetta3
        ItemRow("Etichetta4") = Item.Etichetta4
        ItemRow("Etichetta5") = Item.Etichetta5
        ItemRow("Etichetta6") = Item.Etichetta6
        ItemRow("Etichetta7") = Item.Etichetta7
        ItemRow("Etichetta8") = Item.Etichetta8
        ItemRow("Etichetta9") = Item.Etichetta9
        ItemRow("Etichetta10") = Item.Etichetta10
        ItemRow("FLTracciabilita") = Item.FLTracciabilita
        ItemRow("Varieta") = Item.Varieta
        ItemRow("Origine") = Item.Origine
        ItemRow("Categoria") = Item.Categoria
        ItemRow("Calibro") = Item.Calibro
        ItemRow("Nota") = Item.Nota
        ' The row keeps no timestamp: TimeStampCol is cleared here and DataRow2Item leaves
        ' TimeStamp at Nothing, so an item taken back from the row cannot supply one to UpdItem or
        ' DelItem.
        ItemRow("TimeStampCol") = Nothing


        ' Descrizione del tipo
        ItemRow("DescrTipo") = TipoCodiceBilancia.Select(String.Format("{0} = {1:D}",
                                                                       "Codice",
                                                                       Item.Tipo))(0)("Descrizione").ToString()

        ' Descrizione del stato
        If Item.Stato = ArtCodiceBilancia_Stato.NonDefinito Then
            ' NonDefinito skips the lookup and leaves the description empty; any other state, like
            ' the type above, is found with a filter such as "Codice = 2" and the first match is
            ' indexed, so StatoCodiceBilancia and TipoCodiceBilancia must contain that code.
            ItemRow("DescrStato") = String.Empty
        Else
            ItemRow("DescrStato") = StatoCodiceBilancia.Select(String.Format("{0} = {1:D}",
                                                                             "Codice",
                                                                             Item.Stato))(0)("Descrizione").ToString()
        End If

        ' Descrizione della bilancia
        With BanchiBilancia.Select(String.Format("{0} = {1}",
                                                 "IDBancoBilancia",
                                                 Item.IDBancoBilancia))(0)

            ' The counter is located with a filter like "IDBancoBilancia = 5" and shown as number
            ' and name, e.g. Numero 3 and Descrizione "Banco A" give "3 - Banco A"; an
            ' IDBancoBilancia of -1, or one absent from BanchiBilancia, has no first match to
            ' index.
            ItemRow("DescrBancoBilancia") = String.Format("{0} - {1}",
                                                          .Item("Numero"),
                                                          .Item("Descrizione"))

        End With
    End Sub

    ''' <summary>
    ''' Builds a structure from a DataRow written by Item2DataRow or loaded from the view, starting
    ''' from SetDefault so any field not read here keeps its default.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow) As ArtCodiceBilancia
        Dim Item As New ArtCodiceBilancia
        Item.SetDefault()

        Item.ID = ItemRow("IDArtCodBilancia")
        Item.IDArt = ItemRow("IDart")
        Item.IDArtCodCassa = ItemRow("IDArtCodCassa")
        ' CodStato and CodTipo are converted to the enums with CType, matching the digit strings
        ' that Item2DataRow writes.
        Item.Stato = CType(ItemRow("CodStato"), ArtCodiceBilancia_Stato)
        Item.IDBancoBilancia = ItemRow("IDBancoBilancia")
        Item.Tipo = CType(ItemRow("CodTipo"), ArtCodiceBilancia_Tipo)
        Item.Codice = ItemRow("Codice").ToString()
        Item.CodTasto = ItemRow("CodTasto")
        Item.Descrizione = ItemRow("Descrizione").ToString()
        Item.Prezzo = ItemRow("Prezzo")
        Item.ScontoVal = ItemRow("ScontoVal")
        Item.GGConservazione = ItemRow("GGConservazione")
        Item.CodLayout = ItemRow("CodLayout")
        Item.Tara = ItemRow("Tara")
        Item.Etichetta1 = ItemRow("Etichetta1").ToString()
        Item.Etichetta2 = ItemRow("Etichetta2").ToString()
        Item.Etichetta3 = ItemRow("Etichetta3").ToString()
        Item.Etichetta4 = ItemRow("Etichetta4").ToString()
        Item.Etichetta5 = ItemRow("Etichetta5").ToString()
        Item.Etichetta6 = ItemRow("Etichetta6").ToString()
        Item.Etichetta7 = ItemRow("Etichetta7").ToString()
        Item.Etichetta8 = ItemRow("Etichetta8").ToString()
        Item.Etichetta9 = ItemRow("Etichetta9").ToString()
        Item.Etichetta10 = ItemRow("Etichetta10").ToString()
        Item.FLTracciabilita = ItemRow("FLTracciabilita")
        Item.Varieta = ItemRow("Varieta").ToString()
        Item.Origine = ItemRow("Origine").ToString()
        Item.Categoria = ItemRow("Categoria").ToString()
        Item.Calibro = ItemRow("Calibro").ToString()
        Item.Nota = ItemRow("Nota").ToString()

        Return Item
    End Function

    'Funzione che ritorna se un codice bilancia e' gia' stato associato
    Public Function GetItemIDArt(Codice As String) As Integer
        ' Searches by code across every counter, ignoring IDBancoBilancia; with several matches
        ' TOP 1 without ORDER BY returns one of them in no defined order, and -1 comes back when
        ' no row matches or IDart is NULL.
        Dim szSQL As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = '{3}'",
                                           "IDart",
                                           "Articolo_CodiciBilancia",
                                           "Codice",
                                           Replace(Codice, "'", "''"))

        Dim objRes As Object = _MSSqlServer.ExecuteScalar(szSQL, _DBConn)

        ' Se ho trovato un valore torno il numero, altrimenti torno il valore di default (-1)
        If objRes IsNot Nothing AndAlso Not IsDBNull(objRes) Then
            Return CType(objRes, Integer)
        Else
            Return -1
        End If
    End Function
#End Region


#End Region

#Region "Costruttori"
    ''' <summary>
    ''' Passes the table, its view, the ID and code columns, and the same Codice plus
    ''' IDBancoBilancia pair that ItemCodExist and GetItemID filter on.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParams)
        ' Richiamo il costruttore della classe base
        MyBase.New(DBParams, "Articolo_CodiciBilancia", "viewArticolo_CodiciBilancia", "IDArtCodBilancia", "Codice",
                   New String() {"Codice", "IDBancoBilancia"})
    End Sub
#End Region

End Class
