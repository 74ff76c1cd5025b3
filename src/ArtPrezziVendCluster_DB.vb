' Reads and writes one article's selling prices for one price cluster, stored in
' Articolo_PrezzoVendCluster and read back through viewArticolo_PrezzoVendCluster. The pair IDArt
' plus IDClusterPrezzi identifies a row, and it is passed to the base class as the key. GetItemID
' and GetItem look a row up. AddItems merges incoming grid rows into existing rows and saves each
' one through AddItem. UpdItem rewrites a row while carrying its timestamp.
' GetInfoGestionePrzVendArtDoc builds a DataSet for price editing. Its main table has a child
' table of the alternative prices 2 to 5, joined to it by a DataRelation.
Imports System.Data.SqlClient
Imports Sydadex.Base
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

Partial Public Class ArtPrezziVendCluster : Inherits AnagBase
    ''' <summary>
    ''' Kept as Short so that GetItem can convert the stored column with CShort and AddItem can send
    ''' it back as a number.
    ''' </summary>
    Public Enum PrezzoVendConsigliatoCodApplicazione As Short
        DaValutare = 0
        Applicato = 1
        Scartato = 2
    End Enum

    ''' <summary>
    ''' One row of the cluster price table. There are five price slots. Each slot has a markup
    ''' percent, a margin percent, a net price and a VAT-inclusive price. The purchase price and the
    ''' suggested price are shared by all slots. AddItem and UpdItem never send the percent fields
    ''' or AliquotaIVA, so those only carry what GetItem read from the view.
    ''' </summary>
    Public Structure ArtPrezzoVendCluster
        ''' <summary>
        ''' -1 means the row has not been saved. AddItem replaces it with the identity returned by
        ''' the procedure.
        ''' </summary>
        Public ID As Long
        Public IDClusterPrezzi As Integer
        Public IDArt As Integer
        Public PrezzoAcq As Decimal
        Public PercRicarico As Decimal
        Public PercMargine As Decimal
        Public PrezzoVend As Decimal
        Public PrezzoVendIvato As Decimal
        Public PercRicarico2 As Decimal
        Public PercMargine2 As Decimal
        Public PrezzoVend2 As Decimal
        Public PrezzoVendIvato2 As Decimal
        Public PercRicarico3 As Decimal
        Public PercMargine3 As Decimal
        Public PrezzoVend3 As Decimal
        Public PrezzoVendIvato3 As Decimal
        Public PercRicarico4 As Decimal
        Public PercMargine4 As Decimal
        Public PrezzoVend4 As Decimal
        Public PrezzoVendIvato4 As Decimal
        Public PercRicarico5 As Decimal
        Public PercMargine5 As Decimal
        Public PrezzoVend5 As Decimal
        Public PrezzoVendIvato5 As Decimal
        Public StatoAssortimento As Short
        Public PrezzoVendConsigliato As Decimal
        Public PrezzoVendConsigliatoData As Date
        Public PrezzoVendConsigliatoCodApplicazione As PrezzoVendConsigliatoCodApplicazione
        ''' <summary>
        ''' Holds the raw row-version value read from TimeStampCol. UpdItem sends it back, so it
        ''' must come from the latest read or write of the same row.
        ''' </summary>
        Public TimeStamp As Object
        Public AliquotaIVA As Decimal


        ''' <summary>
        ''' Resets every field, so one instance can be reused for each row, as AddItems does. Keys
        ''' become -1, StatoAssortimento becomes 1 and the suggestion date becomes a fixed date
        ''' rather than Nothing.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDClusterPrezzi = -1
            IDArt = -1
            PrezzoAcq = 0
            PercRicarico = 0
            PercMargine = 0
            PrezzoVend = 0
            PrezzoVendIvato = 0
            PercRicarico2 = 0
            PercMargine2 = 0
            PrezzoVend2 = 0
            PrezzoVendIvato2 = 0
            PercRicarico3 = 0
            PercMargine3 = 0
            PrezzoVend3 = 0
            PrezzoVendIvato3 = 0
            PercRicarico4 = 0
            PercMargine4 = 0
            PrezzoVend4 = 0
            PrezzoVendIvato4 = 0
            PercRicarico5 = 0
            PercMargine5 = 0
            PrezzoVend5 = 0
            PrezzoVendIvato5 = 0
            StatoAssortimento = 1
            PrezzoVendConsigliato = 0
            PrezzoVendConsigliatoData = New Date(1900, 01, 01)
            PrezzoVendConsigliatoCodApplicazione = PrezzoVendConsigliatoCodApplicazione.DaValutare
            TimeStamp = Nothing
            AliquotaIVA = 0
        End Sub
    End Structure

    Public Sub New(DBParams As MSSqlServer.DBParams)
        ' Passes the base table, the view used for reading, and the two columns that together
        ' identify a row.
        MyBase.New(DBParams, "Articolo_PrezzoVendCluster", "viewArticolo_PrezzoVendCluster", New String() {"IDClusterPrezzi", "IDArt"})
    End Sub

#Region "Functions"

    ''' <summary>
    ''' Returns -1 when the query yields Nothing; any other result goes through CInt. AddItems
    ''' treats only a result above 0 as an existing row.
    ''' </summary>
    Public Function GetItemID(IDArt As Integer,
                              IDClusterPrezzi As Integer) As Long
        Dim Cmd As String

        Cmd = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = {5}",
                            "IDArtPrezzoVendCluster",
                            "Articolo_PrezzoVendCluster",
                            "IDArt",
                            IDArt,
                            "IDClusterPrezzi",
                            IDClusterPrezzi)
        Dim CmdResult As Object = New MSSqlServer().ExecuteScalar(Cmd, _DBConn)
        Return If(CmdResult Is Nothing, -1, CInt(CmdResult))
    End Function

    ''' <summary>
    ''' Never returns Nothing. When no row matches, the result carries SetDefault values with the
    ''' pair asked for, so callers must test ID = -1 rather than test for Nothing; AddItem of it
    ''' creates the row.
    ''' </summary>
    Public Function GetItem(IDArt As Integer,
                            IDClusterPrezzi As Integer) As ArtPrezzoVendCluster
        Dim Cmd As String
        Dim dr As SqlDataReader

        Cmd = String.Format("SELECT * FROM {0} WHERE {1} = {2} AND {3} = {4}",
                            "viewArticolo_PrezzoVendCluster",
                            "IDArt",
                            IDArt,
                            "IDClusterPrezzi",
                            IDClusterPrezzi)
        ' Reads only the first matching row. The key pair should match at most one row.
        dr = New MSSqlServer().ExecuteReader(Cmd, _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)

        ' The defaults and the requested keys are set before reading, so a missing row still
        ' returns a usable item for that pair.
        Dim Item As New ArtPrezzoVendCluster
        Item.SetDefault()
        Item.IDClusterPrezzi = IDClusterPrezzi
        Item.IDArt = IDArt

        If dr.Read() Then
            Item.ID = dr("IDArtPrezzoVendCluster")
            Item.IDClusterPrezzi = dr("IDClusterPrezzi")
            Item.IDArt = dr("IDArt")
            Item.PrezzoAcq = dr("PrezzoAcq")
            Item.PercRicarico = dr("PercRicarico")
            Item.PercMargine = dr("PercMargine")
            Item.PrezzoVend = dr("PrezzoVend")
            Item.PrezzoVendIvato = dr("PrezzoVendIvato")
            Item.PercRicarico2 = dr("PercRicarico2")
            Item.PercMargine2 = dr("PercMargine2")
            Item.PrezzoVend2 = dr("PrezzoVend2")
            Item.PrezzoVendIvato2 = dr("PrezzoVendIvato2")
            Item.PercRicarico3 = dr("PercRicarico3")
            Item.PercMargine3 = dr("PercMargine3")
            Item.PrezzoVend3 = dr("PrezzoVend3")
            Item.PrezzoVendIvato3 = dr("PrezzoVendIvato3")
            Item.PercRicarico4 = dr("PercRicarico4")
            Item.PercMargine4 = dr("PercMargine4")
            Item.PrezzoVend4 = dr("PrezzoVend4")
            Item.PrezzoVendIvato4 = dr("PrezzoVendIvato4")
            Item.PercRicarico5 = dr("PercRicarico5")
            Item.PercMargine5 = dr("PercMargine5")
            Item.PrezzoVend5 = dr("PrezzoVend5")
            Item.PrezzoVendIvato5 = dr("PrezzoVendIvato5")
            ' The column name differs from the field name: CodStatoAssortimento fills
            ' StatoAssortimento.
            Item.StatoAssortimento = dr("CodStatoAssortimento")
            Item.PrezzoVendConsigliato = dr("PrezzoVendConsigliato")
            Item.PrezzoVendConsigliatoData = dr("PrezzoVendConsigliatoData")
            Item.PrezzoVendConsigliatoCodApplicazione = CShort(dr("PrezzoVendConsigliatoCodApplicazione"))
            Item.TimeStamp = dr("TimeStampCol")
            Item.AliquotaIVA = dr("AliquotaIVA")
        End If
        ' The reader is closed before returning, whether or not a row was found.
        dr.Close()
        Return Item
    End Function

    ''' <summary>
    ''' Lists the cluster prices touched by one offer, each with its detail ID and the cluster
    ''' description. Only the Articolo and GruppoArticolo kinds build a command. With any other kind
    ''' Cmd stays Nothing and String.Format rejects it.
    ''' </summary>
    Public Function ItemListOfferta(IDOffertaTestata As Long,
                                    CodTipoEntitaAnag As Enumerati.OffertaDettaglio_CodTipoEntitaAnag) As DataTable
        Dim Cmd As String = Nothing

        Select Case CodTipoEntitaAnag
            ' A detail line of this kind points straight at one article (CodTipoEntitaAnag = 2).
            ' The inner joins drop any article that has no price row for the offer's cluster.
            Case Enumerati.OffertaDettaglio_CodTipoEntitaAnag.Articolo
                Cmd = "SELECT OffertaDettaglio.IDOffertaDettaglio, " &
                   "Articolo_PrezzoVendCluster.*, " &
                   "ClusterPrezzi.Descrizione " &
                   "FROM OffertaTestata " &
                   "INNER JOIN OffertaDettaglio " &
                   " ON OffertaDettaglio.IDOffertaTestata = OffertaTestata.IDOffertaTestata " &
                   "AND OffertaDettaglio.CodTipoEntitaAnag = 2 " &
                   "INNER JOIN viewArticolo ON viewArticolo.IDArt = OffertaDettaglio.IDEntitaAnag " &
                   "INNER JOIN ClusterPrezzi ON ClusterPrezzi.IDClusterPrezzi = OffertaTestata.IDClusterPrezzi " &
                   "INNER JOIN Articolo_PrezzoVendCluster " &
                   "ON Articolo_PrezzoVendCluster.IDArt = viewArticolo.IDArt " &
                   "AND Articolo_PrezzoVendCluster.IDClusterPrezzi = ClusterPrezzi.IDClusterPrezzi " &
                   "WHERE OffertaTestata.IDOffertaTestata = {0} "
            ' A detail line of this kind points at an article group (CodTipoEntitaAnag = 3). It is
            ' joined on IDGruppoArt, so one line expands to every article of that group that has a
            ' price row for the offer's cluster.
            Case Enumerati.OffertaDettaglio_CodTipoEntitaAnag.GruppoArticolo
                Cmd = "SELECT OffertaDettaglio.IDOffertaDettaglio, " &
                   "Articolo_PrezzoVendCluster.*, " &
                   "ClusterPrezzi.Descrizione " &
                   "FROM OffertaTestata " &
                   "INNER JOIN OffertaDettaglio " &
                   "ON OffertaDettaglio.IDOffertaTestata = OffertaTestata.IDOffertaTestata " &
                   "AND OffertaDettaglio.CodTipoEntitaAnag = 3 " &
                   "INNER JOIN viewArticolo ON viewArticolo.IDGruppoArt = OffertaDettaglio.IDEntitaAnag " &
                   "INNER JOIN ClusterPrezzi ON ClusterPrezzi.IDClusterPrezzi = OffertaTestata.IDClusterPrezzi " &
                   "INNER JOIN Articolo_PrezzoVendCluster " &
                   "ON Articolo_PrezzoVendCluster.IDArt = viewArticolo.IDArt " &
                   "AND Articolo_PrezzoVendCluster.IDClusterPrezzi = ClusterPrezzi.IDClusterPrezzi " &
                   "WHERE OffertaTestata.IDOffertaTestata = {0}"

        End Select
        ' The only parameter is the numeric offer ID, formatted into the {0} slot of whichever
        ' command was chosen.
        Cmd = String.Format(Cmd, IDOffertaTestata)
        Return New MSSqlServer().GetDataTable(Cmd, _DBConn, New String() {"IDOffertaDettaglio",
                                              "IDArtPrezzoVendCluster"},
                                              MSSqlServer.TIMEOUT_SEC)
    End Function

    ''' <summary>
    ''' Returns the view's rows unfiltered, with the same two ID columns as ItemListOfferta.
    ''' </summary>
    Public Function ItemListVarOfferte() As DataTable
        Return New MSSqlServer().GetDataTable("SELECT * FROM viewArticolo_PrezzoVendCluster_VariazioniOfferte", _DBConn,
                                              New String() {"IDOffertaDettaglio",
                                              "IDArtPrezzoVendCluster"},
                                              MSSqlServer.TIMEOUT_SEC)
    End Function

    ''' <summary>
    ''' Builds the table "Principale" from the stored procedure. When ManageAlternativePrices is
    ''' set, it adds the table "AlternativePrices" with one row per extra price slot 2 to 5, plus a
    ''' relation so that a grid can show them under their article.
    ''' </summary>
    Public Function GetInfoGestionePrzVendArtDoc(IDClusterPrezzi As Integer,
                                                IDArts() As String,
                                                ManageAlternativePrices As Boolean) As DataSet
        Log.WriteLog(Log.LevelType.info, Log.LoggerType.file, "ArtPrezziVendCluster.GetInfoGestionePrzVendArtDoc Inizio")


#Region "Tabella principale"
        Dim Sp As New MSSqlServer.SqlDBStoredProc("uspGetInfoGestionePrzVendArtDoc")
        Sp.ParamNames = {"@IDClusterPrezzi", "@IDArts"}
        ' The article IDs go as one comma-joined string, so {"12","40"} becomes "12,40". An empty
        ' array sends an empty string.
        Sp.ParamValues = {IDClusterPrezzi, String.Join(",", IDArts)}

        Log.WriteLog(Log.LevelType.info, Log.LoggerType.file, "Popolamento dtMain")
        Dim dtMain As DataTable = New MSSqlServer().GetDataTable(Sp, _DBConn)

        ' This is an expression column, so the DataTable recomputes it whenever either price
        ' changes. For example, a new price of 5.50 against a current 5.00 gives 0.50.
        dtMain.Columns.Add("ValDeltaPrezzoVend", GetType(Decimal), "PrezzoVendIvatoNew - PrezzoVendIvato")
        dtMain.TableName = "Principale"
        ' The procedure must return each IDArt, CodTipo and IDArtCodCassa combination at most
        ' once. Setting the key fails on duplicates.
        dtMain.PrimaryKey = {dtMain.Columns("IDArt"),
                             dtMain.Columns("CodTipo"),
                             dtMain.Columns("IDArtCodCassa")}
        Dim ds As New DataSet
        ds.Tables.Add(dtMain)
#End Region

#Region "AlternativePrices"
        If ManageAlternativePrices Then
            Log.WriteLog(Log.LevelType.info, Log.LoggerType.file, "Popolamento dtAlternativePrices")
            Dim dtAlternativePrices As New DataTable
            ' The schema and the key are set up between BeginInit and EndInit, before any data is
            ' loaded.
            dtAlternativePrices.BeginInit()
            dtAlternativePrices.Columns.Add(New DataColumn("CodPrezzo", GetType(Integer)))
            dtAlternativePrices.Columns.Add(New DataColumn("Descrizione", GetType(String)))
            dtAlternativePrices.Columns.Add(New DataColumn("IDArt", GetType(Integer)))
            dtAlternativePrices.Columns.Add(New DataColumn("IDArtCodCassa", GetType(Integer)))
            dtAlternativePrices.Columns.Add(New DataColumn("CodTipo", GetType(Integer)))
            dtAlternativePrices.Columns.Add(New DataColumn("NewPrezzoAcq", GetType(Decimal)))
            dtAlternativePrices.Columns.Add(New DataColumn("AliquotaIVA", GetType(Decimal)))
            dtAlternativePrices.Columns.Add(New DataColumn("PercRicarico", GetType(Decimal)))
            dtAlternativePrices.Columns.Add(New DataColumn("PercMargine", GetType(Decimal)))
            dtAlternativePrices.Columns.Add(New DataColumn("PrezzoVend", GetType(Decimal)))
            dtAlternativePrices.Columns.Add(New DataColumn("PrezzoVendIvato", GetType(Decimal)))
            dtAlternativePrices.Columns.Add(New DataColumn("PrezzoVendIvatoNew", GetType(Decimal)))
            dtAlternativePrices.TableName = "AlternativePrices"
            dtAlternativePrices.PrimaryKey = {dtAlternativePrices.Columns("CodPrezzo"),
                                              dtAlternativePrices.Columns("IDArt"),
                                              dtAlternativePrices.Columns("IDArtCodCassa")}
            dtAlternativePrices.EndInit()
            ' Notifications and constraint checks are paused during the load and run again at
            ' EndLoadData.
            dtAlternativePrices.BeginLoadData()
            ' Only main rows with CodTipo 1 give alternative prices. Each child row gets
            ' IDArtCodCassa -1, CodTipo 1, and zero for the new purchase price and the new price.
            For Each dr As DataRow In dtMain.Select("CodTipo = 1")

                ' LoadDataRow matches on the key CodPrezzo, IDArt, IDArtCodCassa. Because
                ' IDArtCodCassa is always -1 here, a second CodTipo 1 row for the same article
                ' overwrites the first one's children instead of adding more.
                dtAlternativePrices.LoadDataRow({2, "Prezzo Vendita 2", dr("IDArt"), -1, 1, 0D,
                                                 dr("AliquotaIVA"),
                                                 dr("PercRicarico2"),
                                                 dr("PercMargine2"),
                                                 dr("PrezzoVend2"),
                                                 dr("PrezzoVendIvato2"),
                                                 0D}, False)
                dtAlternativePrices.LoadDataRow({3, "Prezzo Vendita 3", dr("IDArt"), -1, 1, 0D,
                                                 dr("AliquotaIVA"),
                                                 dr("PercRicarico3"),
                                                 dr("PercMargine3"),
                                                 dr("PrezzoVend3"),
                                                 dr("PrezzoVendIvato3"),
                                                 0D}, False)
                dtAlternativePrices.LoadDataRow({4, "Prezzo Vendita 4", dr("IDArt"), -1, 1, 0D,
                                                 dr("AliquotaIVA"),
                                                 dr("PercRicarico4"),
                                                 dr("PercMargine4"),
                                                 dr("PrezzoVend4"),
                                                 dr("PrezzoVendIvato4"),
                                                 0D}, False)
                dtAlternativePrices.LoadDataRow({5, "Prezzo Vendita 5", dr("IDArt"), -1, 1, 0D,
                                                 dr("AliquotaIVA"),
                                                 dr("PercRicarico5"),
                                                 dr("PercMargine5"),
                                                 dr("PrezzoVend5"),
                                                 dr("PrezzoVendIvato5"),
                                                 0D}, False)
            Next
            dtAlternativePrices.EndLoadData()
            ' Rows loaded with False are in the Added state. AcceptChanges marks them unchanged,
            ' so only later user edits show up as changes.
            dtAlternativePrices.AcceptChanges()
            ds.Tables.Add(dtAlternativePrices)
            ' A child row joins its parent only where the main row has the same IDArt, CodTipo 1
            ' and IDArtCodCassa -1. Adding a relation this way also creates a foreign key that
            ' requires such a parent to exist.
            ds.Relations.Add("Info-AlternativePrices",
                             {ds.Tables("Principale").Columns("IDArt"),
                              ds.Tables("Principale").Columns("CodTipo"),
                              ds.Tables("Principale").Columns("IDArtCodCassa")},
                             {ds.Tables("AlternativePrices").Columns("IDArt"),
                              ds.Tables("AlternativePrices").Columns("CodTipo"),
                              ds.Tables("AlternativePrices").Columns("IDArtCodCassa")})
        End If
#End Region

        Log.WriteLog(Log.LevelType.info, Log.LoggerType.file, "ArtPrezziVendCluster.GetInfoGestionePrzVendArtDoc Fine")
        Return ds
    End Function

#End Region

#Region "Db Functions/SP"

    ''' <summary>
    ''' Saves every row of Items through AddItem and writes each row's resulting ID back into its
    ''' IDArtPrezzoVendCluster column. When IDArt is -1, each row supplies its own article plus the
    ''' purchase, suggested-price and assortment fields. Otherwise every row is forced onto that one
    ''' article, and those fields come from the existing row, or from defaults when no row exists.
    ''' </summary>
    Public Sub AddItems(ByRef Items As DataTable,
                        Optional ByVal IDArt As Integer = -1)
        ' Rows.Count is tested as a Boolean, so zero rows, or Nothing, skip the loop.
        If Not Items Is Nothing AndAlso Items.Rows.Count Then
            Dim Item As New ArtPrezzoVendCluster
            With Items
                For i As Integer = 0 To .Rows.Count - 1
                    Dim dr As DataRow = .Rows(i)
                    Item.SetDefault()
                    Item.IDArt = If(IDArt = -1,
                                    CInt(dr("IDArt")),
                                    IDArt)
                    Item.IDClusterPrezzi = dr("IDClusterPrezzi")
                    ' An existing row is loaded first. This keeps its ID and every field the row
                    ' does not overwrite, such as PrezzoAcq when IDArt is given.
                    If GetItemID(Item.IDArt,
                                 Item.IDClusterPrezzi) > 0 Then
                        Item = GetItem(Item.IDArt,
                                       Item.IDClusterPrezzi)
                    End If
                    Item.PrezzoVend = dr("PrezzoVend")
                    Item.PrezzoVendIvato = dr("PrezzoVendIvato")
                    Item.PrezzoVend2 = dr("PrezzoVend2")
                    Item.PrezzoVendIvato2 = dr("PrezzoVendIvato2")
                    Item.PrezzoVend3 = dr("PrezzoVend3")
                    Item.PrezzoVendIvato3 = dr("PrezzoVendIvato3")
                    Item.PrezzoVend4 = dr("PrezzoVend4")
                    Item.PrezzoVendIvato4 = dr("PrezzoVendIvato4")
                    Item.PrezzoVend5 = dr("PrezzoVend5")
                    Item.PrezzoVendIvato5 = dr("PrezzoVendIvato5")
                    If IDArt = -1 Then
                        Item.PrezzoAcq = dr("PrezzoAcq")
                        Item.PrezzoVendConsigliato = dr("PrezzoVendConsigliato")
                        Item.PrezzoVendConsigliatoData = dr("PrezzoVendConsigliatoData")
                        Item.PrezzoVendConsigliatoCodApplicazione = CShort(dr("PrezzoVendConsigliatoCodApplicazione"))
                        Item.StatoAssortimento = dr("CodStatoAssortimento")
                    End If
                    ' The row's timestamp replaces any value loaded by GetItem.
                    Item.TimeStamp = dr("TimeStampCol")

                    ' AddItem is called for both new and existing pairs. Passing Item by reference
                    ' sets Item.ID before it is copied into the row.
                    AddItem(Item)
                    dr("IDArtPrezzoVendCluster") = Item.ID
                Next
            End With
        End If
    End Sub

    ''' <summary>
    ''' Runs the insert procedure and updates Item in place with the new ID and timestamp. The
    ''' percent fields and AliquotaIVA are not sent.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArtPrezzoVendCluster)
        Dim Sp As New MSSqlServer.SqlDBStoredProc("uspInsArtPrzVendCluster",
                                                  "@TimeStampCol",
                                                  "@IDArtPrezzoVendCluster")
        Sp.ParamNames = {"@IDClusterPrezzi", "@IDArt", "@PrezzoAcq",
                         "@PrezzoVend", "@PrezzoVendIvato",
                         "@PrezzoVend2", "@PrezzoVendIvato2",
                         "@PrezzoVend3", "@PrezzoVendIvato3",
                         "@PrezzoVend4", "@PrezzoVendIvato4",
                         "@PrezzoVend5", "@PrezzoVendIvato5",
                         "@CodStatoAssortimento",
                         "@PrezzoVendConsigliato",
                         "@PrezzoVendConsigliatoData",
                         "@PrezzoVendConsigliatoCodApplicazione",
                         "@TimeStampCol",
                         "@IDArtPrezzoVendCluster"}
        Sp.ParamValues = {Item.IDClusterPrezzi, Item.IDArt, Item.PrezzoAcq,
                          Item.PrezzoVend, Item.PrezzoVendIvato,
                          Item.PrezzoVend2, Item.PrezzoVendIvato2,
                          Item.PrezzoVend3, Item.PrezzoVendIvato3,
                          Item.PrezzoVend4, Item.PrezzoVendIvato4,
                          Item.PrezzoVend5, Item.PrezzoVendIvato5,
                          Item.StatoAssortimento,
                          Item.PrezzoVendConsigliato,
                          Item.PrezzoVendConsigliatoData,
                          Item.PrezzoVendConsigliatoCodApplicazione,
                          Nothing,
                          -1}

        Call New MSSqlServer().ExecStoredProcedure(Sp, _DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)

        ' The value goes through CInt, so it must fit in Integer even though ID is a Long.
        Item.ID = CInt(Sp.IDFieldValue)
        Item.TimeStamp = Sp.TimeStampFieldValue

        Log.WriteSPLog(Log.LevelType.info, Log.LoggerType.file, "ArtPrezziVendCluster AddItem", Sp.ParamNames, Sp.ParamValues)
    End Sub

    ''' <summary>
    ''' Finds the row by the pair IDClusterPrezzi and IDArt, not by ID, and rewrites the same fields
    ''' that AddItem sends.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As ArtPrezzoVendCluster)
        Dim Sp As New MSSqlServer.SqlDBStoredProc("uspUpdArtPrzVendCluster",
                                                  "@TimeStampCol")
        Sp.ParamNames = {"@IDClusterPrezzi", "@IDArt", "@PrezzoAcq",
                         "@PrezzoVend", "@PrezzoVendIvato",
                         "@PrezzoVend2", "@PrezzoVendIvato2",
                         "@PrezzoVend3", "@PrezzoVendIvato3",
                         "@PrezzoVend4", "@PrezzoVendIvato4",
                         "@PrezzoVend5", "@PrezzoVendIvato5",
                         "@CodStatoAssortimento",
                         "@PrezzoVendConsigliato",
                         "@PrezzoVendConsigliatoData",
                         "@PrezzoVendConsigliatoCodApplicazione",
                         "@OriginalTimeStampCol",
                         "@TimeStampCol"}
        Sp.ParamValues = {Item.IDClusterPrezzi, Item.IDArt, Item.PrezzoAcq,
                          Item.PrezzoVend, Item.PrezzoVendIvato,
                          Item.PrezzoVend2, Item.PrezzoVendIvato2,
                          Item.PrezzoVend3, Item.PrezzoVendIvato3,
                          Item.PrezzoVend4, Item.PrezzoVendIvato4,
                          Item.PrezzoVend5, Item.PrezzoVendIvato5,
                          Item.StatoAssortimento,
                          Item.PrezzoVendConsigliato,
                          Item.PrezzoVendConsigliatoData,
                          Item.PrezzoVendConsigliatoCodApplicazione,
                          Item.TimeStamp,
                          Item.TimeStamp}

        Call New MSSqlServer().ExecStoredProcedure(Sp, _DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)

        Item.TimeStamp = Sp.TimeStampFieldValue

        Log.WriteSPLog(Log.LevelType.info, Log.LoggerType.file, "ArtPrezziVendCluster AddItem", Sp.ParamNames, Sp.ParamValues)
    End Sub

    Public Function GetUltimoPrezzoAcq(IDPV As Integer,
                                       IDArt As Integer,
                                       Data As Date) As Decimal
        ' Uses a yyyyMMdd literal with no separators, which SQL Server reads the same way under
        ' any language setting. IDPV and IDArt are formatted as plain numbers.
        Dim CmdText As String = String.Format("SELECT dbo.ufnGetUltimoPrezzoAcq({0}, {1}, '{2:yyyyMMdd}')",
                                              IDPV,
                                              IDArt,
                                              Data)
        Dim Res As Object = New MSSqlServer().ExecuteScalar(CmdText, _DBConn)
        ' No result and a NULL result both become 0. Any other value is converted implicitly to
        ' Decimal.
        If Res Is Nothing OrElse IsDBNull(Res) Then
            Return 0
        Else
            Return Res
        End If
    End Function

    ''' <summary>
    ''' Returns 0 for a missing row or a NULL column. This differs from the default of 1 that
    ''' SetDefault gives a new item.
    ''' </summary>
    Public Function GetCodStotoAssortimento(IDArt As Integer,
                                            IDClusterPrezzi As Integer) As Short
        Dim Cmd As String
        Cmd = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = {5}",
                            "CodStatoAssortimento",
                            "Articolo_PrezzoVendCluster",
                            "IDArt",
                            IDArt,
                            "IDClusterPrezzi",
                            IDClusterPrezzi)
        Dim CmdResult As Object = New MSSqlServer().ExecuteScalar(Cmd, _DBConn)
        If CmdResult Is Nothing OrElse IsDBNull(CmdResult) Then
            Return 0
        Else
            Return CmdResult
        End If
    End Function

#End Region

End Class
