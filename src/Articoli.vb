Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer
Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared

''' <summary>
''' Stores and loads articles in the Articolo table and several related views through one
''' SqlConnection that the constructor opens and Dispose closes. Reads build SQL text with
''' String.Format and run it through a new MSSqlServer helper on each call. Writes go through stored
''' procedures described by SqlDBStoredProc objects, whose parallel name and value arrays must line
''' up position by position. The Articolo structure carries the data. GetItem fills it, CheckItem
''' validates it, and AddItem, UpdItem and DelItem send it back, refreshing its ID and TimeStamp
''' from output values. The caller must dispose the instance when finished, because the methods
''' reuse the shared connection and never reopen it.
''' </summary>
Public Class Articoli
    Implements IDisposable

#Region " Variabili private "

    ''' <summary>
    ''' The one connection that the data methods use. It is opened in the constructor and is never
    ''' reopened. After Dispose has closed it and set it to Nothing, any further call fails.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing
    ''' <summary>
    ''' Set by Dispose(Boolean) so that a second Dispose call does nothing.
    ''' </summary>
    Private disposedValue As Boolean

#End Region

#Region " Metodi privati "

    ''' <summary>
    ''' Verifica se il codice dell'articolo indicato e' univoco
    ''' </summary>
    ''' <param name="Codice">Codice dell'articolo</param>
    ''' <param name="ItemID">ID dell'articolo (-1 se nuovo)</param>
    ''' <returns>Boolean. True se univoco, altrimenti False</returns>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Integer) As Boolean
        Dim SqlIns As String
        ' For an existing item, the row with its own ID is excluded, so an item may keep its
        ' current code. For example, item 42 with code "A1" only fails if some other row also has
        ' "A1". The code is trimmed and single quotes are doubled, so O'K becomes 'O''K' inside
        ' the literal. Codice must not be Nothing, because Trim is called on it.
        If ItemID = -1 Then
            SqlIns = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", "Articolo", Codice.Trim.Replace("'", "''"))
        Else
            SqlIns = String.Format("SELECT COUNT(*) FROM {0} WHERE IDArt <> {1} AND Codice = '{2}'", "Articolo", ItemID, Codice.Trim.Replace("'", "''"))
        End If

        ' COUNT(*) equal to zero means that no other row holds the code, which gives True.
        Return CInt(New MSSqlServer().ExecuteScalar(SqlIns, _DBConn)) = 0

    End Function

#End Region

#Region " Metodi pubblici "

    ''' <summary>
    ''' Verifica se un Articoli esiste
    ''' </summary>
    ''' <param name="IDArt">ID dell'Articoli</param>
    ''' <returns>True se l'Articoli esiste, altrimenti False</returns>
    Public Function ItemExist(ByVal IDArt As Integer) As Boolean
        ' IDArt is an Integer, so it is formatted straight into the SQL text without quoting. Any
        ' count above zero gives True.
        Dim Sql As String = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = {2}", "Articolo", ArticoloFields.IDArt.Name, IDArt)
        Return CInt(New MSSqlServer().ExecuteScalar(Sql, _DBConn)) <> 0
    End Function
    Public Function GetItemID(ByVal Codice As String) As Integer
        ' Nothing or an empty code returns -1 without querying. Unlike CheckUniqueItemCod, the
        ' code is not trimmed here, so surrounding spaces must match the stored value exactly.
        If String.IsNullOrEmpty(Codice) Then Return -1

        Dim SQL As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = '{3}'", ArticoloFields.IDArt.Name, "Articolo", ArticoloFields.Codice.Name, Codice.Replace("'", "''"))
        Dim Result As Object = New MSSqlServer().ExecuteScalar(SQL, _DBConn)
        ' When no row matches, the helper's result is Nothing and -1 is returned, which is the
        ' same "no ID" value that SetDefault and CheckItem use. If several rows share the code,
        ' TOP 1 picks one of them.
        Return If(Result Is Nothing, -1, CInt(Result))
    End Function

    ''' <summary>
    ''' Same lookup as GetItemID, but it matches the TabacchiCodArt column instead of Codice.
    ''' </summary>
    Public Function Tabacchi_GetItemID(ByVal Codice As String) As Integer
        If String.IsNullOrEmpty(Codice) Then Return -1

        Dim SQL As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = '{3}'", ArticoloFields.IDArt.Name, "Articolo", ArticoloFields.TabacchiCodArt.Name, Codice.Replace("'", "''"))
        Dim Result As Object = New MSSqlServer().ExecuteScalar(SQL, _DBConn)
        Return If(Result Is Nothing, -1, CInt(Result))
    End Function

    ''' <summary>
    ''' Both TabacchiCodArt and TabacchiCodArtForn must match. A CodArtForn of Nothing is turned
    ''' into an empty string, so it only matches rows whose column equals the empty string. An empty
    ''' CodArt still returns -1 straight away.
    ''' </summary>
    Public Function Tabacchi_GetItemID(ByVal CodArt As String, ByVal CodArtForn As String) As Integer
        If String.IsNullOrEmpty(CodArt) Then Return -1

        Dim SQL As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = '{3}' AND {4} = '{5}'", ArticoloFields.IDArt.Name, "Articolo", ArticoloFields.TabacchiCodArt.Name, CodArt.Replace("'", "''"), ArticoloFields.TabacchiCodArtForn.Name, If(CodArtForn, String.Empty).Replace("'", "''"))
        Dim Result As Object = New MSSqlServer().ExecuteScalar(SQL, _DBConn)
        Return If(Result Is Nothing, -1, CInt(Result))
    End Function

    Public Function GetItemCode(ByVal IDArt As Integer) As String
        Dim SQL As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", ArticoloFields.Codice.Name, "Articolo", ArticoloFields.IDArt.Name, IDArt)
        ' If the scalar is Nothing because no row matched, the If operator substitutes
        ' String.Empty. An unknown ID therefore yields "" rather than an exception, and any result
        ' is trimmed.
        Return If(New MSSqlServer().ExecuteScalar(SQL, _DBConn), String.Empty).ToString.Trim
    End Function

    Public Function GetItemHoReCaCodeVariante(ByVal IDArt As Integer) As Short
        Dim SQL As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", ArticoloFields.HoReCaCodiceVariante.Name, "Articolo", ArticoloFields.IDArt.Name, IDArt)
        ' CShort turns Nothing into 0, so an unknown ID gives 0 here and not -1 as in the other
        ' getters.
        Return CShort(New MSSqlServer().ExecuteScalar(SQL, _DBConn))
    End Function

    Public Function GetItemIDRepartoCassa(ByVal IDArt As Integer) As Integer
        Dim SQL As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", ArticoloFields.IDRepartoCassa.Name, "Articolo", ArticoloFields.IDArt.Name, IDArt)
        Dim Result As Object = New MSSqlServer().ExecuteScalar(SQL, _DBConn)
        ' Returns -1 when no row is found, which matches the -1 that CheckItem treats as a missing
        ' reparto.
        Return If(Result IsNot Nothing, CInt(Result), -1)
    End Function

    ''' <summary>
    ''' Builds the full Articolo for one ID from viewArticolo, including the lookup descriptions
    ''' that only the view provides.
    ''' </summary>
    Public Function GetItem(ByVal IDArt As Integer) As Articolo

        Dim SqlIns As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "viewArticolo", ArticoloFields.IDArt.Name, IDArt)

        ' The reader is closed explicitly before returning, so the shared connection is free for
        ' the next command.
        Dim dr As SqlDataReader = New MSSqlServer().ExecuteReader(SqlIns, _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)
        Dim Item As New Articolo
        ' SetDefault runs first, so an ID with no row returns the default structure with ID -1.
        ' Callers can test Item.ID = -1 to detect a missing article.
        Item.SetDefault()
        If dr.Read Then
            Item.ID = CInt(dr(ArticoloFields.IDArt.Name))

            ' Enum columns are read as numbers and cast to the enum type. Numeric, Boolean and
            ' Date conversions in this block need non-null column values, while ToString turns a
            ' DBNull into an empty string.
            Item.CodStato = CType(CShort(dr(ArticoloFields.CodStato.Name)), Articolo_CodStato)
            Item.Codice = dr(ArticoloFields.Codice.Name).ToString
            Item.Descrizione = dr(ArticoloFields.Descrizione.Name).ToString
            Item.DescrBreve = dr(ArticoloFields.DescrBreve.Name).ToString
            Item.CodTipoVendArt = CType(CShort(dr(ArticoloFields.CodTipoVendArt.Name)), Articolo_TipoVend)
            Item.FLArtMovMisuraCorpo = CBool(dr(ArticoloFields.FLArtMovMisuraCorpo.Name))
            Item.IDGruppoArt = CInt(dr(ArticoloFields.IDGruppoArt.Name))
            Item.IDCategoria = CInt(dr(ArticoloFields.IDCategoria.Name))
            Item.IDClasse = CInt(dr(ArticoloFields.IDClasse.Name))
            Item.IDSottoClasse = CInt(dr(ArticoloFields.IDSottoClasse.Name))
            Item.IDAliquotaIVA = CInt(dr(ArticoloFields.IDAliquotaIVA.Name))
            Item.IDUnitaMisuraConf = CInt(dr(ArticoloFields.IDUnitaMisuraConf.Name))
            Item.IDUnitaMisuraAcq = CInt(dr(ArticoloFields.IDUnitaMisuraAcq.Name))
            Item.FLEvidenziaDocAcq = CBool(dr(ArticoloFields.FLEvidenziaDocAcq.Name))
            Item.PezziImballo = CInt(dr(ArticoloFields.PezziImballo.Name))
            Item.IDRepartoCassa = CInt(dr(ArticoloFields.IDRepartoCassa.Name))
            Item.IDRepProd = CInt(dr(ArticoloFields.IDRepProd.Name))
            Item.IDProduttore = CInt(dr(ArticoloFields.IDProduttore.Name))
            Item.CodPosizionamento = CType(CInt(dr(ArticoloFields.CodPosizionamento.Name)), Posizionamento)
            Item.CodStagionalita = CType(CInt(dr(ArticoloFields.CodStagionalita.Name)), Stagionalita)
            Item.IDProvenienza = CInt(dr(ArticoloFields.IDProvenienza.Name))
            Item.IDComposizione = CInt(dr(ArticoloFields.IDComposizione.Name))
            Item.Nota = dr(ArticoloFields.Nota.Name).ToString
            Item.QtaConf = CDec(dr(ArticoloFields.QtaConf.Name))
            Item.PathImmagine = dr(ArticoloFields.PathImmagine.Name).ToString
            Item.FLImgToEComm = CBool(dr(ArticoloFields.FLImgToEComm.Name))
            Item.DescrEtichettaRiga1 = dr(ArticoloFields.DescrEtichettaRiga1.Name).ToString
            Item.DescrEtichettaRiga2 = dr(ArticoloFields.DescrEtichettaRiga2.Name).ToString
            Item.IDLayoutEtichettaStandard = CInt(dr(ArticoloFields.IDLayoutEtichettaStandard.Name))
            Item.IDLayoutEtichettaOfferta = CInt(dr(ArticoloFields.IDLayoutEtichettaOfferta.Name))
            Item.IDLayoutEtichettaProdotto = CInt(dr(ArticoloFields.IDLayoutEtichettaProdotto.Name))
            Item.NumEtichetteStandard = CByte(dr(ArticoloFields.NumEtichetteStandard.Name))
            Item.NumEtichetteOfferta = CByte(dr(ArticoloFields.NumEtichetteOfferta.Name))
            Item.OrdEtichetteFlussoTerm = CInt(dr(ArticoloFields.OrdEtichetteFlussoTerm.Name))
            Item.IDLayoutEtichettaStampare = CInt(dr(ArticoloFields.IDLayoutEtichettaStampare.Name))
            Item.NumEtichetteStampare = CByte(dr(ArticoloFields.NumEtichetteStampare.Name))
            Item.IDLayoutEtichettaProdottoStampare = CInt(dr(ArticoloFields.IDLayoutEtichettaProdottoStampare.Name))
            Item.NumEtichetteProdottoStampare = CInt(dr(ArticoloFields.NumEtichetteProdottoStampare.Name))
            Item.OpzioniVendita_CodImpostaPrezzo = CType(CInt(dr(ArticoloFields.OpzioniVendita_CodImpostaPrezzo.Name)), OpzioniVendita_TipoImpostaPrezzo)
            Item.OpzioniVendita_CodImpostaQuantita = CType(CInt(dr(ArticoloFields.OpzioniVendita_CodImpostaQuantita.Name)), OpzioniVendita_TipoImpostaQuantita)
            Item.OpzioniVendita_ResoConsentito = CBool(dr(ArticoloFields.OpzioniVendita_ResoConsentito.Name))
            Item.OpzioniVendita_ScontiSubtotale = CBool(dr(ArticoloFields.OpzioniVendita_ScontiSubtotale.Name))
            Item.OpzioniVendita_Scontabile = CBool(dr(ArticoloFields.OpzioniVendita_Scontabile.Name))
            Item.OpzioniVendita_ObbligoCodiceAccessorio = CBool(dr(ArticoloFields.OpzioniVendita_ObbligoCodiceAccessorio.Name))
            Item.OpzioniVendita_FinalizzaScontrino = CBool(dr(ArticoloFields.OpzioniVendita_FinalizzaScontrino.Name))
            Item.OpzioniVendita_EseguiScript = CBool(dr(ArticoloFields.OpzioniVendita_EseguiScript.Name))
            Item.EComm_FLAttivo = CBool(dr(ArticoloFields.EComm_FLAttivo.Name))
            Item.EComm_QtaSaleWarning = CDec(dr(ArticoloFields.EComm_QtaSaleWarning.Name))
            Item.EComm_QtaSaleRemove = CDec(dr(ArticoloFields.EComm_QtaSaleRemove.Name))
            Item.EComm_Descrizione = dr(ArticoloFields.EComm_Descrizione.Name).ToString.Trim
            Item.EComm_DescrEstesa = dr(ArticoloFields.EComm_DescrEstesa.Name).ToString.Trim
            Item.QRCode = dr(ArticoloFields.QRCode.Name).ToString.Trim
            Item.FLAbilitaGestLotti = CBool(dr(ArticoloFields.FLAbilitaGestLotti.Name))
            Item.FLAutoGenLotto = CBool(dr(ArticoloFields.FLAutoGenLotto.Name))
            Item.CodTipoLotto = CType(CShort(dr(ArticoloFields.CodTipoLotto.Name)), ArtStoricoLotti_Tipo)
            ' These three columns are read by literal name, and the names differ from the
            ' structure fields: PrefissoLotti fills PrefissoLotto, and GGScadenzaLotto and
            ' GGScadenzaLottoATM fill the GGConservazione fields. AddItem and UpdItem repeat the
            ' same literal parameter names.
            Item.PrefissoLotto = dr("PrefissoLotti").ToString.Trim
            Item.GGConservazioneLotto = CShort(dr("GGScadenzaLotto"))
            Item.GGConservazioneLottoATM = CShort(dr("GGScadenzaLottoATM"))
            Item.IDLayoutEtichettaLotto = CInt(dr(ArticoloFields.IDLayoutEtichettaLotto.Name))
            Item.IngredientiRiga1 = dr(ArticoloFields.IngredientiRiga1.Name).ToString.Trim
            Item.IngredientiRiga2 = dr(ArticoloFields.IngredientiRiga2.Name).ToString.Trim
            Item.IngredientiRiga3 = dr(ArticoloFields.IngredientiRiga3.Name).ToString.Trim
            Item.IngredientiRiga4 = dr(ArticoloFields.IngredientiRiga4.Name).ToString.Trim
            Item.IngredientiRiga5 = dr(ArticoloFields.IngredientiRiga5.Name).ToString.Trim
            Item.IngredientiRiga6 = dr(ArticoloFields.IngredientiRiga6.Name).ToString.Trim
            Item.IngredientiRiga7 = dr(ArticoloFields.IngredientiRiga7.Name).ToString.Trim
            Item.IngredientiRiga8 = dr(ArticoloFields.IngredientiRiga8.Name).ToString.Trim
            Item.IngredientiRiga9 = dr(ArticoloFields.IngredientiRiga9.Name).ToString.Trim
            Item.IngredientiRiga10 = dr(ArticoloFields.IngredientiRiga10.Name).ToString.Trim
            Item.AllergeniRiga1 = dr(ArticoloFields.AllergeniRiga1.Name).ToString.Trim
            Item.AllergeniRiga2 = dr(ArticoloFields.AllergeniRiga2.Name).ToString.Trim
            Item.AllergeniRiga3 = dr(ArticoloFields.AllergeniRiga3.Name).ToString.Trim
            Item.AllergeniRiga4 = dr(ArticoloFields.AllergeniRiga4.Name).ToString.Trim
            Item.AllergeniRiga5 = dr(ArticoloFields.AllergeniRiga5.Name).ToString.Trim
            Item.HoReCaCodTipoArt = CType(CShort(dr(ArticoloFields.HoReCaCodTipoArt.Name)), Articolo_HoReCaTipoArt)
            Item.HoReCaCodiceVariante = CShort(dr(ArticoloFields.HoReCaCodiceVariante.Name))
            Item.HoReCaCodTipoVariante = CType(CShort(dr(ArticoloFields.HoReCaCodTipoVariante.Name)), HoReCaTipoVar)
            Item.HoReCaVarianteIncremento = CDec(dr(ArticoloFields.HoReCaVarianteIncremento.Name))
            Item.HoReCaVarianteDecremento = CDec(dr(ArticoloFields.HoReCaVarianteDecremento.Name))
            Item.HoReCaHoReCaPreferiti = CBool(dr(ArticoloFields.HoReCaHoReCaPreferiti.Name))
            Item.TabacchiCodArt = dr(ArticoloFields.TabacchiCodArt.Name).ToString.Trim
            Item.TabacchiCodArtForn = dr(ArticoloFields.TabacchiCodArtForn.Name).ToString.Trim
            Item.TabacchiRadiato = CBool(dr(ArticoloFields.TabacchiRadiato.Name))
            Item.TabacchiInfoConf = dr(ArticoloFields.TabacchiInfoConf.Name).ToString.Trim
            Item.TabacchiRiordino = CDec(dr(ArticoloFields.TabacchiRiordino.Name))
            Item.TabacchiPesoUnita = CDec(dr(ArticoloFields.TabacchiPesoUnita.Name))
            Item.TabacchiPezziUnita = CDec(dr(ArticoloFields.TabacchiPezziUnita.Name))
            Item.TabacchiPrezzoKG = CDec(dr(ArticoloFields.TabacchiPrezzoKG.Name))
            Item.PortaleB2B_FLAttivo = CBool(dr(ArticoloFields.PortaleB2B_FLAttivo.Name))
            Item.PortaleB2B_FLOrdVincoloGiac = CBool(dr(ArticoloFields.PortaleB2B_FLOrdVincoloGiac.Name))
            Item.AbilitaDateScadenza = CBool(dr(ArticoloFields.FLAbilitaDateScadenza.Name))
            ' The row version is kept as an untyped Object and handed back unchanged to UpdItem
            ' and DelItem.
            Item.TimeStamp = dr("TimeStampCol")

            Item.InOfferta = CBool(dr("FLInOfferta"))

            ' From here on the values come from joined lookups in viewArticolo. AddItem and
            ' UpdItem do not send them, so setting them on Item changes nothing in the database.
            Item.CodRepartoCassa = dr(ViewArticoloFields.CodRepartoCassa.Name).ToString
            Item.DescrRepartoCassa = dr(ViewArticoloFields.DescrRepartoCassa.Name).ToString
            Item.CodCategoria = dr(ViewArticoloFields.CodCategoria.Name).ToString
            Item.DescrCategoria = dr(ViewArticoloFields.DescrCategoria.Name).ToString
            Item.CodClasse = dr(ViewArticoloFields.CodClasse.Name).ToString
            Item.DescrClasse = dr(ViewArticoloFields.DescrClasse.Name).ToString
            Item.CodSottoClasse = dr(ViewArticoloFields.CodSottoClasse.Name).ToString
            Item.DescrSottoClasse = dr(ViewArticoloFields.DescrSottoClasse.Name).ToString
            Item.CodUnitaMisura = dr(ViewArticoloFields.CodUnitaMisuraConf.Name).ToString
            Item.SiglaUnitaMisura = dr(ViewArticoloFields.UnitaMisuraConf.Name).ToString
            Item.AliquotaIVA = CDec(dr(ViewArticoloFields.AliquotaIVA.Name))
            Item.DescrStato = dr(ViewArticoloFields.DescrStato.Name).ToString
            Item.UltimoCodiceCassa = dr(ArticoloFields.UltimoCodiceCassa.Name).ToString
            ' CDate requires a non-null value in this column, otherwise the conversion throws.
            Item.DataUltimaVenditaCasse = CDate(dr(ArticoloFields.DataUltimaVenditaCasse.Name))
            Item.HasDiBa = CBool(dr("HasDiBa"))

            Item.FLTabacchi = CBool(dr(ArticoloFields.FLTabacchi.Name))
        End If
        dr.Close()

        Return Item

    End Function

    ''' <summary>
    ''' Filter and Sort are appended as raw SQL text, so they must be valid expressions over
    ''' viewArticolo columns. For example, Filter "CodStato = 1" and Sort "Codice" produce SELECT
    ''' &lt;id column&gt; FROM viewArticolo WHERE CodStato = 1 ORDER BY Codice. Both may be
    ''' overridden in a derived class.
    ''' </summary>
    Public Overridable Function GetItemIDs(Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As Collection(Of Integer)
        Dim SQL As String = String.Format("SELECT {0} FROM {1}", ArticoloFields.IDArt.Name, "viewArticolo")

        If Not String.IsNullOrEmpty(Filter) Then SQL &= " WHERE " & Filter
        If Not String.IsNullOrEmpty(Sort) Then SQL &= " ORDER BY " & Sort

        Dim Res As New Collection(Of Integer)

        ' The Using block closes the reader even when a conversion throws, freeing the shared
        ' connection.
        Using Reader As SqlDataReader = New MSSqlServer().ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)
            While Reader.Read
                Res.Add(CInt(Reader(ArticoloFields.IDArt.Name)))
            End While
        End Using

        Return Res

    End Function

    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQL As String = "SELECT {0} FROM {1}"

        ' With no field list every column of the view is returned. Otherwise the names are joined
        ' with commas as given, so each entry must be a valid column expression.
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            SQL = String.Format(SQL, "*", "viewArticolo")
        Else
            SQL = String.Format(SQL, String.Join(",", Fields), "viewArticolo")
        End If

        If Not String.IsNullOrEmpty(Filter) Then SQL &= " WHERE " & Filter
        If Not String.IsNullOrEmpty(Sort) Then SQL &= " ORDER BY " & Sort

        ' The ID column name is passed to the helper as its key argument, together with the shared
        ' timeout.
        Return New MSSqlServer().GetDataTable(SQL, _DBConn, ArticoloFields.IDArt.Name, MSSqlServer.TIMEOUT_SEC, Nothing)

    End Function
    Public Function ItemListSchema() As DataTable
        ' Returns the column layout of viewArticolo, keyed on the ID column, without fetching
        ' rows.
        Return New MSSqlServer().GetTableSchema("viewArticolo", _DBConn, New String() {ArticoloFields.IDArt.Name})
    End Function
    Public Function ItemListVarOfferte() As DataTable
        Dim SQL As String = "SELECT * FROM viewArticolo_VariazioniOfferte"
        ' This view is keyed on two columns, the offer detail ID and the article ID.
        Return New MSSqlServer().GetDataTable(SQL, _DBConn, New String() {VARFields.IDOffertaDettaglio.Name, VARFields.IDArt.Name}, MSSqlServer.TIMEOUT_SEC, Nothing)

    End Function
    ''' <summary>
    ''' Inserts a new article through uspInsArt. The TimeStampCol and IDArt parameters, named in the
    ''' constructor, are read back afterwards. Because Item is passed ByRef, the caller's variable
    ''' receives the new ID and TimeStamp.
    ''' </summary>
    Public Sub AddItem(ByRef Item As Articolo)
        Dim SqlSP As New MSSqlServer.SqlDBStoredProc("uspInsArt", "@TimeStampCol", ArticoloFields.IDArt.SPName)

        With SqlSP
            ' ParamNames and ParamValues are parallel arrays. The value at index i is bound to the
            ' name at index i, so a parameter must be added or removed at the same position in
            ' both arrays.
            .ParamNames = New String() {ArticoloFields.Codice.SPName, ArticoloFields.CodStato.SPName, ArticoloFields.Descrizione.SPName,
                                        ArticoloFields.DescrBreve.SPName, ArticoloFields.CodTipoVendArt.SPName, ArticoloFields.FLArtMovMisuraCorpo.SPName,
                                        ArticoloFields.IDGruppoArt.SPName, ArticoloFields.IDCategoria.SPName, ArticoloFields.IDClasse.SPName,
                                        ArticoloFields.IDSottoClasse.SPName, ArticoloFields.IDAliquotaIVA.SPName, ArticoloFields.IDUnitaMisuraConf.SPName,
                                        ArticoloFields.IDUnitaMisuraAcq.SPName, ArticoloFields.FLEvidenziaDocAcq.SPName, ArticoloFields.PezziImballo.SPName,
                                        ArticoloFields.IDRepartoCassa.SPName, ArticoloFields.IDRepProd.SPName, ArticoloFields.IDProduttore.SPName,
                                        ArticoloFields.CodPosizionamento.SPName, ArticoloFields.CodStagionalita.SPName, ArticoloFields.IDProvenienza.SPName,
                                        ArticoloFields.IDComposizione.SPName, ArticoloFields.Nota.SPName, ArticoloFields.QtaConf.SPName,
                                        ArticoloFields.PathImmagine.SPName, ArticoloFields.FLImgToEComm.SPName, ArticoloFields.DescrEtichettaRiga1.SPName,
                                        ArticoloFields.DescrEtichettaRiga2.SPName, ArticoloFields.IDLayoutEtichettaStandard.SPName,
                                        ArticoloFields.IDLayoutEtichettaOfferta.SPName, ArticoloFields.IDLayoutEtichettaProdotto.SPName,
                                        ArticoloFields.NumEtichetteStandard.SPName, ArticoloFields.NumEtichetteOfferta.SPName,
                                        ArticoloFields.OrdEtichetteFlussoTerm.SPName, ArticoloFields.IDLayoutEtichettaStampare.SPName,
                                        ArticoloFields.NumEtichetteStampare.SPName, ArticoloFields.IDLayoutEtichettaProdottoStampare.SPName,
                                        ArticoloFields.NumEtichetteProdottoStampare.SPName, ArticoloFields.OpzioniVendita_CodImpostaPrezzo.SPName,
                                        ArticoloFields.OpzioniVendita_CodImpostaQuantita.SPName, ArticoloFields.OpzioniVendita_ResoConsentito.SPName,
                                        ArticoloFields.OpzioniVendita_ScontiSubtotale.SPName, ArticoloFields.OpzioniVendita_Scontabile.SPName,
                                        ArticoloFields.OpzioniVendita_ObbligoCodiceAccessorio.SPName, ArticoloFields.OpzioniVendita_FinalizzaScontrino.SPName,
                                        ArticoloFields.OpzioniVendita_EseguiScript.SPName, ArticoloFields.EComm_FLAttivo.SPName,
                                        ArticoloFields.EComm_QtaSaleWarning.SPName, ArticoloFields.EComm_QtaSaleRemove.SPName,
                                        ArticoloFields.EComm_Descrizione.SPName, ArticoloFields.EComm_DescrEstesa.SPName, ArticoloFields.QRCode.SPName,
                                        ArticoloFields.FLAbilitaGestLotti.SPName, ArticoloFields.FLAutoGenLotto.SPName, ArticoloFields.CodTipoLotto.SPName,
                                        "@PrefissoLotti", ArticoloFields.IngredientiRiga1.SPName, ArticoloFields.IngredientiRiga2.SPName,
                                        ArticoloFields.IngredientiRiga3.SPName, ArticoloFields.IngredientiRiga4.SPName, ArticoloFields.IngredientiRiga5.SPName,
                                        ArticoloFields.IngredientiRiga6.SPName, ArticoloFields.IngredientiRiga7.SPName, ArticoloFields.IngredientiRiga8.SPName,
                                        ArticoloFields.IngredientiRiga9.SPName, ArticoloFields.IngredientiRiga10.SPName, ArticoloFields.AllergeniRiga1.SPName,
                                        ArticoloFields.AllergeniRiga2.SPName, ArticoloFields.AllergeniRiga3.SPName, ArticoloFields.AllergeniRiga4.SPName,
                                        ArticoloFields.AllergeniRiga5.SPName, "@GGScadenzaLotto", "@GGScadenzaLottoATM",
                                        ArticoloFields.IDLayoutEtichettaLotto.SPName, ArticoloFields.HoReCaCodTipoArt.SPName, ArticoloFields.HoReCaCodTipoVariante.SPName,
                                        ArticoloFields.HoReCaVarianteIncremento.SPName, ArticoloFields.HoReCaVarianteDecremento.SPName, ArticoloFields.HoReCaHoReCaPreferiti.SPName,
                                        ArticoloFields.TabacchiCodArt.SPName, ArticoloFields.TabacchiCodArtForn.SPName, ArticoloFields.TabacchiRadiato.SPName,
                                        ArticoloFields.TabacchiInfoConf.SPName, ArticoloFields.TabacchiRiordino.SPName, ArticoloFields.TabacchiPesoUnita.SPName,
                                        ArticoloFields.TabacchiPezziUnita.SPName, ArticoloFields.TabacchiPrezzoKG.SPName,
                                        ArticoloFields.PortaleB2B_FLAttivo.SPName, ArticoloFields.PortaleB2B_FLOrdVincoloGiac.SPName, ArticoloFields.FLAbilitaDateScadenza.SPName,
                                        "@TimeStampCol", ArticoloFields.IDArt.SPName}

            ' Enum fields are sent as decimal digit strings via ToString("D"), so a value of 3 is
            ' sent as "3". Some flags are sent as 1 or 0, others as raw Booleans.
            ' HoReCaCodiceVariante, UltimoCodiceCassa, DataUltimaVenditaCasse and FLTabacchi are
            ' not in this list.
            .ParamValues = New Object() {Item.Codice, Item.CodStato.ToString("D"), Item.Descrizione,
                                         Item.DescrBreve, Item.CodTipoVendArt.ToString("D"), If(Item.FLArtMovMisuraCorpo, 1, 0),
                                         Item.IDGruppoArt, Item.IDCategoria, Item.IDClasse,
                                         Item.IDSottoClasse, Item.IDAliquotaIVA, Item.IDUnitaMisuraConf,
                                         Item.IDUnitaMisuraAcq, Item.FLEvidenziaDocAcq, Item.PezziImballo,
                                         Item.IDRepartoCassa, Item.IDRepProd, Item.IDProduttore,
                                         Item.CodPosizionamento.ToString("D"), Item.CodStagionalita.ToString("D"), Item.IDProvenienza,
                                         Item.IDComposizione, Item.Nota, Item.QtaConf,
                                         Item.PathImmagine, Item.FLImgToEComm, Item.DescrEtichettaRiga1,
                                         Item.DescrEtichettaRiga2, Item.IDLayoutEtichettaStandard,
                                         Item.IDLayoutEtichettaOfferta, Item.IDLayoutEtichettaProdotto,
                                         Item.NumEtichetteStandard, Item.NumEtichetteOfferta,
                                         Item.OrdEtichetteFlussoTerm, Item.IDLayoutEtichettaStampare,
                                         Item.NumEtichetteStampare, Item.IDLayoutEtichettaProdottoStampare,
                                         Item.NumEtichetteProdottoStampare, Item.OpzioniVendita_CodImpostaPrezzo.ToString("D"),
                                         Item.OpzioniVendita_CodImpostaQuantita.ToString("D"), Item.OpzioniVendita_ResoConsentito,
                                         Item.OpzioniVendita_ScontiSubtotale, Item.OpzioniVendita_Scontabile,
                                         Item.OpzioniVendita_ObbligoCodiceAccessorio, Item.OpzioniVendita_FinalizzaScontrino,
                                         Item.OpzioniVendita_EseguiScript, Item.EComm_FLAttivo,
                                         Item.EComm_QtaSaleWarning, Item.EComm_QtaSaleRemove,
                                         Item.EComm_Descrizione, Item.EComm_DescrEstesa, Item.QRCode,
                                         Item.FLAbilitaGestLotti, Item.FLAutoGenLotto, Item.CodTipoLotto.ToString("D"),
                                         Item.PrefissoLotto, Item.IngredientiRiga1, Item.IngredientiRiga2,
                                         Item.IngredientiRiga3, Item.IngredientiRiga4, Item.IngredientiRiga5,
                                         Item.IngredientiRiga6, Item.IngredientiRiga7, Item.IngredientiRiga8,
                                         Item.IngredientiRiga9, Item.IngredientiRiga10, Item.AllergeniRiga1,
                                         Item.AllergeniRiga2, Item.AllergeniRiga3, Item.AllergeniRiga4,
                                         Item.AllergeniRiga5, Item.GGConservazioneLotto, Item.GGConservazioneLottoATM,
                                         Item.IDLayoutEtichettaLotto, Item.HoReCaCodTipoArt.ToString("D"), Item.HoReCaCodTipoVariante.ToString("D"),
                                         Item.HoReCaVarianteIncremento, Item.HoReCaVarianteDecremento, Item.HoReCaHoReCaPreferiti,
                                         Item.TabacchiCodArt, Item.TabacchiCodArtForn, If(Item.TabacchiRadiato, 1, 0),
                                         Item.TabacchiInfoConf, Item.TabacchiRiordino, Item.TabacchiPesoUnita,
                                         Item.TabacchiPezziUnita, Item.TabacchiPrezzoKG,
                                         If(Item.PortaleB2B_FLAttivo, 1, 0), If(Item.PortaleB2B_FLOrdVincoloGiac, 1, 0), If(Item.AbilitaDateScadenza, 1, 0),
                                         Nothing, -1}
        End With

        ' ReturnValueType.None means no result set is read. The output values end up on SqlSP,
        ' which is why they are read from it on the next lines.
        Call New MSSqlServer().ExecStoredProcedure(SqlSP, _DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)
        ' The last two values in ParamValues, Nothing and -1, are only inputs for the two output
        ' parameters. The real ID and timestamp come back through IDFieldValue and
        ' TimeStampFieldValue.
        Item.ID = CInt(SqlSP.IDFieldValue)
        Item.TimeStamp = SqlSP.TimeStampFieldValue

        ' The log entry is written only after the procedure call returns. An exception from the
        ' call skips it.
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Database, "Articoli AddItem", SqlSP.ParamNames, SqlSP.ParamValues, Nothing)

    End Sub

    ''' <summary>
    ''' Updates an existing article through uspUpdArt. No ID output is named, because the ID is
    ''' passed in as the first parameter. Only the new timestamp is read back.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As Articolo)

        Dim SqlSP As New MSSqlServer.SqlDBStoredProc("uspUpdArt", "@TimeStampCol", Nothing)

        With SqlSP
            ' This list starts with the ID parameter and ends with @OriginalTimeStampCol followed
            ' by @TimeStampCol. Apart from that it follows the AddItem order, so both methods need
            ' the same change when a column is added.
            .ParamNames = New String() {ArticoloFields.IDArt.SPName, ArticoloFields.Codice.SPName, ArticoloFields.CodStato.SPName, ArticoloFields.Descrizione.SPName,
                                        ArticoloFields.DescrBreve.SPName, ArticoloFields.CodTipoVendArt.SPName, ArticoloFields.FLArtMovMisuraCorpo.SPName,
                                        ArticoloFields.IDGruppoArt.SPName, ArticoloFields.IDCategoria.SPName, ArticoloFields.IDClasse.SPName,
                                        ArticoloFields.IDSottoClasse.SPName, ArticoloFields.IDAliquotaIVA.SPName, ArticoloFields.IDUnitaMisuraConf.SPName,
                                        ArticoloFields.IDUnitaMisuraAcq.SPName, ArticoloFields.FLEvidenziaDocAcq.SPName, ArticoloFields.PezziImballo.SPName,
                                        ArticoloFields.IDRepartoCassa.SPName, ArticoloFields.IDRepProd.SPName, ArticoloFields.IDProduttore.SPName,
                                        ArticoloFields.CodPosizionamento.SPName, ArticoloFields.CodStagionalita.SPName, ArticoloFields.IDProvenienza.SPName,
                                        ArticoloFields.IDComposizione.SPName, ArticoloFields.Nota.SPName, ArticoloFields.QtaConf.SPName,
                                        ArticoloFields.PathImmagine.SPName, ArticoloFields.FLImgToEComm.SPName, ArticoloFields.DescrEtichettaRiga1.SPName,
                                        ArticoloFields.DescrEtichettaRiga2.SPName, ArticoloFields.IDLayoutEtichettaStandard.SPName,
                                        ArticoloFields.IDLayoutEtichettaOfferta.SPName, ArticoloFields.IDLayoutEtichettaProdotto.SPName,
                                        ArticoloFields.NumEtichetteStandard.SPName, ArticoloFields.NumEtichetteOfferta.SPName,
                                        ArticoloFields.OrdEtichetteFlussoTerm.SPName, ArticoloFields.IDLayoutEtichettaStampare.SPName,
                                        ArticoloFields.NumEtichetteStampare.SPName, ArticoloFields.IDLayoutEtichettaProdottoStampare.SPName,
                                        ArticoloFields.NumEtichetteProdottoStampare.SPName, ArticoloFields.OpzioniVendita_CodImpostaPrezzo.SPName,
                                        ArticoloFields.OpzioniVendita_CodImpostaQuantita.SPName, ArticoloFields.OpzioniVendita_ResoConsentito.SPName,
                                        ArticoloFields.OpzioniVendita_ScontiSubtotale.SPName, ArticoloFields.OpzioniVendita_Scontabile.SPName,
                                        ArticoloFields.OpzioniVendita_ObbligoCodiceAccessorio.SPName, ArticoloFields.OpzioniVendita_FinalizzaScontrino.SPName,
                                        ArticoloFields.OpzioniVendita_EseguiScript.SPName, ArticoloFields.EComm_FLAttivo.SPName,
                                        ArticoloFields.EComm_QtaSaleWarning.SPName, ArticoloFields.EComm_QtaSaleRemove.SPName,
                                        ArticoloFields.EComm_Descrizione.SPName, ArticoloFields.EComm_DescrEstesa.SPName, ArticoloFields.QRCode.SPName,
                                        ArticoloFields.FLAbilitaGestLotti.SPName, ArticoloFields.FLAutoGenLotto.SPName, ArticoloFields.CodTipoLotto.SPName,
                                        "@PrefissoLotti", ArticoloFields.IngredientiRiga1.SPName, ArticoloFields.IngredientiRiga2.SPName,
                                        ArticoloFields.IngredientiRiga3.SPName, ArticoloFields.IngredientiRiga4.SPName, ArticoloFields.IngredientiRiga5.SPName,
                                        ArticoloFields.IngredientiRiga6.SPName, ArticoloFields.IngredientiRiga7.SPName, ArticoloFields.IngredientiRiga8.SPName,
                                        ArticoloFields.IngredientiRiga9.SPName, ArticoloFields.IngredientiRiga10.SPName, ArticoloFields.AllergeniRiga1.SPName,
                                        ArticoloFields.AllergeniRiga2.SPName, ArticoloFields.AllergeniRiga3.SPName, ArticoloFields.AllergeniRiga4.SPName,
                                        ArticoloFields.AllergeniRiga5.SPName, "@GGScadenzaLotto", "@GGScadenzaLottoATM",
                                        ArticoloFields.IDLayoutEtichettaLotto.SPName, ArticoloFields.HoReCaCodTipoArt.SPName, ArticoloFields.HoReCaCodTipoVariante.SPName,
                                        ArticoloFields.HoReCaVarianteIncremento.SPName, ArticoloFields.HoReCaVarianteDecremento.SPName, ArticoloFields.HoReCaHoReCaPreferiti.SPName,
                                        ArticoloFields.TabacchiCodArt.SPName, ArticoloFields.TabacchiCodArtForn.SPName, ArticoloFields.TabacchiRadiato.SPName,
                                        ArticoloFields.TabacchiInfoConf.SPName, ArticoloFields.TabacchiRiordino.SPName, ArticoloFields.TabacchiPesoUnita.SPName,
                                        ArticoloFields.TabacchiPezziUnita.SPName, ArticoloFields.TabacchiPrezzoKG.SPName,
                                        ArticoloFields.PortaleB2B_FLAttivo.SPName, ArticoloFields.PortaleB2B_FLOrdVincoloGiac.SPName, ArticoloFields.FLAbilitaDateScadenza.SPName,
                                        "@OriginalTimeStampCol", "@TimeStampCol"}

            ' The last two values bind Item.TimeStamp, as last read, to @OriginalTimeStampCol and
            ' Nothing to the @TimeStampCol output.
            .ParamValues = New Object() {Item.ID, Item.Codice, Item.CodStato.ToString("D"), Item.Descrizione,
                                         Item.DescrBreve, Item.CodTipoVendArt.ToString("D"), If(Item.FLArtMovMisuraCorpo, 1, 0),
                                         Item.IDGruppoArt, Item.IDCategoria, Item.IDClasse,
                                         Item.IDSottoClasse, Item.IDAliquotaIVA, Item.IDUnitaMisuraConf,
                                         Item.IDUnitaMisuraAcq, Item.FLEvidenziaDocAcq, Item.PezziImballo,
                                         Item.IDRepartoCassa, Item.IDRepProd, Item.IDProduttore,
                                         Item.CodPosizionamento.ToString("D"), Item.CodStagionalita.ToString("D"), Item.IDProvenienza,
                                         Item.IDComposizione, Item.Nota, Item.QtaConf,
                                         Item.PathImmagine, Item.FLImgToEComm, Item.DescrEtichettaRiga1,
                                         Item.DescrEtichettaRiga2, Item.IDLayoutEtichettaStandard,
                                         Item.IDLayoutEtichettaOfferta, Item.IDLayoutEtichettaProdotto,
                                         Item.NumEtichetteStandard, Item.NumEtichetteOfferta,
                                         Item.OrdEtichetteFlussoTerm, Item.IDLayoutEtichettaStampare,
                                         Item.NumEtichetteStampare, Item.IDLayoutEtichettaProdottoStampare,
                                         Item.NumEtichetteProdottoStampare, Item.OpzioniVendita_CodImpostaPrezzo.ToString("D"),
                                         Item.OpzioniVendita_CodImpostaQuantita.ToString("D"), Item.OpzioniVendita_ResoConsentito,
                                         Item.OpzioniVendita_ScontiSubtotale, Item.OpzioniVendita_Scontabile,
                                         Item.OpzioniVendita_ObbligoCodiceAccessorio, Item.OpzioniVendita_FinalizzaScontrino,
                                         Item.OpzioniVendita_EseguiScript, Item.EComm_FLAttivo,
                                         Item.EComm_QtaSaleWarning, Item.EComm_QtaSaleRemove,
                                         Item.EComm_Descrizione, Item.EComm_DescrEstesa, Item.QRCode,
                                         Item.FLAbilitaGestLotti, Item.FLAutoGenLotto, Item.CodTipoLotto.ToString("D"),
                                         Item.PrefissoLotto, Item.IngredientiRiga1, Item.IngredientiRiga2,
                                         Item.IngredientiRiga3, Item.IngredientiRiga4, Item.IngredientiRiga5,
                                         Item.IngredientiRiga6, Item.IngredientiRiga7, Item.IngredientiRiga8,
                                         Item.IngredientiRiga9, Item.IngredientiRiga10, Item.AllergeniRiga1,
                                         Item.AllergeniRiga2, Item.AllergeniRiga3, Item.AllergeniRiga4,
                                         Item.AllergeniRiga5, Item.GGConservazioneLotto, Item.GGConservazioneLottoATM,
                                         Item.IDLayoutEtichettaLotto, Item.HoReCaCodTipoArt.ToString("D"), Item.HoReCaCodTipoVariante.ToString("D"),
                                         Item.HoReCaVarianteIncremento, Item.HoReCaVarianteDecremento, Item.HoReCaHoReCaPreferiti,
                                         Item.TabacchiCodArt, Item.TabacchiCodArtForn, If(Item.TabacchiRadiato, 1, 0),
                                         Item.TabacchiInfoConf, Item.TabacchiRiordino, Item.TabacchiPesoUnita,
                                         Item.TabacchiPezziUnita, Item.TabacchiPrezzoKG,
                                         If(Item.PortaleB2B_FLAttivo, 1, 0), If(Item.PortaleB2B_FLOrdVincoloGiac, 1, 0), If(Item.AbilitaDateScadenza, 1, 0),
                                         Item.TimeStamp, Nothing}
        End With

        Call New MSSqlServer().ExecStoredProcedure(SqlSP, _DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)
        ' Articolo is a structure, so only the variable passed ByRef gets the new timestamp. Any
        ' other copy of the same item still holds the old value and will pass it on its next
        ' update or delete.
        Item.TimeStamp = SqlSP.TimeStampFieldValue

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Database, "Articoli UpdItem", SqlSP.ParamNames, SqlSP.ParamValues, Nothing)

    End Sub
    ''' <summary>
    ''' Deletes by ID and passes the timestamp the item was read with. Nothing is read back, so Item
    ''' is left unchanged.
    ''' </summary>
    Public Sub DelItem(ByRef Item As Articolo)
        Dim SqlSP As New MSSqlServer.SqlDBStoredProc("uspDelArt", Nothing, Nothing)

        With SqlSP
            .ParamNames = New String() {ArticoloFields.IDArt.SPName, "@TimeStampCol"}
            .ParamValues = New Object() {Item.ID, Item.TimeStamp}
        End With

        Call New MSSqlServer().ExecStoredProcedure(SqlSP, _DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Database, "Articoli DelItem", SqlSP.ParamNames, SqlSP.ParamValues, Nothing)

    End Sub
    Public Sub ResetCodStato(ByVal IDArt As Integer)
        ' Runs uspResetCodStatoArticolo for one article ID. The status value it sets is decided by
        ' the procedure, not here.
        Dim SqlSP As New MSSqlServer.SqlDBStoredProc("uspResetCodStatoArticolo", Nothing, Nothing)

        With SqlSP
            .ParamNames = New String() {ArticoloFields.IDArt.SPName}
            .ParamValues = New Object() {IDArt}
        End With

        Call New MSSqlServer().ExecStoredProcedure(SqlSP, _DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Database, "ResetCodStato Articoli", SqlSP.ParamNames, SqlSP.ParamValues, Nothing)

    End Sub
    ''' <summary>
    ''' Returns the IDs found by uspGetIDArtByAllCode as strings. Codice must not be Nothing,
    ''' because Replace and Trim are called on it.
    ''' </summary>
    Public Function GetIDArtByAllCode(ByVal Codice As String) As String()
        Dim SqlSP As New MSSqlServer.SqlDBStoredProc("uspGetIDArtByAllCode", Nothing, Nothing)

        Dim Res() As String

        With SqlSP
            .ParamNames = New String() {"@Codice"}
            ' The user wildcard "*" becomes the SQL wildcard "%" before trimming, so "ABC*" is
            ' sent as "ABC%".
            .ParamValues = New Object() {Codice.Replace("*", "%").Trim}
        End With

        Using Reader As SqlDataReader = CType(New MSSqlServer().ExecStoredProcedure(SqlSP, _DBConn, MSSqlServer.ReturnValueType.DataReader, MSSqlServer.TIMEOUT_SEC), SqlDataReader)
            ' Res starts as a zero-length array. Each row grows it by one element with ReDim
            ' Preserve, which copies the array. No rows gives an empty array, not Nothing.
            ReDim Res(-1)
            While Reader.Read
                ReDim Preserve Res(Res.GetUpperBound(0) + 1)
                Res(Res.GetUpperBound(0)) = Reader(ArticoloFields.IDArt.Name).ToString
            End While
        End Using

        Return Res

    End Function
    ''' <summary>
    ''' Number of pages needed to show the Articolo rows matching Filter. Filter is raw SQL over the
    ''' Articolo table.
    ''' </summary>
    Public Function GetPageCount(ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As Integer
        Dim SqlIns As String = String.Format("SELECT COUNT(*) FROM {0}", "Articolo")
        If Not String.IsNullOrEmpty(Filter) Then SqlIns &= " WHERE " & Filter
        ' The full query text is logged at Debug level before it runs.
        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Database, String.Format("Articoli.GetPageCount: '{0}'", SqlIns), Nothing, Nothing)

        Dim totrec As Integer = CInt(New MSSqlServer().ExecuteScalar(SqlIns, _DBConn))
        Dim tmp As Integer = 0
        If totrec > 0 Then
            ' Ceiling division: 25 rows with 10 per page gives 25 \ 10 = 2, and the remainder 5
            ' adds one more page, for 3 in all. Zero rows gives 0 pages. A MaxPageRows of 0 with
            ' rows present throws a division by zero.
            tmp = totrec \ MaxPageRows
            If totrec Mod MaxPageRows <> 0 Then tmp += 1
        End If

        Return tmp

    End Function
    Public Function GetPageIDs(ByVal PageNumber As Integer, ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing,
                               Optional ByVal CodTipoOrdinamento As Articoli.TipoOrdinamentoElencoPaginato = Articoli.TipoOrdinamentoElencoPaginato.Codice) As String()
        ' The doubled braces survive this first Format as a literal {0}. That slot is filled with
        ' the sort column by the Select Case below.
        Dim SqlOut As String = String.Format("SELECT {0}, ROW_NUMBER() OVER (ORDER BY {{0}}) AS RowNum FROM {1}", ArticoloFields.IDArt.Name, "Articolo")

        ' Only Codice and Descrizione are handled. Any other value leaves the {0} slot unfilled.
        Select Case CodTipoOrdinamento
            Case Articoli.TipoOrdinamentoElencoPaginato.Codice
                SqlOut = String.Format(SqlOut, ArticoloFields.Codice.Name)
            Case Articoli.TipoOrdinamentoElencoPaginato.Descrizione
                SqlOut = String.Format(SqlOut, ArticoloFields.Descrizione.Name)
        End Select

        ' The filter sits inside the inner query, so row numbers are assigned after filtering and
        ' pages count only matching rows.
        If Not String.IsNullOrEmpty(Filter) Then SqlOut &= " WHERE " & Filter

        Dim FirstRowNum As Integer = (MaxPageRows * (PageNumber - 1)) + 1  'row_number() considera la prima riga come riga "1"
        ' Page 3 with 20 rows per page gives FirstRowNum 41 and LastRowNum 60. Page 1 gives rows 1
        ' to 20.
        Dim LastRowNum As Integer = (FirstRowNum + (MaxPageRows - 1))
        ' The numbered query is wrapped in a common table expression so that RowNum can be tested
        ' in WHERE. The outer ORDER BY RowNum keeps the page in the chosen sort order.
        SqlOut = String.Format("WITH tmp AS ({0}) SELECT IDArt FROM tmp WHERE RowNum BETWEEN {1} AND {2} ORDER BY RowNum", SqlOut, FirstRowNum, LastRowNum)

        ' Starts empty and grows one slot per row, as in GetIDArtByAllCode. A page past the end
        ' returns an empty array.
        Dim Res(-1) As String

        Using Reader As SqlDataReader = New MSSqlServer().ExecuteReader(SqlOut, _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)
            While Reader.Read
                ReDim Preserve Res(Res.GetUpperBound(0) + 1)
                Res(Res.GetUpperBound(0)) = Reader(ArticoloFields.IDArt.Name).ToString
            End While
        End Using

        Return Res

    End Function
    Public Sub SetAllArticleStatusForECRInitialLoad(ByVal IDsPV As Collection(Of Integer))
        ' Moves articles that are in the Nuovo state and appear at least once in
        ' Articolo_CodiciCassa to In_TBC. Articles in any other state are left alone. The {2:D}
        ' and {4:D} formats write the enum values as numbers.
        Dim SqlUp As String = String.Format("UPDATE {0} SET {1} = {2:D} ", "Articolo", ArticoloFields.CodStato.Name, Articolo_CodStato.In_TBC) &
                              String.Format("WHERE {0} IN (SELECT DISTINCT {1} FROM {2}) AND {3} = {4:D}", ArticoloFields.IDArt.Name, ACFields.IDArt.Name,
                                            "Articolo_CodiciCassa", ArticoloFields.CodStato.Name, Articolo_CodStato.Nuovo)

        ' One helper instance serves both updates. Each update runs with a 600 second timeout,
        ' because it can touch many rows.
        Dim DB As New MSSqlServer

        'Imposta gli articoli selezionati come "Da Configurare"
        DB.ExecuteNonQuery(SqlUp, _DBConn, 600)

        'Imposta lo stato "Da Confermare" agli impegni non confermati degli articoli associati ad uno dei punti vendita selezionati
        If IDsPV IsNot Nothing AndAlso IDsPV.Count > 0 Then

            ' Only rows with CodStato 2 are changed, and they become 3. The point-of-sale IDs are
            ' joined with commas, so a collection {1, 4} produces IDPV in (1,4). This step is
            ' skipped entirely when IDsPV is Nothing or empty.
            SqlUp = "UPDATE OffertaTestata SET CodStato = 3 " &
                    "WHERE IDOffertaTestata IN (" &
                    "SELECT IDOffertaTestata FROM OffertaTestata WHERE IDOffertaTestata IN (SELECT IDOffertaTestata " &
                    "FROM viewOffertaTestata_PuntiVendita " & String.Format("WHERE IDPV in ({0}))) And CodStato = 2 ", String.Join(Of Integer)(",", IDsPV))
            DB.ExecuteNonQuery(SqlUp, _DBConn, 600)

        End If
        DB = Nothing

    End Sub

    ''' <summary>
    ''' Same move from Nuovo to In_TBC, limited to articles with at least one row in
    ''' Articolo_CodiciBilancia. The correlated subquery compares that table's IDArt with the outer
    ''' Articolo row's ID. Unlike the register version, it runs with a 30 second timeout.
    ''' </summary>
    Public Sub SetAllArticleStatusForScaleInitialLoad()
        Dim SqlUp As String = String.Format("UPDATE {0} SET {1} = {2:D} " &
                                            "WHERE {3} = {4:D} And " &
                                            "(SELECT COUNT(*) FROM Articolo_CodiciBilancia WHERE Articolo_CodiciBilancia.IDArt = {5}.{6}) > 0",
                                            "Articolo", ArticoloFields.CodStato.Name, Articolo_CodStato.In_TBC,
                                            ArticoloFields.CodStato.Name, Articolo_CodStato.Nuovo, "Articolo", ArticoloFields.IDArt.Name)

        'Imposta gli articoli movimentati sulle bilance come "Da Configurare"
        Dim DB As New MSSqlServer
        DB.ExecuteNonQuery(SqlUp, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Asks uspSetArticleStatus to set one article's state. CheckCodStatoZero is sent as 1 or 0,
    ''' and how it is used is decided by the procedure.
    ''' </summary>
    Public Sub SetArtStatus(ByVal IDArt As Integer, ByVal CodStato As Articolo_CodStato, Optional ByVal CheckCodStatoZero As Boolean = False)
        Dim SqlSP As New MSSqlServer.SqlDBStoredProc("uspSetArticleStatus", Nothing, Nothing)

        With SqlSP
            .ParamNames = New String() {ArticoloFields.IDArt.SPName, ArticoloFields.CodStato.SPName, "@CheckCodStatoZero"}
            .ParamValues = New Object() {IDArt, CodStato.ToString("D"), If(CheckCodStatoZero, 1, 0)}
        End With

        Call New MSSqlServer().ExecStoredProcedure(SqlSP, _DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Database, "ResetCodStato SetArtStatus", SqlSP.ParamNames, SqlSP.ParamValues, Nothing)

    End Sub
    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first failure, or OK when none fails. An
    ''' item with an empty Descrizione and IDAliquotaIVA = -1 reports only DescrizioneObbligatoria.
    ''' </summary>
    Public Function CheckItem(ByRef Item As Articolo, ByVal CodRequired As Boolean, ByVal CategoriaRequired As Boolean) As Articoli.CheckItemResult
        If CodRequired AndAlso String.IsNullOrEmpty(Item.Codice) Then Return Articoli.CheckItemResult.CodiceObbligatorio
        ' The uniqueness query runs even when CodRequired is False, so it needs a live connection
        ' and a Codice that is not Nothing. An item still at ID -1 is checked as new.
        If Not CheckUniqueItemCod(Item.Codice, Item.ID) Then Return Articoli.CheckItemResult.CodiceNonUnivoco
        If String.IsNullOrEmpty(Item.Descrizione) Then Return Articoli.CheckItemResult.DescrizioneObbligatoria
        ' The -1 values tested here are the ones SetDefault assigns, so a freshly defaulted item
        ' fails here until the field is chosen.
        If Item.IDUnitaMisuraConf = -1 Then Return Articoli.CheckItemResult.UnitaMisuraConfezioneObbligatoria
        If Item.IDAliquotaIVA = -1 Then Return Articoli.CheckItemResult.AliquotaIVAObbligatoria
        If Item.IDRepartoCassa = -1 Then Return Articoli.CheckItemResult.RepartoCassaObbligatorio
        If CategoriaRequired AndAlso Item.IDCategoria = -1 Then Return Articoli.CheckItemResult.CategoriaObbligatoria
        ' Lot management needs nonzero day counts for both GGConservazioneLotto and
        ' GGConservazioneLottoATM. With lots disabled, zero days are accepted.
        If Item.FLAbilitaGestLotti AndAlso Item.GGConservazioneLotto.Equals(0S) Then Return Articoli.CheckItemResult.GGConservazioneLottoZero
        If Item.FLAbilitaGestLotti AndAlso Item.GGConservazioneLottoATM.Equals(0S) Then Return Articoli.CheckItemResult.GGConservazioneLottoATMZero
        ' A HoReCa article of type Variante must have a variant type other than Nessuno.
        If Item.HoReCaCodTipoArt = Articolo_HoReCaTipoArt.Variante AndAlso Item.HoReCaCodTipoVariante = HoReCaTipoVar.Nessuno Then Return Articoli.CheckItemResult.HoReCaTipoVarianteErrato
        ' With Booleans, And gives the same result as AndAlso. The item is rejected only when both
        ' flags are True.
        If Item.FLArtMovMisuraCorpo And Item.PortaleB2B_FLOrdVincoloGiac Then Return Articoli.CheckItemResult.PortaleB2B_ArtMovMisuraCorpo_VincoloGiacNonAttivabile
        Return Articoli.CheckItemResult.OK
    End Function
    Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
        Dim SQL As String = String.Format("SELECT COUNT(*) FROM {0}", "Articolo")
        ' Same counting query as GetPageCount without the paging arithmetic. Filter is raw SQL
        ' over Articolo.
        If Not String.IsNullOrEmpty(Filter) Then SQL &= String.Format(" WHERE {0}", Filter)
        Return CInt(New MSSqlServer().ExecuteScalar(SQL, _DBConn))

    End Function

    ''' <summary>
    ''' Results returned by CheckItem, one for each check it makes. OK is the first member and
    ''' therefore has the value 0.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        CodiceObbligatorio
        CodiceNonUnivoco
        DescrizioneObbligatoria
        UnitaMisuraConfezioneObbligatoria
        AliquotaIVAObbligatoria
        RepartoCassaObbligatorio
        CategoriaObbligatoria
        GGConservazioneLottoZero
        GGConservazioneLottoATMZero
        HoReCaTipoVarianteErrato
        PortaleB2B_ArtMovMisuraCorpo_VincoloGiacNonAttivabile
    End Enum

    Public Function TPTouch_ItemList(ByVal ValoreFiltro As String, ByVal IDClusterPrezzi As Integer, ByVal CodPrezzoVend As Short) As DataTable

        Dim Descrizione As String = String.Empty
        Dim Codice As String = String.Empty

        ' Exactly one of Descrizione and Codice ends up non-empty, or neither when the filter is
        ' empty.
        If Not String.IsNullOrEmpty(ValoreFiltro) Then
            If ValoreFiltro.StartsWith("?") Then
                ' A leading "?" switches to a description search. The "?" is dropped and the rest
                ' is wrapped in "%", so "?latte" becomes "%latte%".
                Descrizione = String.Concat("%", ValoreFiltro.Remove(0, 1), "%")
            Else
                ' Otherwise the text is treated as a code: "12*" becomes "12%", and text without
                ' "*" is passed unchanged.
                Codice = If(ValoreFiltro.Contains("*"), ValoreFiltro.Replace("*", "%"), ValoreFiltro)
            End If
        End If

        Dim SqlSP As New MSSqlServer.SqlDBStoredProc("uspGetListaArticoliLight", Nothing, Nothing)

        With SqlSP
            .ParamNames = New String() {"@IDClusterPrezzi", "@Descrizione", "@Codice", "@CodPrezzoVend"}
            .ParamValues = New Object() {IDClusterPrezzi, Descrizione, Codice, CodPrezzoVend}
        End With

        ' This overload of GetDataTable takes the stored procedure description instead of SQL
        ' text, with True as its fifth argument and the other arguments left as Nothing.
        Return New MSSqlServer().GetDataTable(SqlSP, _DBConn, Nothing, Nothing, True, Nothing)

    End Function

    ''' <summary>
    ''' Lists articles from viewElencoArticoli, optionally restricted to one supplier or extended
    ''' with one point of sale's HoReCa data. Filter and Sort are raw SQL appended after the joins.
    ''' </summary>
    Public Function SelectionItemList(Optional ByVal IDForn As Integer = -1, Optional ByVal ArtHoReCaIDPV As Integer = -1,
                                      Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        ' Without a field list only viewElencoArticoli.* is selected. Columns from the joined
        ' views appear only if they are named in Fields.
        Dim SQL As String = String.Format("SELECT {0} FROM viewElencoArticoli",
                                          If(Fields Is Nothing OrElse Fields.Length = 0, "viewElencoArticoli.*", String.Join(",", Fields)))

        ' The INNER JOIN drops articles that have no Fornitore_Articoli row for this supplier.
        If IDForn <> -1 Then SQL &= String.Format(" INNER JOIN Fornitore_Articoli ON Fornitore_Articoli.IDArt = viewElencoArticoli.IDArt And Fornitore_Articoli.IDFornitore = {0}", IDForn)
        ' The LEFT JOIN keeps every article and adds the HoReCa view's columns for the given point
        ' of sale, or nulls where it has no row.
        If ArtHoReCaIDPV <> -1 Then SQL &= String.Format(" LEFT JOIN {0} ON {1}.{2} = {3} And {4}.{5} = viewElencoArticoli.{6}",
                                                         "viewArticolo_PuntoVendita_HoReCa", "viewArticolo_PuntoVendita_HoReCa", ArticoloPVHorecaFields.IDPV.Name, ArtHoReCaIDPV,
                                                         "viewArticolo_PuntoVendita_HoReCa", ArticoloPVHorecaFields.IDArt.Name, ArticoloFields.IDArt.Name)
        If Not String.IsNullOrEmpty(Filter) Then SQL &= " WHERE " & Filter
        If Not String.IsNullOrEmpty(Sort) Then SQL &= " ORDER BY " & Sort

        Return New MSSqlServer().GetDataTable(SQL, _DBConn, Nothing, MSSqlServer.TIMEOUT_SEC, Nothing)

    End Function
    ''' <summary>
    ''' Calls uspUnisciArticolo with the source and destination IDs and two Boolean options. Unlike
    ''' the other procedure calls in this class, it writes no log entry.
    ''' </summary>
    Public Sub UnisciArticolo(ByVal IDArtSorgente As Integer, ByVal IDArtDestinazione As Integer, ByVal EreditaPrezziAcquisto As Boolean, ByVal EreditaPrezziVendita As Boolean)
        Dim DB As New MSSqlServer
        Dim SqlSP As New MSSqlServer.SqlDBStoredProc("uspUnisciArticolo", Nothing, Nothing)
        With SqlSP
            .ParamNames = New String() {"@IDArtSorgente", "@IDArtDestinazione", "@EreditaPrezziAcq", "@EreditaPrezziVend"}
            .ParamValues = New Object() {IDArtSorgente, IDArtDestinazione, EreditaPrezziAcquisto, EreditaPrezziVendita}
        End With
        DB.ExecStoredProcedure(SqlSP, _DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)
    End Sub
    ''' <summary>
    ''' Copies an Articolo into an existing DataRow, such as a row of the table returned by
    ''' ItemList, so a grid can show it without a reload. ItemRow must already have every column
    ''' named here.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As Articolo, ByRef ItemRow As DataRow, ByRef UnitaMisura As DataTable)
        ItemRow(ArticoloFields.IDArt.Name) = Item.ID
        ItemRow(ArticoloFields.CodStato.Name) = Item.CodStato.ToString("D")
        ItemRow(ArticoloFields.Codice.Name) = Item.Codice
        ItemRow(ArticoloFields.Descrizione.Name) = Item.Descrizione
        ItemRow(ArticoloFields.DescrBreve.Name) = Item.DescrBreve
        ItemRow(ArticoloFields.CodTipoVendArt.Name) = Item.CodTipoVendArt.ToString("D")
        ItemRow(ArticoloFields.IDGruppoArt.Name) = Item.IDGruppoArt
        ItemRow(ArticoloFields.IDCategoria.Name) = Item.IDCategoria
        ItemRow(ArticoloFields.IDClasse.Name) = Item.IDClasse
        ItemRow(ArticoloFields.IDSottoClasse.Name) = Item.IDSottoClasse
        ItemRow(ArticoloFields.IDAliquotaIVA.Name) = Item.IDAliquotaIVA
        ItemRow(ArticoloFields.IDUnitaMisuraConf.Name) = Item.IDUnitaMisuraConf
        ItemRow(ArticoloFields.IDRepartoCassa.Name) = Item.IDRepartoCassa
        ItemRow(ArticoloFields.IDProduttore.Name) = Item.IDProduttore
        ItemRow(ArticoloFields.CodPosizionamento.Name) = Item.CodPosizionamento.ToString("D")
        ItemRow(ArticoloFields.CodStagionalita.Name) = Item.CodStagionalita.ToString("D")
        ItemRow(ArticoloFields.IDProvenienza.Name) = Item.IDProvenienza
        ItemRow(ArticoloFields.IDComposizione.Name) = Item.IDComposizione
        ItemRow(ArticoloFields.Nota.Name) = Item.Nota
        ItemRow(ArticoloFields.QtaConf.Name) = Item.QtaConf
        ItemRow(ArticoloFields.PathImmagine.Name) = Item.PathImmagine
        ItemRow(ArticoloFields.FLImgToEComm.Name) = Item.FLImgToEComm
        ItemRow(ArticoloFields.DescrEtichettaRiga1.Name) = Item.DescrEtichettaRiga1
        ItemRow(ArticoloFields.DescrEtichettaRiga2.Name) = Item.DescrEtichettaRiga2
        ItemRow(ArticoloFields.IDLayoutEtichettaStandard.Name) = Item.IDLayoutEtichettaStandard
        ItemRow(ArticoloFields.IDLayoutEtichettaOfferta.Name) = Item.IDLayoutEtichettaOfferta
        ItemRow(ArticoloFields.IDLayoutEtichettaProdotto.Name) = Item.IDLayoutEtichettaProdotto
        ItemRow(ArticoloFields.NumEtichetteStandard.Name) = Item.NumEtichetteStandard
        ItemRow(ArticoloFields.NumEtichetteOfferta.Name) = Item.NumEtichetteOfferta
        ItemRow(ArticoloFields.OrdEtichetteFlussoTerm.Name) = Item.OrdEtichetteFlussoTerm
        ItemRow(ArticoloFields.IDLayoutEtichettaStampare.Name) = Item.IDLayoutEtichettaStampare
        ItemRow(ArticoloFields.NumEtichetteStampare.Name) = Item.NumEtichetteStampare
        ItemRow(ArticoloFields.IDLayoutEtichettaProdottoStampare.Name) = Item.IDLayoutEtichettaProdottoStampare
        ItemRow(ArticoloFields.NumEtichetteProdottoStampare.Name) = Item.NumEtichetteProdottoStampare
        ItemRow(ArticoloFields.OpzioniVendita_CodImpostaPrezzo.Name) = Item.OpzioniVendita_CodImpostaPrezzo.ToString("D")
        ItemRow(ArticoloFields.OpzioniVendita_CodImpostaQuantita.Name) = Item.OpzioniVendita_CodImpostaQuantita.ToString("D")
        ItemRow(ArticoloFields.OpzioniVendita_ResoConsentito.Name) = Item.OpzioniVendita_ResoConsentito
        ItemRow(ArticoloFields.OpzioniVendita_ScontiSubtotale.Name) = Item.OpzioniVendita_ScontiSubtotale
        ItemRow(ArticoloFields.OpzioniVendita_Scontabile.Name) = Item.OpzioniVendita_Scontabile
        ItemRow(ArticoloFields.OpzioniVendita_ObbligoCodiceAccessorio.Name) = Item.OpzioniVendita_ObbligoCodiceAccessorio
        ItemRow(ArticoloFields.OpzioniVendita_FinalizzaScontrino.Name) = Item.OpzioniVendita_FinalizzaScontrino
        ItemRow(ArticoloFields.OpzioniVendita_EseguiScript.Name) = Item.OpzioniVendita_EseguiScript
        ItemRow(ArticoloFields.QRCode.Name) = Item.QRCode
        ' The timestamp is copied as the raw Object, so a later save from this row uses the same
        ' value that GetItem read.
        ItemRow("TimeStampCol") = Item.TimeStamp
        ItemRow("FLInOfferta") = Item.InOfferta

        ItemRow(ViewArticoloFields.CodRepartoCassa.Name) = Item.CodRepartoCassa
        ItemRow(ViewArticoloFields.DescrRepartoCassa.Name) = Item.DescrRepartoCassa
        ItemRow(ViewArticoloFields.CodCategoria.Name) = Item.CodCategoria
        ItemRow(ViewArticoloFields.CodClasse.Name) = Item.CodClasse
        ' When UnitaMisura is given, the unit code and symbol are looked up by IDUnitaMisuraConf
        ' with Rows.Find. This needs a primary key on that table and a row for the ID, otherwise
        ' UNDR is Nothing and the next line throws. With UnitaMisura Nothing, both columns keep
        ' their previous values.
        If UnitaMisura IsNot Nothing Then
            Dim UNDR As DataRow = UnitaMisura.Rows.Find(Item.IDUnitaMisuraConf)
            ItemRow(ViewArticoloFields.CodUnitaMisuraConf.Name) = UNDR(UnitaMisuraFields.Codice.Name).ToString
            ItemRow(ViewArticoloFields.UnitaMisuraConf.Name) = UNDR(UnitaMisuraFields.Sigla.Name).ToString
            UNDR = Nothing
        End If
        ItemRow(ViewArticoloFields.AliquotaIVA.Name) = Item.AliquotaIVA
        ItemRow(ViewArticoloFields.DescrStato.Name) = Item.DescrStato

        'Aggiunto qui per eventuali campi che potrebbero essere inseriti successivamente
        ItemRow(ViewArticoloFields.CodUnitaMisuraAcq.Name) = 0
        ' The stock quantities and the HasDiBa flag are overwritten with zero and False rather
        ' than taken from Item.
        ItemRow("QtaGiacenza") = 0D
        ItemRow("QtaMisuraGiacenza") = 0D
        ItemRow("HasDiBa") = False
    End Sub

    ''' <summary>
    ''' Asks the database function for the ID linked to the given point of sale and article and
    ''' converts the scalar result with CInt.
    ''' </summary>
    Public Function GetIDUltimoAbbinamentoCompDistintaBase(ByVal IDPV As Integer, ByVal IDArt As Integer) As Integer
        Dim SqlIns As String = String.Format("SELECT dbo.ufnGetIDUltimoAbbinamentoArticoloCombDistintaBase ({0}, {1})",
                                             IDPV, IDArt)
        Return CInt(New MSSqlServer().ExecuteScalar(SqlIns, _DBConn))
    End Function
    Public Sub ResetFLImgTOEComm(ByVal IDArt As Integer)
        ' Clears the FLImgTOEComm flag for one article directly, without a stored procedure or
        ' timestamp. An Item read earlier keeps its old flag until it is read again.
        Dim SqlUp As String = String.Format("UPDATE Articolo SET FLImgTOEComm = 0 WHERE IDArt = {0}", IDArt)
        Dim dbo As New MSSqlServer
        dbo.ExecuteNonQuery(SqlUp, _DBConn, 30)
        dbo = Nothing
    End Sub

    Public Function GetDataUltimaVenditaCasse(ByVal IDArt As Integer) As Date
        Dim SQL As String = String.Format("SELECT DataUltimaVenditaCasse FROM viewArticolo WHERE IDArt = {0}", IDArt)
        ' Reads from viewArticolo, like GetItem. CDate needs a non-null value.
        Return CDate(New MSSqlServer().ExecuteScalar(SQL, _DBConn))
    End Function

    Public Function GetAliquotaIVA(ByVal IDArt As Integer) As Decimal
        Dim SqlIns As String = String.Format("SELECT TOP 1 AliquotaIVA FROM viewArticolo WHERE IDArt = {0}", IDArt)
        ' Reads the rate from viewArticolo and converts the scalar result with CType to Decimal.
        Return CType(New MSSqlServer().ExecuteScalar(SqlIns, _DBConn), Decimal)
    End Function

    Public Sub SetFLArtGiacPV_Preferito(ByVal IDArt As Integer, ByVal Valore As Boolean)
        ' Writes the Boolean as 1 or 0 into the FLArtGiacPV_Preferito column for one article ID.
        ' No field of Articolo holds this flag.
        Dim SqlUp As String = String.Format("UPDATE {0} SET {1} = {2} WHERE {3} = {4}", "Articolo", ArticoloFields.FLArtGiacPV_Preferito.Name, If(Valore, 1, 0), ArticoloFields.IDArt.Name, IDArt)
        Call New MSSqlServer().ExecuteNonQuery(SqlUp, _DBConn, 30)
    End Sub
#End Region

#Region " Costruttori/distruttori "

    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)

        ' Opens the connection once and keeps it for the object's lifetime. The two Short
        ' arguments are passed to OpenDBConn as they stand.
        _DBConn = New MSSqlServer().OpenDBConn(DBParams, 400S, 120S)

    End Sub

    ''' <summary>
    ''' Closes and releases the connection only when it is in the Open state. In any other state it
    ''' is left untouched. disposedValue is set in both cases, so later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If

        End If
        Me.disposedValue = True
    End Sub


    ''' <summary>
    ''' Public entry point for IDisposable. It disposes managed resources and then tells the garbage
    ''' collector to skip finalization.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region " Strutture ed enumerati "

    ''' <summary>
    ''' A value type, so assigning it or passing it ByVal copies every field. That is why the
    ''' methods that change ID or TimeStamp take it ByRef. The fields from InOfferta down come from
    ''' viewArticolo and are not sent back by AddItem or UpdItem.
    ''' </summary>
    Public Structure Articolo
        Public ID As Integer
        Public CodStato As Articolo_CodStato
        Public Codice As String
        Public Descrizione As String
        Public DescrBreve As String
        Public CodTipoVendArt As Articolo_TipoVend
        Public FLArtMovMisuraCorpo As Boolean
        Public IDGruppoArt As Integer
        Public IDCategoria As Integer
        Public IDClasse As Integer
        Public IDSottoClasse As Integer
        Public IDAliquotaIVA As Integer
        Public IDUnitaMisuraConf As Integer
        Public IDUnitaMisuraAcq As Integer
        Public FLEvidenziaDocAcq As Boolean
        Public PezziImballo As Integer
        Public IDRepartoCassa As Integer
        Public IDRepProd As Integer
        Public IDProduttore As Integer
        Public CodPosizionamento As Posizionamento
        Public CodStagionalita As Stagionalita
        Public IDProvenienza As Integer
        Public IDComposizione As Integer
        Public Nota As String
        Public QtaConf As Decimal
        Public PathImmagine As String
        Public FLImgToEComm As Boolean
        Public DescrEtichettaRiga1 As String
        Public DescrEtichettaRiga2 As String
        Public IDLayoutEtichettaStandard As Integer
        Public IDLayoutEtichettaOfferta As Integer
        Public IDLayoutEtichettaProdotto As Integer
        Public NumEtichetteStandard As Byte
        Public NumEtichetteOfferta As Byte
        Public OrdEtichetteFlussoTerm As Integer
        Public IDLayoutEtichettaStampare As Integer
        Public NumEtichetteStampare As Byte
        Public IDLayoutEtichettaProdottoStampare As Integer
        Public NumEtichetteProdottoStampare As Integer
        Public OpzioniVendita_CodImpostaPrezzo As OpzioniVendita_TipoImpostaPrezzo
        Public OpzioniVendita_CodImpostaQuantita As OpzioniVendita_TipoImpostaQuantita
        Public OpzioniVendita_ResoConsentito As Boolean
        Public OpzioniVendita_ScontiSubtotale As Boolean
        Public OpzioniVendita_Scontabile As Boolean
        Public OpzioniVendita_ObbligoCodiceAccessorio As Boolean
        Public OpzioniVendita_FinalizzaScontrino As Boolean
        Public OpzioniVendita_EseguiScript As Boolean
        Public EComm_FLAttivo As Boolean
        Public EComm_QtaSaleWarning As Decimal
        Public EComm_QtaSaleRemove As Decimal
        Public EComm_Descrizione As String
        Public EComm_DescrEstesa As String
        Public QRCode As String
        Public FLAbilitaGestLotti As Boolean
        Public FLAutoGenLotto As Boolean
        Public CodTipoLotto As ArtStoricoLotti_Tipo
        Public PrefissoLotto As String
        Public GGConservazioneLotto As Short
        Public GGConservazioneLottoATM As Short
        Public IDLayoutEtichettaLotto As Integer
        Public IngredientiRiga1 As String
        Public IngredientiRiga2 As String
        Public IngredientiRiga3 As String
        Public IngredientiRiga4 As String
        Public IngredientiRiga5 As String
        Public IngredientiRiga6 As String
        Public IngredientiRiga7 As String
        Public IngredientiRiga8 As String
        Public IngredientiRiga9 As String
        Public IngredientiRiga10 As String
        Public AllergeniRiga1 As String
        Public AllergeniRiga2 As String
        Public AllergeniRiga3 As String
        Public AllergeniRiga4 As String
        Public AllergeniRiga5 As String
        Public HoReCaCodTipoArt As Articolo_HoReCaTipoArt
        Public HoReCaCodiceVariante As Short
        Public HoReCaCodTipoVariante As HoReCaTipoVar
        Public HoReCaVarianteIncremento As Decimal
        Public HoReCaVarianteDecremento As Decimal
        Public HoReCaHoReCaPreferiti As Boolean
        Public TabacchiCodArt As String
        Public TabacchiCodArtForn As String
        Public TabacchiRadiato As Boolean
        Public TabacchiInfoConf As String
        Public TabacchiRiordino As Decimal
        Public TabacchiPesoUnita As Decimal
        Public TabacchiPezziUnita As Decimal
        Public TabacchiPrezzoKG As Decimal
        Public PortaleB2B_FLAttivo As Boolean
        Public PortaleB2B_FLOrdVincoloGiac As Boolean
        Public AbilitaDateScadenza As Boolean
        Public TimeStamp As Object
        Public InOfferta As Boolean
        Public CodRepartoCassa As String
        Public DescrRepartoCassa As String
        Public CodCategoria As String
        Public DescrCategoria As String
        Public CodClasse As String
        Public DescrClasse As String
        Public CodSottoClasse As String
        Public DescrSottoClasse As String
        Public CodUnitaMisura As String
        Public SiglaUnitaMisura As String
        Public AliquotaIVA As Decimal
        Public DescrStato As String
        Public UltimoCodiceCassa As String
        Public DataUltimaVenditaCasse As Date
        Public HasDiBa As Boolean
        Public FLTabacchi As Boolean

        ''' <summary>
        ''' Gives the starting values that GetItem overwrites and that a new item should begin from.
        ''' ID -1 marks an item that is not yet saved, which is how CheckUniqueItemCod treats it.
        ''' The other -1 IDs are the values that CheckItem rejects as missing.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            CodStato = Articolo_CodStato.Nuovo
            Codice = String.Empty
            Descrizione = String.Empty
            DescrBreve = String.Empty
            CodTipoVendArt = Articolo_TipoVend.Pezzo
            FLArtMovMisuraCorpo = False
            IDGruppoArt = -1
            IDCategoria = -1
            IDClasse = -1
            IDSottoClasse = -1
            IDAliquotaIVA = -1
            IDUnitaMisuraConf = -1
            IDUnitaMisuraAcq = -1
            FLEvidenziaDocAcq = False
            PezziImballo = 1
            IDRepartoCassa = -1
            IDRepProd = -1
            IDProduttore = -1
            CodPosizionamento = Posizionamento.Nessuno
            CodStagionalita = Stagionalita.Nessuno
            IDProvenienza = -1
            IDComposizione = -1
            Nota = String.Empty
            QtaConf = 1D
            PathImmagine = String.Empty
            FLImgToEComm = False
            DescrEtichettaRiga1 = String.Empty
            DescrEtichettaRiga2 = String.Empty
            IDLayoutEtichettaStandard = -1
            IDLayoutEtichettaOfferta = -1
            IDLayoutEtichettaProdotto = -1
            NumEtichetteStandard = 1
            NumEtichetteOfferta = 0
            OrdEtichetteFlussoTerm = 0
            IDLayoutEtichettaStampare = -1
            NumEtichetteStampare = 0
            IDLayoutEtichettaProdottoStampare = -1
            NumEtichetteProdottoStampare = 0
            PortaleB2B_FLAttivo = False
            PortaleB2B_FLOrdVincoloGiac = False
            AbilitaDateScadenza = False
            TimeStamp = Nothing
            InOfferta = False
            CodRepartoCassa = String.Empty
            DescrRepartoCassa = String.Empty
            CodCategoria = String.Empty
            DescrCategoria = String.Empty
            CodClasse = String.Empty
            DescrClasse = String.Empty
            CodSottoClasse = String.Empty
            DescrSottoClasse = String.Empty
            CodUnitaMisura = String.Empty
            SiglaUnitaMisura = String.Empty
            AliquotaIVA = 0D
            DescrStato = String.Empty
            OpzioniVendita_CodImpostaPrezzo = OpzioniVendita_TipoImpostaPrezzo.Consentita
            OpzioniVendita_CodImpostaQuantita = OpzioniVendita_TipoImpostaQuantita.Consentita
            OpzioniVendita_ResoConsentito = True
            OpzioniVendita_ScontiSubtotale = True
            OpzioniVendita_Scontabile = True
            OpzioniVendita_ObbligoCodiceAccessorio = False
            OpzioniVendita_FinalizzaScontrino = False
            OpzioniVendita_EseguiScript = True
            EComm_FLAttivo = False
            EComm_QtaSaleWarning = 0D
            EComm_QtaSaleRemove = 0D
            EComm_Descrizione = String.Empty
            EComm_DescrEstesa = String.Empty
            QRCode = String.Empty
            FLAbilitaGestLotti = False
            FLAutoGenLotto = False
            CodTipoLotto = ArtStoricoLotti_Tipo.Nessuno
            PrefissoLotto = String.Empty
            GGConservazioneLotto = 0
            GGConservazioneLottoATM = 0
            IDLayoutEtichettaLotto = -1
            IngredientiRiga1 = String.Empty
            IngredientiRiga2 = String.Empty
            IngredientiRiga3 = String.Empty
            IngredientiRiga4 = String.Empty
            IngredientiRiga5 = String.Empty
            IngredientiRiga6 = String.Empty
            IngredientiRiga7 = String.Empty
            IngredientiRiga8 = String.Empty
            IngredientiRiga9 = String.Empty
            IngredientiRiga10 = String.Empty
            AllergeniRiga1 = String.Empty
            AllergeniRiga2 = String.Empty
            AllergeniRiga3 = String.Empty
            AllergeniRiga4 = String.Empty
            AllergeniRiga5 = String.Empty
            HoReCaCodTipoArt = Articolo_HoReCaTipoArt.Nessuno
            HoReCaCodiceVariante = 0
            HoReCaCodTipoVariante = HoReCaTipoVar.Nessuno
            HoReCaVarianteIncremento = 0D
            HoReCaVarianteDecremento = 0D
            HoReCaHoReCaPreferiti = False
            UltimoCodiceCassa = String.Empty
            DataUltimaVenditaCasse = #1/1/1900#
            HasDiBa = False
            TabacchiCodArt = String.Empty
            TabacchiCodArtForn = String.Empty
            TabacchiRadiato = False
            TabacchiInfoConf = String.Empty
            TabacchiRiordino = 0D
            TabacchiPesoUnita = 0D
            TabacchiPezziUnita = 0D
            TabacchiPrezzoKG = 0D
            FLTabacchi = False
        End Sub
    End Structure

    ''' <summary>
    ''' Stored as Short, which matches the CShort read in GetItem. CheckItem rejects Nessuno for an
    ''' article of type Variante.
    ''' </summary>
    Public Enum HoReCaTipoVar As Short
        Nessuno = 0
        Standard = 1
        Preparazione = 2
        PiuPercentuale = 3
        MenoPercentuale = 4
    End Enum

    ''' <summary>
    ''' The numeric values are stored in the database as their digit strings via ToString("D").
    ''' Consentita, value 3, is the default set by SetDefault.
    ''' </summary>
    Public Enum OpzioniVendita_TipoImpostaPrezzo
        Obbligata = 1
        Vietata = 2
        Consentita = 3
    End Enum

    Public Enum OpzioniVendita_TipoImpostaQuantita
        Obbligata = 1
        Vietata = 2
        Consentita = 3
    End Enum

    ''' <summary>
    ''' Nessuno is 0 and is the default. GetItem reads this column through CInt before casting it to
    ''' the enum.
    ''' </summary>
    Public Enum Posizionamento
        Nessuno = 0
        Premium = 1
        Leader = 2
        CoLeader = 3
        PrimoPrezzo = 4
        Marchio = 5
        PrivateLabel = 6
        MarcaCommerciale = 7
    End Enum

    ''' <summary>
    ''' Nessuno is 0 and is the default from SetDefault. Values are stored and read as plain
    ''' integers.
    ''' </summary>
    Public Enum Stagionalita
        Nessuno = 0
        AutunnoInverno = 1
        PrimaveraEstate = 2
        Scolastico = 3
        Natalizio = 4
        Epifania = 5
        Carnevale = 6
        Pasquale = 7
        SanValentino = 8
        Halloween = 9
        FestaMamma = 10
        FestaDonna = 11
    End Enum

    ''' <summary>
    ''' Chooses the ROW_NUMBER ordering in GetPageIDs. Codice is the default there.
    ''' </summary>
    Public Enum TipoOrdinamentoElencoPaginato
        Codice = 1
        Descrizione = 2
    End Enum

#End Region

End Class
