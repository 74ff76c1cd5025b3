Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports System.Data.SqlClient

''' <summary>
''' Holds its own connection, opened in the constructor and released by Dispose. Every instance
''' method except ItemListSchema's caller-side use of Item2DataRow goes through it.
''' </summary>
Public Class ArtStoricoPrezziVend
    Implements IDisposable

#Region "    DB Fields"
    ''' <summary>
    ''' These column-name constants are shared by ItemList's key array and by Item2DataRow.
    ''' </summary>
    Public Const TableName As String = "Articolo_StoricoPrezziVend"
    Public Const ViewName As String = "viewArticolo_StoricoPrezziVend"
    Public Const TableField_IDClusterPrezzi As String = "IDClusterPrezzi"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_CodCausale As String = "CodCausale"
    Public Const TableField_PrezzoVendIvato As String = "PrezzoVendIvato"
    Public Const TableField_PrezzoVendIvato2 As String = "PrezzoVendIvato2"
    Public Const TableField_PrezzoVendIvato3 As String = "PrezzoVendIvato3"
    Public Const TableField_PrezzoVendIvato4 As String = "PrezzoVendIvato4"
    Public Const TableField_PrezzoVendIvato5 As String = "PrezzoVendIvato5"
    Public Const TableField_DescrCausale As String = "DescrCausale"
    Public Const TableField_DescrClusterPrezzi As String = "DescrClusterPrezzi"
#End Region

#Region "    Structures"
    ''' <summary>
    ''' One history row, keyed by cluster, article and date, carrying five price values.
    ''' </summary>
    Public Structure ArtStoricoPrezzoVend
        Public IDClusterPrezzi As Integer
        Public IDArt As Integer
        Public Data As Date
        Public CodCausale As Causale
        Public PrezzoVendIvato As Decimal
        Public PrezzoVendIvato2 As Decimal
        Public PrezzoVendIvato3 As Decimal
        Public PrezzoVendIvato4 As Decimal
        Public PrezzoVendIvato5 As Decimal
        Public TimeStamp As Object

        ''' <summary>
        ''' All prices default to zero, and the reason code defaults to ModificaManualeArticolo.
        ''' </summary>
        Public Sub SetDefault()
            IDClusterPrezzi = -1
            IDArt = -1
            Data = #1/1/1900#
            CodCausale = Causale.ModificaManualeArticolo
            PrezzoVendIvato = 0
            PrezzoVendIvato2 = 0
            PrezzoVendIvato3 = 0
            PrezzoVendIvato4 = 0
            PrezzoVendIvato5 = 0
            TimeStamp = Nothing
        End Sub
    End Structure
#End Region

#Region "    Enumerations"
    ''' <summary>
    ''' Sent to the database as numeric codes via ToString("D"), e.g. FlussoDati becomes "3".
    ''' Item2DataRow looks up descriptions by the same number.
    ''' </summary>
    Public Enum Causale
        ModificaManualeArticolo = 1
        DocumentoAcquisto = 2
        FlussoDati = 3
        PrezzoConsCeDi = 4
    End Enum
#End Region

#Region "    Funzioni Private"

#End Region

#Region "    Funzioni Pubbliche"
    ''' <summary>
    ''' Inserts through uspInsArtStoricoPrzVend with a Nothing timestamp, then copies the returned
    ''' timestamp into the ByRef Item.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArtStoricoPrezzoVend)

        Dim SP As Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc
        SP = New DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspInsArtStoricoPrzVend", "@TimeStampCol")

        With SP
            .ParamNames = {"@IDClusterPrezzi", "@IDArt", "@Data", "@CodCausale",
                           "@PrezzoVendIvato", "@PrezzoVendIvato2", "@PrezzoVendIvato3",
                           "@PrezzoVendIvato4", "@PrezzoVendIvato5", "@TimeStampCol"}
            .ParamValues = {Item.IDClusterPrezzi, Item.IDArt, Item.Data, Item.CodCausale.ToString("D"),
                            Item.PrezzoVendIvato, Item.PrezzoVendIvato2, Item.PrezzoVendIvato3,
                            Item.PrezzoVendIvato4, Item.PrezzoVendIvato5, Nothing}
        End With

        Dim DB As New DB.SqlServer.MSSqlServer
        DB.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.NoValue, MSSqlServer.TIMEOUT_SEC)
        Item.TimeStamp = SP.TimeStampFieldValue
        ' Data is logged with its time of day, and prices with two decimals and group separators,
        ' e.g. 1234.5 becomes 1,234.50 under a comma-grouping culture. CodCausale is not included
        ' in the log line.
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Database,
                     String.Format("Salvato storico prezzo articolo ID: {0} {1} {2:dd/MM/yyyy HH:mm:ss} {3:#,##0.00} {4:#,##0.00} {5:#,##0.00} {6:#,##0.00} {7:#,##0.00}",
                                   Item.IDClusterPrezzi, Item.IDArt, Item.Data,
                                   Item.PrezzoVendIvato, Item.PrezzoVendIvato2, Item.PrezzoVendIvato3,
                                   Item.PrezzoVendIvato4, Item.PrezzoVendIvato5))
    End Sub

    Public Sub UpdItem(ByRef Item As ArtStoricoPrezzoVend)
        Dim SP As Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc
        SP = New DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspUpdArtStoricoPrzVend", "@TimeStampCol")
        With SP
            .ParamNames = {"@IDClusterPrezzi", "@IDArt", "@Data", "@CodCausale",
                           "@PrezzoVendIvato", "@PrezzoVendIvato2", "@PrezzoVendIvato3",
                           "@PrezzoVendIvato4", "@PrezzoVendIvato5", "@TimeStampCol"}
            .ParamValues = {Item.IDClusterPrezzi, Item.IDArt, Item.Data, Item.CodCausale.ToString("D"),
                            Item.PrezzoVendIvato, Item.PrezzoVendIvato2, Item.PrezzoVendIvato3,
                            Item.PrezzoVendIvato4, Item.PrezzoVendIvato5, Item.TimeStamp}
        End With
        Dim DB As New DB.SqlServer.MSSqlServer
        DB.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.NoValue, MSSqlServer.TIMEOUT_SEC)
        Item.TimeStamp = SP.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Filter and Sort are appended as raw SQL clauses against the view's columns.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                             Optional ByVal Filter As String = Nothing,
                             Optional ByVal Sort As String = Nothing) As DataTable

        Dim Query As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            Query = String.Format(Query, "*", ViewName)
        Else
            Query = String.Format(Query, String.Join(",", Fields), ViewName)
        End If

        If Not String.IsNullOrEmpty(Filter) Then Query &= " WHERE " & Filter
        If Not String.IsNullOrEmpty(Sort) Then Query &= " ORDER BY " & Sort

        Dim DB As New DB.SqlServer.MSSqlServer
        ' Data is part of the key passed to GetDataTable, so the same cluster and article can
        ' appear once per date.
        Dim MyPrimaryKey() As String = {TableField_IDClusterPrezzi, TableField_IDArt, TableField_Data}
        Return DB.GetDataTable(Query, _DBConn, MyPrimaryKey, MSSqlServer.TIMEOUT_SEC, Nothing)

    End Function

    ''' <summary>
    ''' Asks GetTableSchema for the view's column layout only, which gives a table that Item2DataRow
    ''' can fill.
    ''' </summary>
    Public Function ItemListSchema() As DataTable
        Dim DB As New DB.SqlServer.MSSqlServer
        Return DB.GetTableSchema(ViewName, _DBConn, Nothing)
    End Function

    ''' <summary>
    ''' Shared, so it needs no connection. Either lookup table may be Nothing, in which case the
    ''' matching description column is left untouched.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As ArtStoricoPrezzoVend,
                                   ByRef ItemRow As DataRow,
                                   ByVal Causali As DataTable,
                                   ByVal ClusterPrezzi As DataTable)
        ItemRow(TableField_IDClusterPrezzi) = Item.IDClusterPrezzi
        ItemRow(TableField_IDArt) = Item.IDArt
        ItemRow(TableField_Data) = Item.Data
        ItemRow(TableField_CodCausale) = Item.CodCausale
        ItemRow(TableField_PrezzoVendIvato) = Item.PrezzoVendIvato
        ItemRow(TableField_PrezzoVendIvato2) = Item.PrezzoVendIvato2
        ItemRow(TableField_PrezzoVendIvato3) = Item.PrezzoVendIvato3
        ItemRow(TableField_PrezzoVendIvato4) = Item.PrezzoVendIvato4
        ItemRow(TableField_PrezzoVendIvato5) = Item.PrezzoVendIvato5
        ' "Codice = n" must match at least one row, otherwise the (0) index throws.
        If Causali IsNot Nothing Then
            ItemRow(TableField_DescrCausale) = Causali.Select(String.Format("{0} = {1:D}",
                                                                                      "Codice", Item.CodCausale))(0).Item("Descrizione").ToString.Trim
        End If
        If ClusterPrezzi IsNot Nothing Then
            ' Rows.Find needs ClusterPrezzi to have a primary key on the cluster ID. A missing ID
            ' makes Find return Nothing, and the following .Item call then throws.
            ItemRow(TableField_DescrClusterPrezzi) = ClusterPrezzi.Rows.Find(Item.IDClusterPrezzi).Item("Descrizione").ToString.Trim
        End If

    End Sub

#End Region

#Region "    Costructor & Dispose"
    ''' <summary>
    ''' Opened by the only constructor and released in Dispose.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing
    Public Sub New(ByVal DBParams As Sydadex.DB.SqlServer.MSSqlServer.DBParams)

        Dim _DB As New DB.SqlServer.MSSqlServer
        _DBConn = _DB.OpenDBConn(DBParams, 400, 120)
    End Sub
    'IDisposable
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti a Dispose

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The connection is closed only if it is open. disposedValue then makes any later call do
        ' nothing.
        If Not Me.disposedValue Then
            If disposing Then
                'dispose di risorse gestite chiamate in modo esplicito
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If

            'dispose di risorse gestite chiamate in modo implicito
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
