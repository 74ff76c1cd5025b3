' Reads, validates and writes supplier-article price rows, each being either a list price or a
' time-limited sell-in price for one price cluster. The lookups build SQL text directly. Reads go
' through the view so that each row also carries article, supplier and cluster descriptions.
' Inserts, updates and deletes go through stored procedures. Those procedures hand back the row's
' new ID and timestamp, which are written into the item passed by reference. That timestamp is
' sent again on the next update or delete, so items should come from GetItem, GetItems or a
' previous AddItem or UpdItem.
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared


Public Class ArtFornPrezziListino
    Inherits AnagBaseItemWithInt64ID

    ''' <summary>
    ''' Validation outcome codes. OK means every check in CheckItem passed, and any other value
    ''' names the first rule that failed.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        ClusterPVObbligatorio
        PrezzoObbligatorio
        DataInizioValiditaErrata
        DataFineValiditaObbligatoria
        PeriodoValiditaSellInErrato
        PrezzoGiaPresente
        ListinoGiaPresente
        SellInGiaPresente
    End Enum

    ''' <summary>
    ''' Looks up the exact row matching article, cluster, type and both validity dates. It returns
    ''' -1 when the scalar result is Nothing, meaning no row matched.
    ''' </summary>
    Public Function GetItemID(IDArtForn As Long, IDClusterPrezzi As Integer, CodTipo As ArtFornPrezzoListino_Tipo,
                              DataInizioValidita As Date, DataFineValidita As Date) As Long
        ' The {5:D} format writes the enum as its numeric value, and dates are embedded as
        ' yyyyMMdd string literals, so the match is on whole days.
        Dim strSQL As String = String.Format("SELECT {0} FROM {1} ", "IDArtFornPrezzoListino", "Fornitore_Articoli_PrezziListino") &
                               String.Format("WHERE {0} = {1} AND {2} = {3} AND {4} = {5:D} ",
                                             "IDArtForn", IDArtForn,
                                             "IDClusterPrezzi", IDClusterPrezzi,
                                             "CodTipo", CodTipo) &
                               String.Format("AND {0} = '{1:yyyyMMdd}' AND {2} = '{3:yyyyMMdd}'",
                                             "DataInizioValidita", DataInizioValidita,
                                             "DataFineValidita", DataFineValidita)
        Dim objRes As Object = _MSSqlServer.ExecuteScalar(strSQL, _DBConn)
        Return If(objRes Is Nothing, -1, CType(objRes, Long))
    End Function


    ''' <summary>
    ''' Restituisce [ID] dell'ultimo periodo di validità che comprende DataValidita
    ''' </summary>
    Public Function GetValidItemID(IDArtForn As Long, IDClusterPrezzi As Integer, DataInizioValidita As Date) As Long
        ' A list-price row qualifies once its start date is on or before the given date, and its
        ' end date is ignored. A sell-in row qualifies only when the date falls between its start
        ' and end, inclusive. The latest start wins. For example, a list price starting on the 1st
        ' and a sell-in running from the 10th to the 20th, queried for the 15th, give the sell-in.
        Dim strSQL As String = String.Format("SELECT TOP 1 {0} FROM {1} ", "IDArtFornPrezzoListino", "Fornitore_Articoli_PrezziListino") &
                               String.Format("WHERE {0} = {1} AND {2} = {3} AND ", "IDArtForn", IDArtForn, "IDClusterPrezzi", IDClusterPrezzi) &
                               String.Format("(({0} = {1:D} AND {2} <= '{3:yyyyMMdd}') OR ", "CodTipo", ArtFornPrezzoListino_Tipo.Listino, "DataInizioValidita", DataInizioValidita) &
                               String.Format("({0} = {1:D} AND '{2:yyyyMMdd}' BETWEEN {3} AND {4})) ", "CodTipo", ArtFornPrezzoListino_Tipo.SellIn, DataInizioValidita, "DataInizioValidita", "DataFineValidita") &
                               String.Format("ORDER BY {0} DESC", "DataInizioValidita")

        ' As in GetItemID, -1 signals that no matching row was found.
        Dim objRes As Object = _MSSqlServer.ExecuteScalar(strSQL, _DBConn)
        Return If(objRes Is Nothing, -1, CType(objRes, Long))
    End Function


    ''' <summary>
    ''' One price row: the table columns followed by read-only descriptive columns that only the
    ''' view supplies. AddItem and UpdItem send only the table fields.
    ''' </summary>
    Public Structure ArtFornPrezzoListino

#Region " Campi della tabella Fornitore_Articoli_PrezziListino "

        Public ID As Long
        Public IDArtForn As Long
        Public IDClusterPrezzi As Integer
        Public Tipo As ArtFornPrezzoListino_Tipo
        Public Prezzo As Decimal
        Public DataInizioValidita As Date
        ''' <summary>
        ''' SetDefault puts a fixed early date here as the "no end date" marker. CheckItem rejects
        ''' that marker for sell-in rows.
        ''' </summary>
        Public DataFineValidita As Date
        Public CostoAggVal As Decimal
        Public CostoAggPerc As Decimal
        Public ScontoVal As Decimal
        Public ScontoPerc As String
        Public Nota As String
        ''' <summary>
        ''' Row version read from TimeStampCol. It is passed back to the update and delete
        ''' procedures, and it stays Nothing after SetDefault.
        ''' </summary>
        Public TimeStamp As Object

#End Region

#Region " Campi provenienti dalla view "

        Public CodClusterPrezzi As String
        Public DescrClusterPrezzi As String
        Public IDArt As Integer
        Public CodArt As String
        Public DescrArt As String
        Public IDFornitore As Integer
        Public CodForn As String
        Public DescrForn As String
        Public DescrTipo As String
        Public CodArtForn As String
        ''' <summary>
        ''' Net price calculated by the view. It is never written back to the database.
        ''' </summary>
        Public PrezzoNetto As Decimal

#End Region

        ''' <summary>
        ''' Resets every field to the "new, unsaved" state. IDs of -1 mark missing references, which
        ''' CheckItem tests for the cluster. The start date becomes today and the type becomes a
        ''' list price.
        ''' </summary>
        Public Sub SetDefault()

            ID = -1
            IDArtForn = -1
            IDClusterPrezzi = -1
            Tipo = ArtFornPrezzoListino_Tipo.Listino
            Prezzo = 0D
            DataInizioValidita = Now.Date
            DataFineValidita = New Date(1900, 1, 1)
            CostoAggVal = 0D
            CostoAggPerc = 0D
            ScontoVal = 0D
            ScontoPerc = String.Empty
            Nota = String.Empty

            CodClusterPrezzi = String.Empty
            DescrClusterPrezzi = String.Empty
            IDArt = -1
            CodArt = String.Empty
            DescrArt = String.Empty
            IDFornitore = -1
            CodForn = String.Empty
            DescrForn = String.Empty
            DescrTipo = String.Empty
            CodArtForn = String.Empty
            PrezzoNetto = 0D

        End Sub

    End Structure

    ''' <summary>
    ''' Returns the defaults from SetDefault, with ID -1, when no row has the given ID. Callers can
    ''' test ID to detect a missing row.
    ''' </summary>
    Public Function GetItem(IDArtFornPrezzoListino As Long) As ArtFornPrezzoListino

        Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                                             "viewFornitore_Articoli_PrezziListino",
                                             "IDArtFornPrezzoListino", IDArtFornPrezzoListino)
        Dim DRItm As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)
        Dim objRes As New ArtFornPrezzoListino : objRes.SetDefault()

        If DRItm.Read() Then

            ' The columns are assigned without ToString, so they are converted implicitly. The
            ' text columns use ToString so that a database null becomes an empty string instead of
            ' failing.
            objRes.ID = DRItm("IDArtFornPrezzoListino") : objRes.IDArtForn = DRItm("IDArtForn")
            objRes.IDClusterPrezzi = DRItm("IDClusterPrezzi") : objRes.Tipo = DRItm("CodTipo")
            objRes.Prezzo = DRItm("Prezzo") : objRes.DataInizioValidita = DRItm("DataInizioValidita")
            objRes.DataFineValidita = DRItm("DataFineValidita") : objRes.CostoAggVal = DRItm("CostoAggVal")
            objRes.CostoAggPerc = DRItm("CostoAggPerc") : objRes.ScontoVal = DRItm("ScontoVal")
            objRes.ScontoPerc = DRItm("ScontoPerc").ToString() : objRes.Nota = DRItm("Nota").ToString()
            '
            objRes.CodClusterPrezzi = DRItm("CodClusterPrezzi").ToString()
            objRes.DescrClusterPrezzi = DRItm("DescrClusterPrezzi").ToString()
            objRes.IDArt = DRItm("IDArt") : objRes.CodArt = DRItm("CodArt").ToString() : objRes.DescrArt = DRItm("DescrArt").ToString()
            objRes.IDFornitore = DRItm("IDFornitore") : objRes.CodForn = DRItm("CodForn").ToString() : objRes.DescrForn = DRItm("DescrForn").ToString()
            objRes.DescrTipo = DRItm("DescrTipo").ToString()
            objRes.CodArtForn = DRItm("CodArtForn").ToString()
            objRes.TimeStamp = DRItm("TimeStampCol")
            objRes.PrezzoNetto = DRItm("PrezzoNetto")

        End If

        ' The reader is closed here only after the single Read. An exception while mapping the
        ' fields would skip this line.
        DRItm.Close()

        Return objRes

    End Function

    ''' <summary>
    ''' Filter and Sort are appended verbatim as the WHERE and ORDER BY clauses. TopN of 0 or less
    ''' means no TOP limit.
    ''' </summary>
    Public Function GetItems(Optional Filter As String = Nothing, Optional Sort As String = Nothing,
                             Optional TopN As Integer = 0) As ObjectModel.Collection(Of ArtFornPrezzoListino)

        Dim strSQL As String = String.Format("SELECT {0}* FROM {1}",
                                             If(TopN > 0, String.Format("TOP {0} ", TopN), String.Empty),
                                             "viewFornitore_Articoli_PrezziListino")

        If Not String.IsNullOrEmpty(Filter) Then strSQL += String.Format(" WHERE {0}", Filter)
        If Not String.IsNullOrEmpty(Sort) Then strSQL += String.Format(" ORDER BY {0}", Sort)

        ' A single structure variable is reused for every row. Because it is a value type, each
        ' Add stores a separate copy, so earlier entries are not overwritten.
        Dim colRes As New ObjectModel.Collection(Of ArtFornPrezzoListino) : Dim objRes As New ArtFornPrezzoListino
        Dim DRItm As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)

        Do While DRItm.Read()

            objRes.ID = DRItm("IDArtFornPrezzoListino") : objRes.IDArtForn = DRItm("IDArtForn")
            objRes.IDClusterPrezzi = DRItm("IDClusterPrezzi") : objRes.Tipo = DRItm("CodTipo")
            objRes.Prezzo = DRItm("Prezzo") : objRes.DataInizioValidita = DRItm("DataInizioValidita")
            objRes.DataFineValidita = DRItm("DataFineValidita") : objRes.CostoAggVal = DRItm("CostoAggVal")
            objRes.CostoAggPerc = DRItm("CostoAggPerc") : objRes.ScontoVal = DRItm("ScontoVal")
            objRes.ScontoPerc = DRItm("ScontoPerc").ToString() : objRes.Nota = DRItm("Nota").ToString()
            '
            objRes.CodClusterPrezzi = DRItm("CodClusterPrezzi").ToString()
            objRes.DescrClusterPrezzi = DRItm("DescrClusterPrezzi").ToString()
            objRes.IDArt = DRItm("IDArt") : objRes.CodArt = DRItm("CodArt").ToString() : objRes.DescrArt = DRItm("DescrArt").ToString()
            objRes.IDFornitore = DRItm("IDFornitore") : objRes.CodForn = DRItm("CodForn").ToString() : objRes.DescrForn = DRItm("DescrForn").ToString()
            objRes.DescrTipo = DRItm("DescrTipo").ToString()
            objRes.CodArtForn = DRItm("CodArtForn").ToString()
            objRes.TimeStamp = DRItm("TimeStampCol")
            objRes.PrezzoNetto = DRItm("PrezzoNetto")

            colRes.Add(objRes)

        Loop

        DRItm.Close()

        Return colRes

    End Function

    ''' <summary>
    ''' Inserts through the stored procedure. The two names passed to the constructor mark which
    ''' parameters return the new timestamp and the new ID.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArtFornPrezzoListino)

        Dim DBSP As New MSSqlServer.SqlDBStoredProc("uspInsArtFornPrezzoListino", "@TimeStampCol", "@IDArtFornPrezzoListino")

        DBSP.ParamNames = {"@IDArtForn", "@IDClusterPrezzi", "@CodTipo", "@Prezzo", "@DataInizioValidita",
                           "@DataFineValidita", "@CostoAggVal", "@CostoAggPerc", "@ScontoVal", "@ScontoPerc",
                           "@Nota", "@TimeStampCol", "@IDArtFornPrezzoListino"}
        ' The type goes as its numeric string. The timestamp and ID slots start as Nothing and -1
        ' and are filled by the procedure's outputs.
        DBSP.ParamValues = {Item.IDArtForn, Item.IDClusterPrezzi, Item.Tipo.ToString("D"), Item.Prezzo, Item.DataInizioValidita,
                            Item.DataFineValidita, Item.CostoAggVal, Item.CostoAggPerc, Item.ScontoVal, Item.ScontoPerc,
                            Item.Nota, Nothing, -1L}

        _MSSqlServer.ExecStoredProcedure(DBSP, _DBConn, , MSSqlServer.TIMEOUT_SEC)

        ' Copies the generated ID and timestamp into the caller's item, so the same item can be
        ' updated or deleted straight away.
        Item.ID = CInt(DBSP.IDFieldValue) : Item.TimeStamp = DBSP.TimeStampFieldValue

        ' Logging happens only after the procedure returns, so a failed insert is not logged here.
        Log.WriteSPLog(Log.LevelType.Information, , "ArtFornPrezziListino AddItem", DBSP.ParamNames, DBSP.ParamValues)

    End Sub

    Public Sub UpdItem(ByRef Item As ArtFornPrezzoListino)

        Dim DBSP As New MSSqlServer.SqlDBStoredProc("uspUpdArtFornPrezzoListino", "@TimeStampCol", Nothing)

        DBSP.ParamNames = {"@IDArtFornPrezzoListino", "@IDArtForn", "@IDClusterPrezzi", "@CodTipo", "@Prezzo",
                           "@DataInizioValidita", "@DataFineValidita", "@CostoAggVal", "@CostoAggPerc", "@ScontoVal",
                           "@ScontoPerc", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        DBSP.ParamValues = {Item.ID, Item.IDArtForn, Item.IDClusterPrezzi, Item.Tipo.ToString("D"), Item.Prezzo,
                            Item.DataInizioValidita, Item.DataFineValidita, Item.CostoAggVal, Item.CostoAggPerc, Item.ScontoVal,
                            Item.ScontoPerc, Item.Nota, Item.TimeStamp, Nothing}

        _MSSqlServer.ExecStoredProcedure(DBSP, _DBConn, , MSSqlServer.TIMEOUT_SEC)

        Item.TimeStamp = DBSP.TimeStampFieldValue

        Log.WriteSPLog(Log.LevelType.Information, , "ArtFornPrezziListino UpdItem", DBSP.ParamNames, DBSP.ParamValues)

    End Sub

    ''' <summary>
    ''' Deletes by ID together with the item's timestamp. Nothing is read back, and the passed item
    ''' keeps its field values.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ArtFornPrezzoListino)

        Dim DBSP As New MSSqlServer.SqlDBStoredProc("uspDelArtFornPrezzoListino", Nothing, Nothing)

        DBSP.ParamNames = {"@IDArtFornPrezzoListino", "@TimeStampCol"}
        DBSP.ParamValues = {Item.ID, Item.TimeStamp}

        _MSSqlServer.ExecStoredProcedure(DBSP, _DBConn, , MSSqlServer.TIMEOUT_SEC)

        Log.WriteSPLog(Log.LevelType.Information, , "ArtFornPrezziListino DelItem", DBSP.ParamNames, DBSP.ParamValues)

    End Sub

    ''' <summary>
    ''' The checks run in order and return at the first failure, so only one problem is reported per
    ''' call. Duplicate rows are not looked for here.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ArtFornPrezzoListino) As CheckItemResult

        If Item.IDClusterPrezzi = -1 Then Return CheckItemResult.ClusterPVObbligatorio
        ' A zero price counts as missing. Negative prices pass this check.
        If Item.Prezzo = 0D Then Return CheckItemResult.PrezzoObbligatorio

        ' Verifica per un listino sulla data di inizio validità
        If (Item.Tipo = ArtFornPrezzoListino_Tipo.Listino) And (Item.DataInizioValidita < Now.Date.AddYears(-2)) Then Return CheckItemResult.DataInizioValiditaErrata

        ' Verifica per un sell-in sulla data di scadenza obbligatoria
        If (Item.Tipo = ArtFornPrezzoListino_Tipo.SellIn) And (Item.DataFineValidita = New Date(1900, 1, 1)) Then Return CheckItemResult.DataFineValiditaObbligatoria

        ' Verifica per un sell-in sulla corrispondenza tra data di inizio e data di fine validita
        If (Item.Tipo = ArtFornPrezzoListino_Tipo.SellIn) And (Item.DataInizioValidita > Item.DataFineValidita) Then Return CheckItemResult.PeriodoValiditaSellInErrato

        Return CheckItemResult.OK

    End Function

    ''' <summary>
    ''' Returns the procedure's result set as a DataTable named after the price table, for the given
    ''' purchase document header.
    ''' </summary>
    Public Function GetValidSalesPriceList(IDDocAcqTestata As Long) As DataTable

        Dim DBSP As New MSSqlServer.SqlDBStoredProc("uspGetPrezziListinoOrdineMF", Nothing, Nothing)

        DBSP.ParamNames = {"@IDDocAcqTestata"}
        DBSP.ParamValues = {IDDocAcqTestata}

        Return _MSSqlServer.GetDataTable(DBSP, _DBConn, "Fornitore_Articoli_PrezziListino")

    End Function

    ''' <summary>
    ''' Passes to the base class the table name, the view name, the ID column and the key column
    ''' list.
    ''' </summary>
    Public Sub New(DBParams As MSSqlServer.DBParams)

        MyBase.New(DBParams, "Fornitore_Articoli_PrezziListino", "viewFornitore_Articoli_PrezziListino",
                   "IDArtFornPrezzoListino", {"IDArtFornPrezzoListino"})

    End Sub

End Class
