Imports System.Data.SqlClient
Imports Sydadex.Base.Data
Imports Sydadex.DB.SqlServer

''' <summary>
''' Wraps the Articolo_ECommImg rows. Inserts, updates and deletes go through stored procedures,
''' while reads send SQL text to the table or its view. All of them use the one connection opened by
''' the constructor and closed by Dispose.
''' </summary>
Public Class ArtImgEComm
    Implements IDisposable

    ''' <summary>
    ''' In-memory copy of one row. ID and TimeStamp are filled by the database, so an item built by
    ''' the caller must pass through AddItem or GetItem before it can be updated or deleted.
    ''' </summary>
    Structure ArtImgECommItem
        Public ID As Long
        Public IDArt As Integer
        Public PathImmagine As String
        Public FLImgToEComm As Boolean
        Public TimeStamp As Object
        ''' <summary>
        ''' Resets the item to the "not found" state returned by GetItem. IDArt is not touched here,
        ''' so in a freshly declared item it stays 0.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            PathImmagine = String.Empty
            FLImgToEComm = False
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Item is passed ByRef, so the caller's own variable receives the key and timestamp assigned
    ''' by the database. Any ID set by the caller is never sent.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArtImgECommItem)
        ' The two names after the procedure name are the parameters whose values are read back
        ' after execution, through TimeStampFieldValue and IDFieldValue.
        Dim SqlRQF As New MSSqlServer.SqlDBStoredProc("uspInsArtECommImg", "@TimeStampCol", "@IDArtECommImg")
        SqlRQF.ParamNames = {"@IDArt", "@PathImmagine", "@FLImgToEcomm", "@TimeStampCol", "@IDArtECommImg"}
        ' The last two values are placeholders for the timestamp and key the procedure returns.
        ' This array must match ParamNames one to one and in the same order.
        SqlRQF.ParamValues = {Item.IDArt, Item.PathImmagine, Item.FLImgToEComm, Nothing, -1L}
        Call New MSSqlServer().ExecStoredProcedure(SqlRQF, _DBConn, MSSqlServer.ReturnValueType.NoReturnValue, MSSqlServer.TIMEOUT_SEC)
        'il valore della chiave primaria potrebbe anche differire da quello immesso (ad esempio se la logica prevede che un uso automatico sovrascriva un valore impostato manualmente). Dovuota la struttura della SP è necessario utilizzare la chiave primaria restituita come @ParamValue delle altre SP
        Item.ID = SqlRQF.IDFieldValue
        Item.TimeStamp = SqlRQF.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As ArtImgECommItem)
        Dim SqlRQF As New MSSqlServer.SqlDBStoredProc("uspUpdArtImgEComm", "@TimeStampCol", Nothing)
        SqlRQF.ParamNames = {"@IDArtECommImg", "@IDArt", "@PathImmagine", "@FLImgToEcomm", "@OriginalTimeStampCol", "@TimeStampCol"}
        ' The timestamp held by the item goes in as @OriginalTimeStampCol, so the procedure
        ' receives the version the caller last read. The Nothing fills the @TimeStampCol output
        ' slot.
        SqlRQF.ParamValues = {Item.ID, Item.IDArt, Item.PathImmagine, Item.FLImgToEComm, Item.TimeStamp, Nothing}
        Call New MSSqlServer().ExecStoredProcedure(SqlRQF, _DBConn, MSSqlServer.ReturnValueType.NoReturnValue, MSSqlServer.TIMEOUT_SEC)
        ' Storing the refreshed timestamp keeps the item in step with the row. A second UpdItem or
        ' a DelItem on the same variable then sends the current version rather than the one this
        ' call replaced.
        Item.TimeStamp = SqlRQF.TimeStampFieldValue
    End Sub

    Public Sub DelItem(ByRef Item As ArtImgECommItem)
        ' No output parameters are named, so nothing is read back and Item is left unchanged
        ' despite being ByRef.
        Dim SqlRQF As New MSSqlServer.SqlDBStoredProc("uspDelArtImgEComm", Nothing, Nothing)
        SqlRQF.ParamNames = {"@IDArtECommImg", "@TimeStampCol"}
        SqlRQF.ParamValues = {Item.ID, Item.TimeStamp}
        Call New MSSqlServer().ExecStoredProcedure(SqlRQF, _DBConn, MSSqlServer.ReturnValueType.NoReturnValue, MSSqlServer.TIMEOUT_SEC)
    End Sub

#Region "Accesso ai dati"
#Region "Lettura dati strutturati"
    Public Function GetItem(IDArtECommImg As Long) As ArtImgECommItem
        ' Reads the base table by its key. IDArtECommImg is a Long, so it is formatted straight
        ' into the text as a number.
        Dim SQL As String = String.Format("SELECT * FROM {0} WHERE IDArtECommImg = {1}", TableName, IDArtECommImg)
        Dim dbReader As SqlDataReader = New MSSqlServer().ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)
        Dim objItem As ArtImgECommItem
        objItem.SetDefault()
        ' When no row matches, the item keeps its SetDefault values, so ID = -1 tells the caller
        ' nothing was found.
        If dbReader.Read() Then
            With objItem
                .ID = dbReader.Item(TableField_ID)
                .IDArt = dbReader.Item(TableField_IDArt)
                ' ToString turns a DBNull path into an empty string. The other columns are
                ' converted implicitly, so a DBNull in any of them raises a conversion error.
                .PathImmagine = dbReader.Item(TableField_PathImmagine).ToString
                .FLImgToEComm = dbReader.Item(TableField_FLImgToEcomm)
                .TimeStamp = dbReader.Item(TableField_TimeStampCol)
            End With
        End If
        ' The reader is closed before returning, so the next command on the shared connection does
        ' not meet an open reader.
        dbReader.Close()
        Return objItem
    End Function

    ''' <summary>
    ''' Builds a query on the view. For example, Fields {"IDArt","PathImmagine"}, Filter "IDArt = 5"
    ''' and Sort "IDArtECommImg" give SELECT IDArt,PathImmagine FROM viewArticolo_ECommImg WHERE
    ''' IDArt = 5 ORDER BY IDArtECommImg. Filter and Sort are appended exactly as written, so they
    ''' must be valid SQL fragments.
    ''' </summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Dim sSQL As String = "SELECT {0} FROM {1}"
        If (Fields Is Nothing OrElse Fields.Length = 0) Then
            sSQL = String.Format(sSQL, "*", ViewName)
        Else
            sSQL = String.Format(sSQL, String.Join(",", Fields), ViewName)
        End If
        If (Not String.IsNullOrEmpty(Filter)) Then
            sSQL &= " WHERE " & Filter
        End If
        If (Not String.IsNullOrEmpty(Sort)) Then
            sSQL &= " ORDER BY " & Sort
        End If
        ' The ID column name is handed to GetDataTable along with the query.
        Return New MSSqlServer().GetDataTable(sSQL, _DBConn, TableField_ID, MSSqlServer.TIMEOUT_SEC, Nothing)
    End Function

#End Region
#End Region

#Region "Costruttori/distruttori"
    Public Sub New(DBParams As MSSqlServer.DBParams)
        ' The connection opened here is kept for the object's whole lifetime and shared by every
        ' method. Create the object in a Using block or dispose it, so the connection gets closed.
        Me._DBConn = New MSSqlServer().OpenDBConn(DBParams, 400, 120)
    End Sub

#End Region

#Region "Variabili, proprietà e costanti private"
    Private _DBConn As SqlConnection = Nothing
    Public Const TableName As String = "Articolo_ECommImg"
    Public Const ViewName As String = "viewArticolo_ECommImg"

#End Region

#Region "Campi della tabella"
    Public Const TableField_ID As String = "IDArtECommImg"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_PathImmagine As String = "PathImmagine"
    Public Const TableField_FLImgToEcomm As String = "FLImgToEcomm"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    Public Const TableField_CodArt As String = "CodArt"

#End Region

#Region "IDisposable"
    Private disposedValue As Boolean

    ''' <summary>
    ''' The connection is closed and released only on an explicit Dispose, and only while it is
    ''' open. The flag is set in every case, so later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing AndAlso Me._DBConn.State = ConnectionState.Open Then
                Me._DBConn.Close()
                Me._DBConn.Dispose()
                Me._DBConn = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di ripulitura in Dispose(disposing As Boolean).
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class

''' <summary>
''' Same pattern for the product label information rows. Rows are keyed by article and Codice rather
''' than by an identity column, so an insert reads back only the timestamp.
''' </summary>
Public Class ArtInfoEtichettaProdotto
    Implements IDisposable

    Structure ArtInfoEtichettaProdottoItem
        Public IDArt As Integer
        Public Codice As Int16
        Public ValoreInfo1 As String
        Public ValoreInfo2 As String
        Public TimeStamp As Object
        Public Sub SetDefault()
            IDArt = -1
            Codice = -1
            ValoreInfo1 = String.Empty
            ValoreInfo2 = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    Public Sub AddItem(ByRef Item As ArtInfoEtichettaProdottoItem)
        Dim SqlRQF As New MSSqlServer.SqlDBStoredProc("uspInsInfoEtichettaProd", "@TimeStampCol", Nothing)
        SqlRQF.ParamNames = {"@IDArt", "@Codice", "@ValoreInfo1", "@ValoreInfo2", "@TimeStampCol"}
        SqlRQF.ParamValues = {Item.IDArt, Item.Codice, Item.ValoreInfo1, Item.ValoreInfo2, Nothing}
        Call New MSSqlServer().ExecStoredProcedure(SqlRQF, _DBConn, MSSqlServer.ReturnValueType.NoReturnValue, MSSqlServer.TIMEOUT_SEC)
        Item.TimeStamp = SqlRQF.TimeStampFieldValue
    End Sub
    ''' <summary>
    ''' Each row of Items is converted by DataRow2Item, with IDArt passed through, then inserted by
    ''' its own procedure call in the table's row order.
    ''' </summary>
    Public Sub AddItems(Items As DataTable, IDArt As Integer)
        For Each myRow As DataRow In Items.Rows
            Dim myItem As ArtInfoEtichettaProdottoItem = DataRow2Item(myRow, IDArt)
            AddItem(myItem)
        Next
    End Sub

#Region "Accesso ai dati"
#Region "Lettura dati strutturati"
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Dim sSQL As String = "SELECT {0} FROM {1}"
        If (Fields Is Nothing OrElse Fields.Length = 0) Then
            sSQL = String.Format(sSQL, "*", ViewName)
        Else
            sSQL = String.Format(sSQL, String.Join(",", Fields), ViewName)
        End If
        If (Not String.IsNullOrEmpty(Filter)) Then
            sSQL &= " WHERE " & Filter
        End If
        If (Not String.IsNullOrEmpty(Sort)) Then
            sSQL &= " ORDER BY " & Sort
        End If
        ' Both key columns, IDArt and Codice, are handed to GetDataTable.
        Return New MSSqlServer().GetDataTable(sSQL, _DBConn, {TableField_IDArt, TableField_Codice}, MSSqlServer.TIMEOUT_SEC, Nothing)
    End Function

    ''' <summary>
    ''' IDArt = -1 means "take the article from the row", and any other value replaces it. For
    ''' example, a row with IDArt 7 and Codice 3, passed with IDArt 12, yields an item for article
    ''' 12 with Codice 3. Both ValoreInfo texts are trimmed, a DBNull becomes an empty string, and
    ''' TimeStamp stays Nothing.
    ''' </summary>
    Public Function DataRow2Item(ItemRow As DataRow, IDArt As Integer) As ArtInfoEtichettaProdottoItem
        Dim objItem As ArtInfoEtichettaProdottoItem
        objItem.SetDefault()
        With objItem
            If IDArt = -1 Then
                .IDArt = ItemRow.Item(TableField_IDArt)
            Else
                .IDArt = IDArt
            End If
            .Codice = ItemRow.Item(TableField_Codice)
            .ValoreInfo1 = ItemRow.Item(TableField_ValoreInfo1).ToString.Trim
            .ValoreInfo2 = ItemRow.Item(TableField_ValoreInfo2).ToString.Trim
        End With
        Return objItem
    End Function

#End Region
#End Region

#Region "Costruttori/distruttori"
    Public Sub New(DBParams As MSSqlServer.DBParams)
        ' Opens the connection shared by every method until Dispose.
        Me._DBConn = New MSSqlServer().OpenDBConn(DBParams, 400, 120)
    End Sub

#End Region

#Region "Variabili, proprietà e costanti private"
    Private _DBConn As SqlConnection = Nothing
    Public Const TableName As String = "Articolo_InfornazioniEtichettaProdotto"
    Public Const ViewName As String = "viewArticolo_InfornazioniEtichettaProdotto"

#End Region

#Region "Campi della tabella"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_ValoreInfo1 As String = "ValoreInfo1"
    Public Const TableField_ValoreInfo2 As String = "ValoreInfo2"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

#End Region

#Region "IDisposable"
    Private disposedValue As Boolean

    ''' <summary>
    ''' Closes the connection only when disposing explicitly and while it is open. The flag makes
    ''' repeated calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing AndAlso Me._DBConn.State = ConnectionState.Open Then
                Me._DBConn.Close()
                Me._DBConn.Dispose()
                Me._DBConn = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di ripulitura in Dispose(disposing As Boolean).
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
