Imports Sydadex.Shared
Imports Sydadex.Base
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports System.Data.SqlClient

''' <summary>
''' Records article purchase prices over time. Inserts and updates go through stored procedures, and
''' reads come from a view. The class also supplies column captions and a Shared helper that copies
''' a price into a DataRow with looked-up descriptions. Each instance holds one connection from New
''' until Dispose.
''' </summary>
Public Class ArticoloStoricoPrezziAcq
    Implements IDisposable

    Public Const TableName As String = "Articolo_StoricoPrezziAcq"
    Public Const ViewName As String = "viewArticolo_StoricoPrezziAcq"

    ''' <summary>
    ''' IDClusterPrezzi, IDArt and Data together identify an entry. ItemList passes these three as
    ''' its key, and the structure has no single ID.
    ''' </summary>
    Public Const TableField_IDClusterPrezzi As String = "IDClusterPrezzi"

    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_IDFornitore As String = "IDFornitore"
    Public Const TableField_CodArtForn As String = "CodArtForn"
    Public Const TableField_CodCausale As String = "CodCausale"
    Public Const TableField_PrezzoAcq As String = "PrezzoAcq"
    Public Const TableField_CostoAggVal As String = "CostoAggVal"
    Public Const TableField_CostoAggPerc As String = "CostoAggPerc"
    Public Const TableField_ScontoVal As String = "ScontoVal"
    Public Const TableField_ScontoPerc As String = "ScontoPerc"
    Public Const TableField_ScontoMerce As String = "ScontoMerce"
    Public Const TableField_Ventilazioni As String = "Ventilazioni"
    Public Const TableField_PrezzoAcqNetto As String = "PrezzoAcqNetto"

    ''' <summary>
    ''' Description columns that exist only in the view. Item2DataRow fills DescrCausale and
    ''' DescrClusterPrezzi itself from lookup tables.
    ''' </summary>
    Public Const TableField_DescrCausale As String = "DescrCausale"
    Public Const TableField_DescrClusterPrezzi As String = "DescrClusterPrezzi"
    Public Const TableField_DescrForn As String = "DescrForn"

    ''' <summary>
    ''' Headings for a grid. Those containing vbCrLf show on two lines, so CaptionField_CostoAggVal
    ''' displays as "Costo Agg." above "Val.".
    ''' </summary>
    Public Const CaptionField_DescrCausale As String = "Causale"
    Public Const CaptionField_DescrClusterPrezzi As String = "Cluster"
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_PrezzoAcq As String = "Prezzo Acq."
    Public Const CaptionField_CostoAggVal As String = "Costo Agg." & vbCrLf & "Val."
    Public Const CaptionField_CostoAggPerc As String = "Costo Agg." & vbCrLf & "Perc."
    Public Const CaptionField_ScontoVal As String = "Sconto Val."
    Public Const CaptionField_ScontoPerc As String = "Sconto" & vbCrLf & "Perc."
    Public Const CaptionField_ScontoMerce As String = "Sconto" & vbCrLf & "Merce"
    Public Const CaptionField_Ventilazioni As String = "Ventilazioni"
    Public Const CaptionField_PrezzoAcqNetto As String = "Prezzo Acq." & vbCrLf & "Netto"
    Public Const CaptionField_DescrForn As String = "Fornitore"
    Public Const CaptionField_CodArtForn As String = "Cod. Art. Forn."

    ''' <summary>
    ''' Connection shared by every instance method. It is opened in New and cleared by Dispose when
    ''' it was open.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    ''' <summary>
    ''' Reason for a price entry. It is stored and looked up as its number, so DocumentoAcquisto
    ''' travels as "2".
    ''' </summary>
    Public Enum Causale
        ModificaManualeArticolo = 1
        DocumentoAcquisto = 2
    End Enum

    ''' <summary>
    ''' One history entry. It is a value type, so AddItem and UpdItem take it ByRef to return the
    ''' row version. ScontoPerc and ScontoMerce are strings, unlike the other amounts, and are sent
    ''' to the procedures as text.
    ''' </summary>
    Public Structure ArticoloStoricoPrezzoAcq
        Public IDClusterPrezzi As Integer
        Public IDArt As Integer
        Public Data As Date
        Public IDFornitore As Integer
        Public CodArtForn As String
        Public CodCausale As Causale
        Public PrezzoAcq As Decimal
        Public CostoAggVal As Decimal
        Public CostoAggPerc As Decimal
        Public ScontoVal As Decimal
        Public ScontoPerc As String
        Public ScontoMerce As String
        Public Ventilazioni As Decimal
        Public PrezzoAcqNetto As Decimal

        Public TimeStamp As Object

        ''' <summary>
        ''' Empty entry: -1 for every id, 1 January 1900 for the date, empty strings for the codes,
        ''' zero amounts and ModificaManualeArticolo as the reason.
        ''' </summary>
        Public Sub SetDefault()
            IDClusterPrezzi = -1
            IDArt = -1
            Data = New Date(1900, 1, 1)
            IDFornitore = -1
            CodArtForn = String.Empty
            CodCausale = Causale.ModificaManualeArticolo
            PrezzoAcq = 0
            CostoAggVal = 0
            CostoAggPerc = 0
            ScontoVal = 0
            ScontoPerc = String.Empty
            ScontoMerce = String.Empty
            Ventilazioni = 0
            PrezzoAcqNetto = 0

            TimeStamp = Nothing
        End Sub
    End Structure

    Public Sub AddItem(ByRef Item As ArticoloStoricoPrezzoAcq)
        ' Aggiunge un prezzo allo storico
        Dim sqlStoredProc As SqlDBStoredProc = New SqlDBStoredProc("uspInsArtStoricoPrzAcq", _
                                                            "@TimeStampCol", Nothing)

        ' 'IDClusterPrezzi', 'IDArt', 'Data', 'IDFornitore,'CodArtForn',
        '  'CodCausale', 'PrezzoAcq', 'CostoAggVal', 'CostoAggPerc', 
        '  'ScontoVal', 'ScontoPerc', 'ScontoMerce', 'Ventilazioni', 'PrezzoAcqNetto'
        ' Valorizza i parametri
        sqlStoredProc.ParamNames = {"@" & TableField_IDClusterPrezzi, _
                                    "@" & TableField_IDArt, _
                                    "@" & TableField_Data, _
                                    "@" & TableField_IDFornitore, _
                                    "@" & TableField_CodArtForn, _
                                    "@" & TableField_CodCausale, _
                                    "@" & TableField_PrezzoAcq, _
                                    "@" & TableField_CostoAggVal, _
                                    "@" & TableField_CostoAggPerc, _
                                    "@" & TableField_ScontoVal, _
                                    "@" & TableField_ScontoPerc, _
                                    "@" & TableField_ScontoMerce, _
                                    "@" & TableField_Ventilazioni, _
                                    "@" & TableField_PrezzoAcqNetto, _
                                    "@TimeStampCol"}

        ' Values pair with ParamNames by position. The reason goes as its number in text, and the
        ' final Nothing fills the returned timestamp slot.
        sqlStoredProc.ParamValues = {Item.IDClusterPrezzi, _
                                     Item.IDArt, _
                                     Item.Data, _
                                     Item.IDFornitore, _
                                     Item.CodArtForn, _
                                     Item.CodCausale.ToString("D"), _
                                     Item.PrezzoAcq, _
                                     Item.CostoAggVal, _
                                     Item.CostoAggPerc, _
                                     Item.ScontoVal, _
                                     Item.ScontoPerc, _
                                     Item.ScontoMerce, _
                                     Item.Ventilazioni, _
                                     Item.PrezzoAcqNetto, _
                                     Nothing}

        Dim ser As MSSqlServer = New MSSqlServer
        ser.ExecStoredProcedure(sqlStoredProc, _DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)

        Item.TimeStamp = sqlStoredProc.TimeStampFieldValue

        ' For example, cluster 1, article 12 and net price 1234.5 are logged as "… 1 12 <date and
        ' time> 1,234.500". The separators follow the current culture.
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Application, _
                     String.Format("Salvato storico prezzo articolo ID: {0} {1} {2:dd/MM/yyyy HH:mm:ss} {3:#,##0.000}", _
                                     Item.IDClusterPrezzi, Item.IDArt, Item.Data, Item.PrezzoAcqNetto), _
                     Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Calls uspUpdArtStoricoPrzAcq with the same parameter names and order as AddItem. No earlier
    ''' row version is sent; Item.TimeStamp is only overwritten with the one returned. The log line
    ''' matches AddItem's text, so the log does not tell an insert from an update.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As ArticoloStoricoPrezzoAcq)
        ' Aggiorna un prezzo dello storico

        ' Valorizza le proprietà dello StoredProc
        Dim sqlStoredProc As SqlDBStoredProc = New SqlDBStoredProc("uspUpdArtStoricoPrzAcq", _
                                                        "@TimeStampCol", Nothing)

        ' 'IDClusterPrezzi', 'IDArt', 'Data', 'IDFornitore,'CodArtForn',
        '  'CodCausale', 'PrezzoAcq', 'CostoAggVal', 'CostoAggPerc', 
        '  'ScontoVal', 'ScontoPerc', 'ScontoMerce', 'Ventilazioni', 'PrezzoAcqNetto'
        ' Valorizza i parametri
        sqlStoredProc.ParamNames = {"@" & TableField_IDClusterPrezzi, _
                                    "@" & TableField_IDArt, _
                                    "@" & TableField_Data, _
                                    "@" & TableField_IDFornitore, _
                                    "@" & TableField_CodArtForn, _
                                    "@" & TableField_CodCausale, _
                                    "@" & TableField_PrezzoAcq, _
                                    "@" & TableField_CostoAggVal, _
                                    "@" & TableField_CostoAggPerc, _
                                    "@" & TableField_ScontoVal, _
                                    "@" & TableField_ScontoPerc, _
                                    "@" & TableField_ScontoMerce, _
                                    "@" & TableField_Ventilazioni, _
                                    "@" & TableField_PrezzoAcqNetto, _
                                    "@TimeStampCol"}

        ' Same positional pairing as AddItem. Any change to one list must be mirrored in the
        ' other, and in AddItem.
        sqlStoredProc.ParamValues = {Item.IDClusterPrezzi, _
                                     Item.IDArt, _
                                     Item.Data, _
                                     Item.IDFornitore, _
                                     Item.CodArtForn, _
                                     Item.CodCausale.ToString("D"), _
                                     Item.PrezzoAcq, _
                                     Item.CostoAggVal, _
                                     Item.CostoAggPerc, _
                                     Item.ScontoVal, _
                                     Item.ScontoPerc, _
                                     Item.ScontoMerce, _
                                     Item.Ventilazioni, _
                                     Item.PrezzoAcqNetto, _
                                     Nothing}

        ' Richiama lo Stored Procedure
        Dim ser As MSSqlServer = New MSSqlServer
        ser.ExecStoredProcedure(sqlStoredProc, _DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)

        ' Recupera le proprietà dallo StoredProc
        Item.TimeStamp = sqlStoredProc.TimeStampFieldValue

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Application, _
                     String.Format("Salvato storico prezzo articolo ID: {0} {1} {2:dd/MM/yyyy HH:mm:ss} {3:#,##0.000}", _
                                    Item.IDClusterPrezzi, Item.IDArt, Item.Data, Item.PrezzoAcqNetto), _
                     Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Builds the query the same way as the point-of-sale list. Filter and Sort are raw T-SQL
    ''' appended after WHERE and ORDER BY, and an empty column list selects all columns.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, _
                             Optional ByVal Filter As String = Nothing, _
                             Optional ByVal Sort As String = Nothing _
                            ) As DataTable

        ' Legge la lista dello storico prezzi di acquisto

        Dim mySQL As String

        mySQL = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length = 0 Then
            mySQL = String.Format(mySQL, "*", ViewName)
        Else
            mySQL = String.Format(mySQL, String.Join(",", Fields), ViewName)
        End If

        If Not String.IsNullOrEmpty(Filter) Then
            mySQL = mySQL & " WHERE " & Filter
        End If

        If Not String.IsNullOrEmpty(Sort) Then
            mySQL = mySQL & " ORDER BY " & Sort
        End If

        Dim ser As MSSqlServer = New MSSqlServer
        ' The three identifying columns are passed together as the key argument, since no
        ' single-column key exists.
        ItemList = ser.GetDataTable(mySQL, _DBConn, New String() {TableField_IDClusterPrezzi, TableField_IDArt, TableField_Data}, MSSqlServer.TIMEOUT_SEC, Nothing)

    End Function

    ''' <summary>
    ''' Asks the wrapper for the view's layout through GetTableSchema, without reading any history
    ''' rows.
    ''' </summary>
    Public Function ItemListSchema() As DataTable
        ' Legge lo schema della vista dello storico prezzi
        Dim oMSSQLServer As MSSqlServer = New MSSqlServer
        Return oMSSQLServer.GetTableSchema(ViewName, _DBConn, Nothing)

    End Function

    ''' <summary>
    ''' Needs no connection. It copies every structure field except TimeStamp into the row by column
    ''' name, so the row's table must contain all those columns. The two description columns are
    ''' filled only when their lookup table is given.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As ArticoloStoricoPrezzoAcq, _
                                   ByRef ItemRow As DataRow, _
                                   ByVal Causali As DataTable, _
                                   ByVal ClusterPrezzi As DataTable _
                                  )
        ' Trasferisce le proprietà di un prezzo in una DataRow
        ItemRow(TableField_IDClusterPrezzi) = Item.IDClusterPrezzi
        ItemRow(TableField_IDArt) = Item.IDArt
        ItemRow(TableField_Data) = Item.Data
        ItemRow(TableField_IDFornitore) = Item.IDFornitore
        ItemRow(TableField_CodArtForn) = Item.CodArtForn
        ' The enum is stored as is, so the column must accept its numeric value.
        ItemRow(TableField_CodCausale) = Item.CodCausale
        ItemRow(TableField_PrezzoAcq) = Item.PrezzoAcq
        ItemRow(TableField_CostoAggVal) = Item.CostoAggVal
        ItemRow(TableField_CostoAggPerc) = Item.CostoAggPerc
        ItemRow(TableField_ScontoVal) = Item.ScontoVal
        ItemRow(TableField_ScontoPerc) = Item.ScontoPerc
        ItemRow(TableField_ScontoMerce) = Item.ScontoMerce
        ItemRow(TableField_Ventilazioni) = Item.Ventilazioni
        ItemRow(TableField_PrezzoAcqNetto) = Item.PrezzoAcqNetto

        If Causali IsNot Nothing Then
            ' Filters Causali with an expression such as "Codice = 2" and takes the first match's
            ' Descrizione, trimmed. At least one row with that Codice must exist, because the
            ' first result is indexed directly.
            ItemRow.Item(TableField_DescrCausale) = Causali.Select(String.Concat("Codice", " = ", Item.CodCausale.ToString("D")), Nothing)(0)("Descrizione").ToString.Trim
        End If

        If ClusterPrezzi IsNot Nothing Then
            ' Rows.Find needs a primary key on ClusterPrezzi and a row for this cluster id, since
            ' its Descrizione is read directly from the match.
            ItemRow.Item(TableField_DescrClusterPrezzi) = ClusterPrezzi.Rows.Find(Item.IDClusterPrezzi)("Descrizione").ToString.Trim
        End If
    End Sub

    ''' <summary>
    ''' Opens the connection this instance uses for every call until Dispose.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParams)
        Dim ser As MSSqlServer = New MSSqlServer
        _DBConn = ser.OpenDBConn(DBParams, 400, 120)
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set by the first Dispose, so repeated calls skip the cleanup.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ''' <summary>
    ''' Closes, disposes and clears the connection only when disposing is True and its state is
    ''' Open. Otherwise the connection is left untouched.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If

        End If
        disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean) sopra.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
