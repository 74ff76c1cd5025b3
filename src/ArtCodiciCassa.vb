' Reads and writes the codes stored in Articolo_CodiciCassa for each article on SQL Server, each
' code with a type, state, price, discount, label and loyalty settings. Reads build plain SQL text
' against viewArticolo_CodiciCassa and related views, and return either the ArtCodiceCassa
' structure or a DataTable. Inserts, updates, deletes and code generation go through stored
' procedures, and most of these log their parameters. Inserts and updates write a new row
' timestamp back into the caller's structure, and updates and deletes send the stored timestamp,
' so an item should come from GetItem or AddItem before UpdItem or DelItem. GetTipoArtCodiceCassa
' guesses a type from a code's shape, CheckItem validates a code against its chosen type, and
' Item2DataRow and DataRow2Item copy items to and from a DataRow.
Imports Sydadex.Shared
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports System.Data.SqlClient

''' <summary>
''' Shadows on GetItem, AddItem, UpdItem and DelItem hides the base class members of those names, so
''' a call made through a base-typed reference reaches the base versions, not these.
''' </summary>
Public Class ArtCodiciCassa
    Inherits AnagBaseItemWithIntIDAndStrCode

    ''' <summary>
    ''' Because this is a value type, passing it ByVal copies it, which is why AddItem and UpdItem
    ''' take it ByRef to hand back the new ID and TimeStamp. ID holds IDArtCodCassa, and -1 in ID or
    ''' any other ID field means none.
    ''' </summary>
    Public Structure ArtCodiceCassa
        Public ID As Integer
        Public IDArt As Integer
        Public Codice As String
        Public CodTipo As ArtCodiceCassa_Tipo
        Public CodStato As ArtCodiceCassa_Stato
        Public Descrizione As String
        Public DescrArt As String
        Public NumPezzi As Short
        Public Prezzo As Decimal
        Public ScontoVal As Decimal
        Public ScontoPerc As Decimal
        Public IDLayoutEtichettaStandard As Integer
        Public IDLayoutEtichettaOfferta As Integer
        Public NumEtichetteStandard As Byte
        Public NumEtichetteOfferta As Byte
        Public NumEtichetteStampare As Byte
        Public DataUltimaVendita As Date
        Public IDRaccoltaFid As Integer
        Public IDCategoriaTessFid As Integer
        Public CostoPunti As Integer
        Public EtichettaScaffale As Boolean
        Public EtichettaProdotto As Boolean
        ''' <summary>
        ''' Holds the TimeStampCol value read from the view or returned by the insert and update
        ''' procedures; it stays Nothing on a default item and on items built by DataRow2Item.
        ''' </summary>
        Public TimeStamp As Object
        ''' <summary>
        ''' GetItem, DataRow2Item and AutoGenEAN call this before filling fields, so any column they
        ''' do not read keeps these values. CheckItem tests the -1 in IDRaccoltaFid and
        ''' IDCategoriaTessFid for TicketFid codes.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDArt = -1
            Codice = String.Empty
            CodTipo = ArtCodiceCassa_Tipo.EAN
            CodStato = ArtCodiceCassa_Stato.NonDefinito
            Descrizione = String.Empty
            DescrArt = String.Empty
            NumPezzi = 1
            Prezzo = 0
            ScontoVal = 0
            ScontoPerc = 0
            IDLayoutEtichettaStandard = -1
            IDLayoutEtichettaOfferta = -1
            NumEtichetteStandard = 1
            NumEtichetteOfferta = 0
            NumEtichetteStampare = 0
            ' 1/1/1900 stands for no last sale. GetItem and DataRow2Item use the same value for
            ' a DBNull date.
            DataUltimaVendita = #1/1/1900#
            IDRaccoltaFid = -1
            IDCategoriaTessFid = -1
            CostoPunti = 0
            EtichettaScaffale = False
            EtichettaProdotto = False
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Checks run in this order, so the PLUNegozio test wins over the others. For example,
    ''' "2123456" (starts with 2, 7 chars) gives PLUNegozio, while "21234" starts with 2 but has 5
    ''' chars, so it falls through to PLUBase. "1234567890128" (13 chars) gives EAN and 14 chars
    ''' give EANCartone. 9 to 11 chars give Altro, as does any non-numeric, empty or Nothing code.
    ''' </summary>
    Public Function GetTipoArtCodiceCassa(ByVal Codice As String) As ArtCodiceCassa_Tipo
        ' IsNumeric also accepts signs, decimal points and surrounding spaces, so such strings are
        ' classified by their full character count.
        If IsNumeric(Codice) Then
            If Codice.StartsWith("2") Then
                If Codice.Length.Equals(6) OrElse Codice.Length.Equals(7) Then
                    Return ArtCodiceCassa_Tipo.PLUNegozio
                End If
            End If
            If Codice.Length <= 6 Then
                Return ArtCodiceCassa_Tipo.PLUBase
            Else
                If Codice.Length.Equals(13) OrElse Codice.Length.Equals(12) OrElse Codice.Length.Equals(8) Then
                    Return ArtCodiceCassa_Tipo.EAN
                Else
                    If Codice.Length.Equals(14) Then
                        Return ArtCodiceCassa_Tipo.EANCartone
                    Else
                        Return ArtCodiceCassa_Tipo.Altro
                    End If
                End If
            End If
        Else
            Return ArtCodiceCassa_Tipo.Altro
        End If
    End Function

    ''' <summary>
    ''' Lists the codes that an offer's detail lines reach: with Art, those of each detail line's
    ''' article, and with GruppoArt, those of every article in the detail line's group. One detail
    ''' row therefore fans out into one row per code of each matching article. IDOffertaDettaglio
    ''' and IDArtCodCassa are passed with the query because, together, they differ per row, whereas
    ''' each alone can repeat.
    ''' </summary>
    Public Function ItemListOfferta(ByVal IDOffertaTestata As Long, ByVal CodTipoEntitaAnag As OffertaDettaglio_CodTipoEntitaAnag) As DataTable
        Dim SQLcmd As String = Nothing
        ' Only Art and GruppoArt build a query; IDOffertaTestata is formatted straight into the
        ' {0} placeholder.
        Select Case CodTipoEntitaAnag
            Case OffertaDettaglio_CodTipoEntitaAnag.Art    '***** Articolo
                SQLcmd = "SELECT OffertaDettaglio.IDOffertaDettaglio, viewArticolo_CodiciCassa.* " & _
                        "FROM OffertaDettaglio INNER JOIN viewArticolo ON viewArticolo.IDArt = OffertaDettaglio.IDEntitaAnag " & _
                        "INNER JOIN viewArticolo_CodiciCassa ON viewArticolo_CodiciCassa.IDArt = viewArticolo.IDArt " & _
                        "WHERE(IDOffertaTestata = {0} And CodTipoEntitaAnag = 2) "
            Case OffertaDettaglio_CodTipoEntitaAnag.GruppoArt  '***** Gruppo di Articoli
                SQLcmd = "SELECT OffertaDettaglio.IDOffertaDettaglio, viewArticolo_CodiciCassa.* " & _
                        "FROM  OffertaTestata " & _
                        "INNER JOIN OffertaDettaglio ON OffertaDettaglio.IDOffertaTestata = OffertaTestata.IDOffertaTestata " & _
                        "AND OffertaDettaglio.CodTipoEntitaAnag = 3 " & _
                        "INNER JOIN viewArticolo ON viewArticolo.IDGruppoArt = OffertaDettaglio.IDEntitaAnag " & _
                        "INNER JOIN viewArticolo_CodiciCassa ON viewArticolo_CodiciCassa.IDArt = viewArticolo.IDArt " & _
                        "WHERE OffertaTestata.IDOffertaTestata = {0}"
        End Select
        Return Me._MSSqlServer.GetDataTable(String.Format(SQLcmd, IDOffertaTestata), Me._DBConn, New String() {"IDOffertaDettaglio", "IDArtCodCassa"}, TIMEOUT_SEC)
    End Function

    ''' <summary>
    ''' Returns every row of viewArticolo_CodiciCassa_VariazioniOfferte, passing the same two column
    ''' names as ItemListOfferta.
    ''' </summary>
    Public Function ItemListVarOfferte() As DataTable
        Return Me._MSSqlServer.GetDataTable("SELECT * FROM viewArticolo_CodiciCassa_VariazioniOfferte", Me._DBConn, New String() {"IDOffertaDettaglio", "IDArtCodCassa"}, TIMEOUT_SEC)
    End Function

    ''' <summary>
    ''' Builds three nested queries from the inside out: first the IDs of coupons in state
    ''' InLavorazione, Confermata or InVigore; then the distinct articles linked to them in
    ''' viewCoupon_Articoli; then the distinct IDArt and Codice pairs of those articles, leaving out
    ''' TicketFid codes. The :D format writes each enum as its number, so the SQL holds numeric
    ''' literals.
    ''' </summary>
    Public Function ItemListVarCoupons() As DataTable
        Dim SQLcmd As String = String.Format("SELECT {0} FROM {1} WHERE {2} IN ({3:D},{4:D},{5:D})", "IDCoupon", "Coupon", "CodStato", OffertaTestata_Stato.InLavorazione, OffertaTestata_Stato.Confermata, OffertaTestata_Stato.InVigore)
        SQLcmd = String.Format("SELECT DISTINCT {0} FROM {1} WHERE {2} IN ({3})", "IDArt", "viewCoupon_Articoli", "IDCoupon", SQLcmd)
        SQLcmd = String.Format("SELECT DISTINCT {0}, {1} FROM {2} WHERE {3} IN ({4}) AND {5} <> {6:D}", "IDArt", "Codice", "Articolo_CodiciCassa", "IDArt", SQLcmd, "CodTipo", ArtCodiceCassa_Tipo.TicketFid)
        Return Me._MSSqlServer.GetDataTable(SQLcmd, Me._DBConn, New String() {"Codice"}, TIMEOUT_SEC)
    End Function

    ''' <summary>
    ''' A -1 from the base lookup gives a default item whose ID is -1, which callers can test for
    ''' not found; otherwise the Integer overload loads the full row.
    ''' </summary>
    Public Shadows Function GetItem(ByVal Codice As String) As ArtCodiceCassa
        Dim IDArtCodCassa As Integer = MyBase.GetItemID(Codice)
        Dim Item As New ArtCodiceCassa
        If IDArtCodCassa = -1 Then
            Item.SetDefault()
        Else
            Item = Me.GetItem(IDArtCodCassa)
        End If
        Return Item
    End Function

    ''' <summary>
    ''' If no view row matches, the item keeps its SetDefault values with ID -1. Fields rely on
    ''' implicit VB conversion, so a DBNull in any column other than DataUltimaVendita or the three
    ''' read with ToString raises InvalidCastException; Codice, Descrizione and DescrArt turn DBNull
    ''' into an empty string.
    ''' </summary>
    Public Shadows Function GetItem(ByVal IDArtCodCassa As Integer) As ArtCodiceCassa
        Dim Item As New ArtCodiceCassa
        Dim SQLcmd As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "viewArticolo_CodiciCassa", "IDArtCodCassa", IDArtCodCassa)
        Dim DRArtCodCassa As SqlDataReader = Me._MSSqlServer.ExecuteReader(SQLcmd, Me._DBConn, CommandBehavior.SingleResult, TIMEOUT_SEC)
        ' Defaults are set before Read, so a missing row still returns a complete empty item.
        Item.SetDefault()
        If DRArtCodCassa.Read Then
            Item.ID = DRArtCodCassa("IDArtCodCassa")
            Item.IDArt = DRArtCodCassa("IDArt")
            Item.Codice = DRArtCodCassa("Codice").ToString
            Item.CodTipo = DRArtCodCassa("CodTipo")
            Item.CodStato = DRArtCodCassa("CodStato")
            Item.Descrizione = DRArtCodCassa("Descrizione").ToString
            Item.DescrArt = DRArtCodCassa("DescrArt").ToString
            Item.NumPezzi = DRArtCodCassa("NumPezzi")
            Item.Prezzo = DRArtCodCassa("Prezzo")
            Item.ScontoVal = DRArtCodCassa("ScontoVal")
            Item.ScontoPerc = DRArtCodCassa("ScontoPerc")
            Item.IDLayoutEtichettaStandard = DRArtCodCassa("IDLayoutEtichettaStandard")
            Item.IDLayoutEtichettaOfferta = DRArtCodCassa("IDLayoutEtichettaOfferta")
            Item.NumEtichetteStandard = DRArtCodCassa("NumEtichetteStandard")
            Item.NumEtichetteOfferta = DRArtCodCassa("NumEtichetteOfferta")
            Item.NumEtichetteStampare = DRArtCodCassa("NumEtichetteStampare")
            Item.DataUltimaVendita = If(IsDBNull(DRArtCodCassa("DataUltimaVendita")), #1/1/1900#, DRArtCodCassa("DataUltimaVendita"))
            Item.IDRaccoltaFid = DRArtCodCassa("IDRaccoltaFid")
            Item.IDCategoriaTessFid = DRArtCodCassa("IDCategoriaTessFid")
            Item.CostoPunti = DRArtCodCassa("CostoPunti")
            Item.EtichettaScaffale = DRArtCodCassa("FLEtichettaScaffale")
            Item.EtichettaProdotto = DRArtCodCassa("FLEtichettaProdotto")
            Item.TimeStamp = DRArtCodCassa("TimeStampCol")
        End If
        DRArtCodCassa.Close()
        Return Item
    End Function

    Public Shadows Sub AddItem(ByRef Item As ArtCodiceCassa)
        Dim mySqlDBSP As New SqlDBStoredProc("uspInsArtCodCassa", "@TimeStampCol", "@IDArtCodCassa")
        mySqlDBSP.ParamNames = New String() {"@IDArt", "@Codice", "@CodTipo", "@CodStato", "@Descrizione", "@NumPezzi", "@Prezzo", "@ScontoVal", "@ScontoPerc", _
            "@IDLayoutEtichettaStandard", "@IDLayoutEtichettaOfferta", _
            "@NumEtichetteStandard", "@NumEtichetteOfferta", "@NumEtichetteStampare", _
            "@IDRaccoltaFid", "@IDCategoriaTessFid", "@CostoPunti", "@FLEtichettaScaffale", "@FLEtichettaProdotto", _
            "@TimeStampCol", "@IDArtCodCassa"}
        ' The last two values, Nothing and -1, fill the two returned parameters, so ParamNames and
        ' ParamValues must keep the same length and order.
        mySqlDBSP.ParamValues = New Object() {Item.IDArt, Item.Codice, Item.CodTipo, Item.CodStato, Item.Descrizione, Item.NumPezzi, Item.Prezzo, Item.ScontoVal, Item.ScontoPerc, _
            Item.IDLayoutEtichettaStandard, Item.IDLayoutEtichettaOfferta, _
            Item.NumEtichetteStandard, Item.NumEtichetteOfferta, Item.NumEtichetteStampare, _
            Item.IDRaccoltaFid, Item.IDCategoriaTessFid, Item.CostoPunti, Item.EtichettaScaffale, Item.EtichettaProdotto, _
            Nothing, -1}
        Me._MSSqlServer.ExecStoredProcedure(mySqlDBSP, Me._DBConn, , TIMEOUT_SEC)

        Item.ID = mySqlDBSP.IDFieldValue
        Item.TimeStamp = mySqlDBSP.TimeStampFieldValue

        ' The log is written only once ExecStoredProcedure returns, with ParamValues as they were
        ' sent.
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "ArtCodiciCassa AddItem", mySqlDBSP.ParamNames, mySqlDBSP.ParamValues)
    End Sub

    Public Shadows Sub UpdItem(ByRef Item As ArtCodiceCassa)
        Dim mySqlDBSP As New SqlDBStoredProc("uspUpdArtCodCassa", "@TimeStampCol")
        mySqlDBSP.ParamNames = New String() {"@IDArtCodCassa", "@IDArt", "@Codice", "@CodTipo", "@CodStato", "@Descrizione", "@NumPezzi", "@Prezzo", "@ScontoVal", "@ScontoPerc", _
            "@IDLayoutEtichettaStandard", "@IDLayoutEtichettaOfferta", _
            "@NumEtichetteStandard", "@NumEtichetteOfferta", "@NumEtichetteStampare", _
            "@IDRaccoltaFid", "IDCategoriaTessFid", "@CostoPunti", "@FLEtichettaScaffale", "@FLEtichettaProdotto", _
            "@OriginalTimeStampCol", "@TimeStampCol"}
        mySqlDBSP.ParamValues = New Object() {Item.ID, Item.IDArt, Item.Codice, Item.CodTipo, Item.CodStato, Item.Descrizione, Item.NumPezzi, Item.Prezzo, Item.ScontoVal, Item.ScontoPerc, _
            Item.IDLayoutEtichettaStandard, Item.IDLayoutEtichettaOfferta, _
            Item.NumEtichetteStandard, Item.NumEtichetteOfferta, Item.NumEtichetteStampare, _
            Item.IDRaccoltaFid, Item.IDCategoriaTessFid, Item.CostoPunti, Item.EtichettaScaffale, Item.EtichettaProdotto, _
            Item.TimeStamp, Nothing}
        Me._MSSqlServer.ExecStoredProcedure(mySqlDBSP, Me._DBConn, , TIMEOUT_SEC)

        Item.TimeStamp = mySqlDBSP.TimeStampFieldValue

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "ArtCodiciCassa UpdItem", mySqlDBSP.ParamNames, mySqlDBSP.ParamValues)
    End Sub

    ''' <summary>
    ''' Deletes by ID together with the stored TimeStamp; the item keeps its ID and timestamp after
    ''' the call.
    ''' </summary>
    Public Shadows Sub DelItem(ByRef Item As ArtCodiceCassa)
        Dim mySqlDBSP As New SqlDBStoredProc("uspDelArtCodCassa")
        mySqlDBSP.ParamNames = New String() {"@IDArtCodCassa", "@TimeStampCol"}
        mySqlDBSP.ParamValues = New Object() {Item.ID, Item.TimeStamp}
        Me._MSSqlServer.ExecStoredProcedure(mySqlDBSP, Me._DBConn, , TIMEOUT_SEC)

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "ArtCodiciCassa DelItem", mySqlDBSP.ParamNames, mySqlDBSP.ParamValues)
    End Sub


    ''' <summary>
    ''' Reads CodArt through the view and returns an empty string when no row matches. Single quotes
    ''' are doubled, so a code such as O'1 is sent as 'O''1'.
    ''' </summary>
    Public Function GetItemCodArt(ByVal Codice As String) As String
        Dim SQLcmd As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = '{3}'", "CodArt", "viewArticolo_CodiciCassa", "Codice", Replace(Codice, "'", "''"))
        Dim ReturnValue As Object = Me._MSSqlServer.ExecuteScalar(SQLcmd, Me._DBConn)
        If ReturnValue Is Nothing Then
            Return String.Empty
        Else
            Return ReturnValue.ToString
        End If
    End Function

    ''' <summary>
    ''' Reads the owning article straight from the table; it returns -1 for Nothing or empty input,
    ''' for no matching row, or for a NULL IDArt.
    ''' </summary>
    Public Function GetItemIDArt(ByVal Codice As String) As Integer
        If String.IsNullOrEmpty(Codice) Then Return -1
        Dim SQLcmd As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = '{3}'", "IDArt", "Articolo_CodiciCassa", "Codice", Replace(Codice, "'", "''"))
        Dim ReturnValue As Object = Me._MSSqlServer.ExecuteScalar(SQLcmd, Me._DBConn)
        If ReturnValue Is Nothing OrElse IsDBNull(ReturnValue) Then
            Return -1
        Else
            Return CInt(ReturnValue)
        End If
    End Function

    ''' <summary>
    ''' VB picks this overload for an Integer argument and the String one for a String, so a numeric
    ''' code passed as a String is still searched by Codice.
    ''' </summary>
    Public Function GetItemIDArt(ByVal IDArtCodCassa As Integer) As Integer
        Dim SQLcmd As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", "IDArt", "Articolo_CodiciCassa", "IDArtCodCassa", IDArtCodCassa)
        Dim ReturnValue As Object = Me._MSSqlServer.ExecuteScalar(SQLcmd, Me._DBConn)
        If ReturnValue Is Nothing OrElse IsDBNull(ReturnValue) Then
            Return -1
        Else
            Return CInt(ReturnValue)
        End If
    End Function

    ''' <summary>
    ''' Returns the first rule the code breaks, or CodiceValido. NonDefinito and Altro codes pass
    ''' with any non-empty text, while every other type, TicketFid included, must be numeric first.
    ''' A check digit is computed from every character except the last and must match the code's
    ''' ending; for a 13-character EAN, the first 12 characters go to ComputeEANCheckDigit. Item is
    ''' only read, never changed.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ArtCodiceCassa) As ArtCodiceCassa_CheckItemResult
        Dim EANCheckDigit As String, CartoneEANCheckDigit As String

        If String.IsNullOrEmpty(Item.Codice) Then
            Return ArtCodiceCassa_CheckItemResult.CodiceVuoto
        Else
            If Item.CodTipo <> ArtCodiceCassa_Tipo.NonDefinito AndAlso Item.CodTipo <> ArtCodiceCassa_Tipo.Altro Then
                If Not IsNumeric(Item.Codice) Then Return ArtCodiceCassa_CheckItemResult.CodiceNonValido
                Select Case Item.CodTipo
                    Case ArtCodiceCassa_Tipo.EAN
                        If Array.IndexOf(New Integer() {13, 12, 8}, Item.Codice.Length) = -1 Then Return ArtCodiceCassa_CheckItemResult.FormatoCodiceNonValido
                        EANCheckDigit = eBarCode.ComputeEANCheckDigit(Item.Codice.Substring(0, Item.Codice.Length - 1))
                        If Not Item.Codice.EndsWith(EANCheckDigit) Then Return ArtCodiceCassa_CheckItemResult.CheckDigitNonValido
                    Case ArtCodiceCassa_Tipo.EANCartone
                        If Item.Codice.Length <> 14 Then Return ArtCodiceCassa_CheckItemResult.FormatoCodiceNonValido
                        CartoneEANCheckDigit = eBarCode.ComputeEANCartoneCheckDigit(Item.Codice.Substring(0, Item.Codice.Length - 1))
                        If Not Item.Codice.EndsWith(CartoneEANCheckDigit) Then Return ArtCodiceCassa_CheckItemResult.CheckDigitNonValido
                    ' NegozioOut follows the same prefix and length rules as PLUNegozio.
                    Case ArtCodiceCassa_Tipo.PLUNegozio, ArtCodiceCassa_Tipo.NegozioOut
                        If Not Item.Codice.StartsWith("2") Then Return ArtCodiceCassa_CheckItemResult.PrefissoPLUNegozioNonValido
                        If Not (Item.Codice.Length.Equals(6) OrElse Item.Codice.Length.Equals(7)) Then Return ArtCodiceCassa_CheckItemResult.LunghezzaPLUNegozioNonValida
                    Case ArtCodiceCassa_Tipo.PLUBase
                        ' PLUBase only caps the length at 6 and has no prefix rule, so "212345"
                        ' passes as PLUBase even though GetTipoArtCodiceCassa would call it
                        ' PLUNegozio.
                        If Item.Codice.Length > 6 Then Return ArtCodiceCassa_CheckItemResult.LunghezzaPLUBaseNonValida
                    Case ArtCodiceCassa_Tipo.TicketFid
                        ' The loyalty fields are tested in this order, so an item missing all
                        ' three reports CostoPuntiNonDefinito; a TicketFid code has no length
                        ' rule.
                        If Item.CostoPunti = 0 Then Return ArtCodiceCassa_CheckItemResult.CostoPuntiNonDefinito
                        If Item.IDRaccoltaFid = -1 Then Return ArtCodiceCassa_CheckItemResult.RaccoltaFidNonDefinita
                        If Item.IDCategoriaTessFid = -1 Then Return ArtCodiceCassa_CheckItemResult.CategoriaTesseraFidNonDefinita
                End Select
            End If
        End If

        Return ArtCodiceCassa_CheckItemResult.CodiceValido
    End Function

    ''' <summary>
    ''' Only the database row is affected; an item already held in memory keeps its old CodStato and
    ''' TimeStamp until it is reloaded with GetItem.
    ''' </summary>
    Public Sub ResetCodStato(ByVal IDArtCodCassa As Integer)
        Dim mySqlDBSP As New SqlDBStoredProc("uspResetCodStatoArticoloCodiceCassa")
        mySqlDBSP.ParamNames = New String() {"@IDArtCodCassa"}
        mySqlDBSP.ParamValues = New Object() {IDArtCodCassa}
        Me._MSSqlServer.ExecStoredProcedure(mySqlDBSP, Me._DBConn, , TIMEOUT_SEC)

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "ArtCodiciCassa ResetCodStato", mySqlDBSP.ParamNames, mySqlDBSP.ParamValues)
    End Sub

    ''' <summary>
    ''' Creates and inserts a new active EAN for the article by continuing the highest existing code
    ''' with the given prefix and length. Because LEN is fixed, the text MAX equals the numeric
    ''' maximum. Example with Prefisso "200" and Lunghezza 13: with no match, the body is "200" plus
    ''' "1" padded to 9 chars, giving "200000000001". With a max of "2000000000057", the check digit
    ''' is dropped, 200000000005 + 1 gives "200000000006", and a fresh check digit is appended.
    ''' </summary>
    Public Sub AutoGenEAN(ByVal IDArt As Integer, ByVal Prefisso As String, ByVal Lunghezza As Byte)
        Dim ReturnValue As Object
        Dim EANCheckDigit As String
        Dim EANCodice As String
        Dim SQLcmd As String
        Dim Item As ArtCodiceCassa

        ' Prefisso is placed into the LIKE text as given, which is why it is required to be
        ' numeric.
        If String.IsNullOrEmpty(Prefisso) OrElse Not IsNumeric(Prefisso) Then
            Throw New ArgumentException("Parametro non valorizzato correttamente.", "Prefisso")
        End If
        If Lunghezza <> 8 AndAlso Lunghezza <> 13 Then Throw New ArgumentException("La lunghezza del codice deve essere 8 o 13", "Lunghezza")
        SQLcmd = String.Format("SELECT MAX({0}) FROM {1} WHERE {2} LIKE '{3}%' AND LEN({4}) = {5} AND {6} = 1", _
                               "Codice", "Articolo_CodiciCassa", "Codice", Prefisso, "Codice", Lunghezza, "CodTipo")
        ReturnValue = Me._MSSqlServer.ExecuteScalar(SQLcmd, Me._DBConn)
        If ReturnValue Is Nothing OrElse IsDBNull(ReturnValue) Then
            ' The padding width is Lunghezza minus the prefix length minus the one place kept for
            ' the check digit.
            EANCodice = Prefisso & "1".PadLeft(Lunghezza - Prefisso.Length - 1, "0"c)
        Else
            EANCodice = ReturnValue.ToString
            EANCodice = EANCodice.Remove(EANCodice.Length - 1, 1)
            ' PadLeft restores leading zeros that Long.Parse dropped, so "000000000041" becomes
            ' "000000000042".
            EANCodice = (Long.Parse(EANCodice) + 1).ToString.PadLeft(EANCodice.Length, "0"c)
        End If
        EANCheckDigit = eBarCode.ComputeEANCheckDigit(EANCodice)
        EANCodice &= EANCheckDigit
        Item = New ArtCodiceCassa
        Item.SetDefault()
        Item.IDArt = IDArt
        Item.Codice = EANCodice
        Item.CodTipo = ArtCodiceCassa_Tipo.EAN
        Item.CodStato = ArtCodiceCassa_Stato.Attivo
        ' AddItem fills in the new ID and timestamp, but Item is local, so neither value reaches
        ' the caller.
        Me.AddItem(Item)
    End Sub

    ''' <summary>
    ''' The procedure chooses the code, and nothing is returned here, so the new code has to be read
    ''' back from the database.
    ''' </summary>
    Public Sub AutoGenPLUBreve(ByVal IDArt As Integer)
        Dim mySqlDBSP As New SqlDBStoredProc("uspGeneraCodicePLUBreve")
        mySqlDBSP.ParamNames = New String() {"@IDArt"}
        mySqlDBSP.ParamValues = New Object() {IDArt}
        Me._MSSqlServer.ExecStoredProcedure(mySqlDBSP, Me._DBConn, , TIMEOUT_SEC)
    End Sub

    ''' <summary>
    ''' Returns -1 when the article has none of the five listed types; PLUBase and TicketFid codes
    ''' are never returned. Among matches, the latest DataInserimento wins.
    ''' </summary>
    Public Function GetLastItemID(ByVal IDArt As Integer) As Integer
        Dim ReturnValue As Object
        Dim SQLcmd As String
        Dim ArrCodTipo As String()

        '***** Corrette le condizioni per ritornare il possibile ultimo IDArtCodCassa creato stante l'introduzione dell'ecommerce (per cui il codice ID viene creato a codstato inattevo)
        '***** l'ultimo ID creato da restituire deve essere EAN o EANCartone (1/5) o PLUNegozio o NegozioOut (3/6) o eventualmente Altro (4) se trovato
        ReDim ArrCodTipo(4)
        ' ToString("D") gives each enum's number as text, so String.Join produces a numeric IN
        ' list.
        ArrCodTipo(0) = ArtCodiceCassa_Tipo.EAN.ToString("D")
        ArrCodTipo(1) = ArtCodiceCassa_Tipo.PLUNegozio.ToString("D")
        ArrCodTipo(2) = ArtCodiceCassa_Tipo.NegozioOut.ToString("D")
        ArrCodTipo(3) = ArtCodiceCassa_Tipo.EANCartone.ToString("D")
        ArrCodTipo(4) = ArtCodiceCassa_Tipo.Altro.ToString("D")

        SQLcmd = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3} AND {4} IN ({5}) ORDER BY {6} DESC", _
                               "IDArtCodCassa", "Articolo_CodiciCassa", "IDArt", IDArt, "CodTipo", _
                               String.Join(",", ArrCodTipo), "DataInserimento")
        ReturnValue = Me._MSSqlServer.ExecuteScalar(SQLcmd, Me._DBConn)
        If ReturnValue Is Nothing OrElse IsDBNull(ReturnValue) Then
            Return -1
        Else
            Return CInt(ReturnValue)
        End If
    End Function

    ''' <summary>
    ''' Fills the DescrTipo and DescrStato text columns from lookup tables whose Codice column holds
    ''' the numeric type or state. DescrArt, NumEtichetteStampare, DataUltimaVendita and TimeStamp
    ''' are not written. TipiCodiceCassa needs a row for every type used, since an empty Select
    ''' result makes the (0) index throw. A NonDefinito state skips its lookup and writes an empty
    ''' description.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As ArtCodiceCassa, ByRef ItemRow As DataRow, _
                                   ByRef TipiCodiceCassa As DataTable, ByRef StatoCodiciCassa As DataTable)
        Dim Filter As String
        ItemRow("IDArtCodCassa") = Item.ID
        ItemRow("IDArt") = Item.IDArt
        ItemRow("Codice") = Item.Codice
        ' CodTipo and CodStato are written as numeric text, which the DataRow converts to the
        ' column's type.
        ItemRow("CodTipo") = Item.CodTipo.ToString("D")
        ItemRow("CodStato") = Item.CodStato.ToString("D")
        ItemRow("Descrizione") = Item.Descrizione
        ItemRow("NumPezzi") = Item.NumPezzi
        ItemRow("Prezzo") = Item.Prezzo
        ItemRow("ScontoVal") = Item.ScontoVal
        ItemRow("ScontoPerc") = Item.ScontoPerc
        ItemRow("IDLayoutEtichettaStandard") = Item.IDLayoutEtichettaStandard
        ItemRow("IDLayoutEtichettaOfferta") = Item.IDLayoutEtichettaOfferta
        ItemRow("NumEtichetteStandard") = Item.NumEtichetteStandard
        ItemRow("NumEtichetteOfferta") = Item.NumEtichetteOfferta
        ItemRow("IDRaccoltaFid") = Item.IDRaccoltaFid
        ItemRow("IDCategoriaTessFid") = Item.IDCategoriaTessFid
        ItemRow("CostoPunti") = Item.CostoPunti
        ItemRow("FLEtichettaScaffale") = Item.EtichettaScaffale
        ItemRow("FLEtichettaProdotto") = Item.EtichettaProdotto

        ' For example, a type whose number is 3 gives the filter "Codice = 3".
        Filter = String.Format("{0} = {1:D}", "Codice", Item.CodTipo)
        ItemRow("DescrTipo") = TipiCodiceCassa.Select(Filter)(0)("Descrizione").ToString
        Filter = String.Format("{0} = {1:D}", "Codice", Item.CodStato)
        ItemRow("DescrStato") = If(Item.CodStato = ArtCodiceCassa_Stato.NonDefinito, String.Empty, StatoCodiciCassa.Select(Filter)(0)("Descrizione").ToString)
    End Sub

    ''' <summary>
    ''' Reads DescrArt and DataUltimaVendita, which Item2DataRow does not write, so the row must
    ''' already carry those columns, as view rows do. TimeStamp stays Nothing and
    ''' NumEtichetteStampare stays 0, so an item built here carries no timestamp for UpdItem or
    ''' DelItem.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow) As ArtCodiceCassa
        Dim Item As New ArtCodiceCassa
        Item.SetDefault()
        Item.ID = ItemRow("IDArtCodCassa")
        Item.IDArt = ItemRow("IDArt")
        Item.Codice = ItemRow("Codice").ToString
        Item.CodTipo = ItemRow("CodTipo")
        Item.CodStato = ItemRow("CodStato")
        Item.Descrizione = ItemRow("Descrizione").ToString
        Item.DescrArt = ItemRow("DescrArt").ToString
        Item.NumPezzi = ItemRow("NumPezzi")
        Item.Prezzo = ItemRow("Prezzo")
        Item.ScontoVal = ItemRow("ScontoVal")
        Item.ScontoPerc = ItemRow("ScontoPerc")
        Item.IDLayoutEtichettaStandard = ItemRow("IDLayoutEtichettaStandard")
        Item.IDLayoutEtichettaOfferta = ItemRow("IDLayoutEtichettaOfferta")
        Item.NumEtichetteStandard = ItemRow("NumEtichetteStandard")
        Item.NumEtichetteOfferta = ItemRow("NumEtichetteOfferta")
        Item.IDRaccoltaFid = ItemRow("IDRaccoltaFid")
        Item.IDCategoriaTessFid = ItemRow("IDCategoriaTessFid")
        Item.CostoPunti = ItemRow("CostoPunti")
        Item.EtichettaScaffale = ItemRow("FLEtichettaScaffale")
        Item.EtichettaProdotto = ItemRow("FLEtichettaProdotto")
        Item.DataUltimaVendita = If(IsDBNull(ItemRow("DataUltimaVendita")), #1/1/1900#, CDate(ItemRow("DataUltimaVendita")))
        Return Item
    End Function

    ''' <summary>
    ''' Moves a code to another article with a plain UPDATE. Unlike UpdItem, it sends no timestamp,
    ''' writes no log and passes a fixed 30 as its timeout instead of TIMEOUT_SEC.
    ''' </summary>
    Public Sub UpdItemIDArt(ByVal IDArtCodCassa As Integer, ByVal IDArt As Integer)
        Dim SQLcmd As String = String.Format("UPDATE {0} SET {1} = {2} WHERE {3} = {4}", _
                               "Articolo_CodiciCassa", "IDArt", IDArt, "IDArtCodCassa", IDArtCodCassa)
        Me._MSSqlServer.ExecuteNonQuery(SQLcmd, Me._DBConn, 30)
    End Sub

    ''' <summary>
    ''' Gives the base class the table, the view, the IDArtCodCassa ID column, the Codice code
    ''' column and an array holding Codice; GetItem(String) depends on these through
    ''' MyBase.GetItemID.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParams)
        MyBase.New(DBParams, "Articolo_CodiciCassa", "viewArticolo_CodiciCassa", "IDArtCodCassa", "Codice", New String() {"Codice"})
    End Sub

End Class
