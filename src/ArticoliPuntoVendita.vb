Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports System.Data.SqlClient
Imports Sydadex.Shared
Imports Sydadex.Base

''' <summary>
''' Keeps per-point-of-sale article rows in step with the database. Lookups and lists read the view
''' with plain SQL text, while inserts, updates and deletes go through stored procedures. Every
''' method runs on the one connection opened in New, which stays open until Dispose is called.
''' </summary>
Public Class ArticoliPuntoVendita
    Implements IDisposable

    ''' <summary>
    ''' Picking aisle side. AddItem and UpdItem send it as its number through ToString("D"), so
    ''' Destra reaches the procedure as "2". AddItems turns a blank column into None (0).
    ''' </summary>
    Public Enum PickingLato As Byte
        None = 0
        Sinistra = 1
        Destra = 2
    End Enum

    ''' <summary>
    ''' In-memory copy of one row. Because it is a value type, AddItem and UpdItem take it ByRef so
    ''' the key and row version returned by the database reach the caller. Only IDArt through
    ''' PickingVPos are written back; the order, purchase and stock fields are only ever read from
    ''' the view.
    ''' </summary>
    Public Structure ArticoloPuntoVendita

        ''' <summary>
        ''' Key column IDArtPV. -1 marks an item that has no stored row, either not yet inserted or
        ''' not found by GetItem.
        ''' </summary>
        Public ID As Long

        Public IDArt As Integer
        Public IDPV As Integer
        Public ScortaMin As Decimal
        Public ScortaMax As Decimal
        Public DataInventario As Date
        Public PickingCorridoio As Short
        Public PickingLato As PickingLato
        Public PickingHPos As Short
        Public PickingVPos As Short

        ''' <summary>
        ''' Row version read from TimeStampCol. It is kept as Object so it can be handed back
        ''' unchanged to uspUpdArtPV and uspDelArtPV.
        ''' </summary>
        Public TimeStamp As Object

        Public IDFornUltimoOrdine As Integer
        Public DataUltimoOrdine As Date
        Public QtaUltimoOrdine As Decimal
        Public ValUltimoOrdine As Decimal
        Public IDFornUltimoAcq As Integer
        Public DataUltimoAcq As Date
        Public QtaUltimoAcq As Decimal
        Public ValUltimoAcq As Decimal
        Public QtaGiacenza As Decimal
        Public QtaMisuraGiacenza As Decimal
        Public QtaGiacenzaDepositi As Integer
        Public QtaMisuraGiacenzaDepositi As Decimal

        ''' <summary>
        ''' Puts the item in its "no row" state: -1 for every id, 0 for quantities and amounts, 1
        ''' January 1900 for dates, and Sinistra for the picking side. GetItem returns this state
        ''' unchanged when its key matches nothing.
        ''' </summary>
        Public Sub SetDefault()

            ID = -1

            IDArt = -1
            IDPV = -1
            ScortaMin = 0
            ScortaMax = 0
            DataInventario = New DateTime(1900, 1, 1)
            PickingCorridoio = 0
            PickingLato = ArticoliPuntoVendita.PickingLato.Sinistra
            PickingHPos = 0
            PickingVPos = 0

            TimeStamp = Nothing

            IDFornUltimoOrdine = -1
            DataUltimoOrdine = New DateTime(1900, 1, 1)
            QtaUltimoOrdine = 0
            ValUltimoOrdine = 0
            IDFornUltimoAcq = -1
            DataUltimoAcq = New DateTime(1900, 1, 1)
            QtaUltimoAcq = 0
            ValUltimoAcq = 0
            QtaGiacenza = 0
            QtaGiacenzaDepositi = 0
            QtaMisuraGiacenzaDepositi = 0
        End Sub

    End Structure

    Public Const TableName As String = "Articolo_PuntoVendita"
    ''' <summary>
    ''' GetItemID, GetItem and ItemList all read this view. GetItem also takes from it the order,
    ''' purchase and stock columns, which no write method here sends.
    ''' </summary>
    Public Const ViewName As String = "viewArticolo_PuntoVendita"
    Public Const TableField_ID As String = "IDArtPV"

    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_ScortaMin As String = "ScortaMin"
    Public Const TableField_ScortaMax As String = "ScortaMax"
    Public Const TableField_DataInventario As String = "DataInventario"
    Public Const TableField_PickingCorridoio As String = "PickingCorridoio"
    Public Const TableField_PickingLato As String = "PickingLato"
    Public Const TableField_PickingHPos As String = "PickingHPos"
    Public Const TableField_PickingVPos As String = "PickingVPos"

    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_IDFornUltimoOrdine As String = "IDFornUltimoOrdine"
    Public Const TableField_DataUltimoOrdine As String = "DataUltimoOrdine"
    Public Const TableField_QtaUltimoOrdine As String = "QtaUltimoOrdine"
    Public Const TableField_ValUltimoOrdine As String = "ValUltimoOrdine"
    Public Const TableField_IDFornUltimoAcq As String = "IDFornUltimoAcq"
    Public Const TableField_DataUltimoAcq As String = "DataUltimoAcq"
    Public Const TableField_QtaUltimoAcq As String = "QtaUltimoAcq"
    Public Const TableField_ValUltimoAcq As String = "ValUltimoAcq"

    Public Const TableField_CodFornUltimoOrdine As String = "CodFornUltimoOrdine"
    Public Const TableField_DescrFornUltimoOrdine As String = "DescrFornUltimoOrdine"
    Public Const TableField_CodFornUltimoAcq As String = "CodFornUltimoAcq"
    Public Const TableField_DescrFornUltimoAcq As String = "DescrFornUltimoAcq"

    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_QtaGiacenza As String = "QtaGiacenza"
    Public Const TableField_QtaMisuraGiacenza As String = "QtaMisuraGiacenza"
    Public Const TableField_QtaGiacenzaDepositi As String = "QtaGiacenzaDepositi"
    Public Const TableField_QtaMisuraGiacenzaDepositi As String = "QtaMisuraGiacenzaDepositi"

    Public Const TableField_FLMagEsterno As String = "FLMagEsterno"
    Public Const TableField_FLDeposito As String = "FLDeposito"

    ''' <summary>
    ''' Connection shared by every call on this instance. It is opened in New and set to Nothing by
    ''' Dispose when it was open.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    ''' <summary>
    ''' Finds the key for an article and point-of-sale pair by formatting both integers straight
    ''' into the query. For example, IDArt 12 and IDPV 3 give "SELECT IDArtPV FROM
    ''' viewArticolo_PuntoVendita WHERE IDArt = 12 AND IDPV = 3".
    ''' </summary>
    Public Function GetItemID(ByVal IDArt As Integer, ByVal IDPV As Integer) As Long
        Dim mySQL As String = String.Format("SELECT {0} FROM {1} " &
                            "WHERE IDArt = {2} AND IDPV = {3}",
                            TableField_ID, ViewName,
                            IDArt, IDPV)
        Dim ser As MSSqlServer = New MSSqlServer
        Dim ID As Object = ser.ExecuteScalar(mySQL, _DBConn)
        ' An empty result (Nothing) and a NULL key (DBNull) are both reported as -1, the same
        ' value SetDefault uses for a missing row.
        If ID IsNot Nothing AndAlso Not IsDBNull(ID) Then
            Return CLng(ID)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Chains the two lookups. A pair with no row gives the key -1, and the lookup by -1 then
    ''' returns the SetDefault item unless some row really has that key.
    ''' </summary>
    Public Function GetItem(ByVal IDArt As Integer, ByVal IDPV As Integer) As ArticoloPuntoVendita

        Return GetItem(GetItemID(IDArt, IDPV))

    End Function

    ''' <summary>
    ''' Reads every view column for one key and copies it into a fresh structure. Callers test ID =
    ''' -1 on the result to tell that no row was found.
    ''' </summary>
    Public Function GetItem(ByVal IDArtPV As Long) As ArticoloPuntoVendita

        ' Legge l'articolo da database

        Dim Item As ArticoloPuntoVendita

        Dim mySQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", ViewName, TableField_ID, IDArtPV)
        Dim ser As MSSqlServer = New MSSqlServer
        ' Only one result set is expected. The reader is closed before returning, so the shared
        ' connection is free for the next command.
        Dim dr As SqlDataReader = ser.ExecuteReader(mySQL, _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)

        ' Defaults are set before reading, so a key with no row still yields a fully initialised
        ' item rather than zeros.
        Item.SetDefault()

        If dr.Read Then

            ' Each column is converted implicitly from the reader's Object, so every column read
            ' here must be non-NULL in the view for the read to succeed.
            Item.ID = dr(TableField_ID)

            Item.IDArt = dr(TableField_IDArt)
            Item.IDPV = dr(TableField_IDPV)
            Item.ScortaMin = dr(TableField_ScortaMin)
            Item.ScortaMax = dr(TableField_ScortaMax)
            Item.DataInventario = dr(TableField_DataInventario)
            Item.PickingCorridoio = dr(TableField_PickingCorridoio)
            ' The stored number becomes the enum value, so 1 reads back as Sinistra.
            Item.PickingLato = dr(TableField_PickingLato)
            Item.PickingHPos = dr(TableField_PickingHPos)
            Item.PickingVPos = dr(TableField_PickingVPos)

            Item.TimeStamp = dr(TableField_TimeStampCol)

            Item.IDFornUltimoOrdine = dr(TableField_IDFornUltimoOrdine)
            Item.DataUltimoOrdine = dr(TableField_DataUltimoOrdine)
            Item.QtaUltimoOrdine = dr(TableField_QtaUltimoOrdine)
            Item.ValUltimoOrdine = dr(TableField_ValUltimoOrdine)
            Item.IDFornUltimoAcq = dr(TableField_IDFornUltimoAcq)
            Item.DataUltimoAcq = dr(TableField_DataUltimoAcq)
            Item.QtaUltimoAcq = dr(TableField_QtaUltimoAcq)
            Item.ValUltimoAcq = dr(TableField_ValUltimoAcq)
            Item.QtaGiacenza = dr(TableField_QtaGiacenza)
            Item.QtaMisuraGiacenza = dr(TableField_QtaMisuraGiacenza)
            Item.QtaGiacenzaDepositi = dr(TableField_QtaGiacenzaDepositi)
            Item.QtaMisuraGiacenzaDepositi = dr(TableField_QtaMisuraGiacenzaDepositi)

        End If
        dr.Close()

        Return Item

    End Function

    ''' <summary>
    ''' Inserts each row of the table in order through AddItem, then writes the key the database
    ''' assigned back into that row. It does nothing when the table is Nothing or has no rows. Only
    ''' the key column of each row is updated; the row's TimeStampCol value is not refreshed.
    ''' </summary>
    Public Sub AddItems(ByRef Items As DataTable)
        ' Aggiunge una lista di articoli
        If Items Is Nothing OrElse Items.Rows.Count = 0 Then Exit Sub

        Dim Item As ArticoloPuntoVendita
        Dim Row As DataRow

        For i As Integer = 0 To Items.Rows.Count - 1
            Row = Items.Rows(i)
            Item.SetDefault()

            ' The row's current key is read but is replaced by the one AddItem returns.
            Item.ID = Row(TableField_ID)

            Item.IDArt = Row(TableField_IDArt)
            Item.IDPV = Row(TableField_IDPV)
            Item.ScortaMin = Row(TableField_ScortaMin)
            Item.ScortaMax = Row(TableField_ScortaMax)
            Item.DataInventario = Row(TableField_DataInventario)
            Item.PickingCorridoio = Row(TableField_PickingCorridoio)
            ' DBNull.ToString gives an empty string, so a NULL picking side becomes None. Any
            ' other value is converted to the enum, so 2 becomes Destra.
            Item.PickingLato = If(String.IsNullOrEmpty(Row(TableField_PickingLato).ToString), _
                                   ArticoliPuntoVendita.PickingLato.None, _
                                   Row(TableField_PickingLato))
            Item.PickingHPos = Row(TableField_PickingHPos)
            Item.PickingVPos = Row(TableField_PickingVPos)

            Item.TimeStamp = Row(TableField_TimeStampCol)

            ' An exception from AddItem ends the loop. Rows handled before it have already been
            ' inserted and carry their new keys.
            AddItem(Item)

            Row(TableField_ID) = Item.ID

        Next

    End Sub

    ''' <summary>
    ''' Inserts through uspInsArtPV. The two names given to the constructor are the parameters whose
    ''' returned values the wrapper exposes afterwards as TimeStampFieldValue and IDFieldValue. Both
    ''' are copied back into the ByRef item.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArticoloPuntoVendita)
        ' Aggiunge un articolo
        Dim sqlStoredProc As MSSqlServer.SqlDBStoredProc = New MSSqlServer.SqlDBStoredProc("uspInsArtPV", _
                                                            "@" & TableField_TimeStampCol, "@" & TableField_ID)

        ' Valorizza i parametri
        sqlStoredProc.ParamNames = {"@" & TableField_IDArt, "@" & TableField_IDPV, "@" & TableField_ScortaMin, "@" & TableField_ScortaMax, _
                                    "@" & TableField_DataInventario, "@" & TableField_PickingCorridoio, "@" & TableField_PickingLato, _
                                    "@" & TableField_PickingHPos, "@" & TableField_PickingVPos, "@" & TableField_TimeStampCol, "@" & TableField_ID}

        ' Values pair with ParamNames by position, so both arrays must change together. The last
        ' two entries only fill the timestamp and key parameters that come back; the key starts at
        ' -1.
        sqlStoredProc.ParamValues = {Item.IDArt, _
                                     Item.IDPV, _
                                     Item.ScortaMin, _
                                     Item.ScortaMax, _
                                     Item.DataInventario, _
                                     Item.PickingCorridoio, _
                                     Item.PickingLato.ToString("D"), _
                                     Item.PickingHPos, _
                                     Item.PickingVPos, _
                                     Nothing, _
                                     -1 _
                                     }

        Dim ser As MSSqlServer = New MSSqlServer
        ser.ExecStoredProcedure(sqlStoredProc, _DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)

        ' The returned key and row version replace the item's placeholders, so the caller's copy
        ' can be used straight away with UpdItem or DelItem.
        Item.ID = CInt(sqlStoredProc.IDFieldValue)
        Item.TimeStamp = sqlStoredProc.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As ArticoloPuntoVendita)
        ' Aggiorna un articolo

        ' Valorizza le proprietà dello StoredProc
        Dim sqlStoredProc As MSSqlServer.SqlDBStoredProc = New MSSqlServer.SqlDBStoredProc("uspUpdArtPV", _
                                                        "@" & TableField_TimeStampCol, Nothing)

        ' Valorizza i parametri
        sqlStoredProc.ParamNames = {"@" & TableField_ID, "@" & TableField_IDArt, "@" & TableField_IDPV, "@" & TableField_ScortaMin, _
                                    "@" & TableField_ScortaMax, "@" & TableField_DataInventario, "@" & TableField_PickingCorridoio, _
                                    "@" & TableField_PickingLato, "@" & TableField_PickingHPos, "@" & TableField_PickingVPos, "@OriginalTimeStampCol", "@" & TableField_TimeStampCol}

        ' Same positional pairing as in AddItem. The key comes first and the returned timestamp
        ' slot comes last.
        sqlStoredProc.ParamValues = {Item.ID, _
                                     Item.IDArt, _
                                     Item.IDPV, _
                                     Item.ScortaMin, _
                                     Item.ScortaMax, _
                                     Item.DataInventario, _
                                     Item.PickingCorridoio, _
                                     Item.PickingLato.ToString("D"), _
                                     Item.PickingHPos, _
                                     Item.PickingVPos, _
                                     Item.TimeStamp, _
                                     Nothing}

        ' Richiama lo Stored Procedure
        Dim ser As MSSqlServer = New MSSqlServer
        ser.ExecStoredProcedure(sqlStoredProc, _DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)

        ' Recupera le proprietà dallo StoredProc
        Item.TimeStamp = sqlStoredProc.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Deletes by key and row version through uspDelArtPV. No returned values are named, so the
    ''' item keeps its ID and TimeStamp after the row is gone.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ArticoloPuntoVendita)
        ' Cancella l'articolo del PV

        ' Valorizza le proprietà dello StoredProc
        Dim sqlStoredProc As MSSqlServer.SqlDBStoredProc = New MSSqlServer.SqlDBStoredProc("uspDelArtPV", Nothing, Nothing)

        ' Valorizza i parametri
        sqlStoredProc.ParamNames = {"@" & TableField_ID, "@" & TableField_TimeStampCol}

        sqlStoredProc.ParamValues = {Item.ID, Item.TimeStamp}

        ' Richiama lo Stored Procedure
        Dim ser As MSSqlServer = New MSSqlServer
        ser.ExecStoredProcedure(sqlStoredProc, _DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)

    End Sub

    ''' <summary>
    ''' Builds the list query from three optional parts. Filter and Sort are appended as raw SQL
    ''' text, so they must be valid T-SQL fragments. For example, Fields {"IDArt","IDPV"}, Filter
    ''' "IDPV = 3" and Sort "IDArt" give "Select IDArt,IDPV FROM viewArticolo_PuntoVendita WHERE
    ''' IDPV = 3 ORDER BY IDArt".
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, _
                             Optional ByVal Filter As String = Nothing, _
                             Optional ByVal Sort As String = Nothing _
                            ) As DataTable

        ' Legge la lista delle Articoli PV

        Dim mySQL As String

        mySQL = "Select {0} FROM {1}"

        ' A missing or empty column list selects every column.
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
        ' IDArtPV is passed to GetDataTable as the key column argument.
        ItemList = ser.GetDataTable(mySQL, _
                                    _DBConn, _
                                    TableField_ID, _
                                    MSSqlServer.TIMEOUT_SEC, _
                                    Nothing)

    End Function

    ''' <summary>
    ''' Calls the scalar function ufnGetUltimoPrezzoAcq with the point of sale first and the article
    ''' second, the reverse of GetItemID's order. For example, IDPV 3 and IDArt 12 give "Select
    ''' dbo.ufnGetUltimoPrezzoAcq(3,12,'…')".
    ''' </summary>
    Public Function GetUltimoPrezzoAcq(ByVal IDPV As Integer, ByVal IDArt As Integer, ByVal Data As Date) As Decimal
        ' Restituisce l'ultimo prezzo di acquisto di un articolo nel punto vendita
        ' a una certa data

        GetUltimoPrezzoAcq = 0

        ' The date goes in as an eight-digit yyyyMMdd literal, which SQL Server reads the same way
        ' under any language setting.
        Dim mySQL As String = String.Format("Select dbo.ufnGetUltimoPrezzoAcq({0},{1},'{2:yyyyMMdd}')", IDPV, IDArt, Data)
        Dim sc As Decimal

        Dim ser As MSSqlServer = New MSSqlServer
        ' CDec needs a non-NULL result from the function for the conversion to succeed.
        sc = CDec(ser.ExecuteScalar(mySQL, _DBConn))

        ' Rounds to three decimals, with midpoints moving away from zero: 1.2345 becomes 1.235 and
        ' -1.2345 becomes -1.235.
        GetUltimoPrezzoAcq = Math.Round(sc, 3, MidpointRounding.AwayFromZero)

    End Function

    ''' <summary>
    ''' Each instance opens its own connection here and holds it until Dispose.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParams)

        Dim ser As MSSqlServer = New MSSqlServer
        _DBConn = ser.OpenDBConn(DBParams, 400, 120)

    End Sub

#Region "IDisposable Support"

    ''' <summary>
    ''' Set after the first Dispose call, so any later call does nothing.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ''' <summary>
    ''' The connection is closed, disposed and cleared only when disposing is True and its state is
    ''' Open. A connection in any other state is left as it is.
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
