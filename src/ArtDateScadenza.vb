' Reads and writes expiry-date records for an article at a point of sale (IDPV, IDArt, Data) in
' the Articolo_DateScadenza table, and reads the joined detail through viewArticolo_DateScadenza.
' Lookups and flag changes run as SQL text built with String.Format. Insert, update and delete run
' through stored procedures whose output values are copied back into the caller's ArtDataScadenza.
' The TimeStamp held in the structure links these calls: GetItem or AddItem fills it, UpdItem
' sends it and refreshes it, and DelItem sends it. CheckItem tests an item against the same three
' key columns that the constructor hands to the base class.
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports System.Data
Imports Sydadex.Shared
Imports Sydadex.Anag

Public Class ArtDateScadenza
    Inherits AnagBaseItemWithInt64ID

#Region "Properties"
#End Region

#Region "Methods"

    ''' <summary>
    ''' Finds the ID of the row for this point of sale, article and day. The date is written as
    ''' yyyyMMdd, so any time part of Data is dropped and only the calendar day is matched. Returns
    ''' -1 when the query yields no row, which is the same value SetDefault uses for an unsaved
    ''' item.
    ''' </summary>
    Public Function GetItemID(ByVal IDPV As Integer, ByVal IDArt As Integer, ByVal Data As Date) As Int64
        Dim Query As String = _
            String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = {5} AND {6} = '{7:yyyyMMdd}'", _
                          "IDArtDataScadenza", _
                          "Articolo_DateScadenza", _
                          "IDPV", IDPV, _
                          "IDArt", IDArt, _
                          "Data", Data)
        Dim resObj As Object = _MSSqlServer.ExecuteScalar(Query, _DBConn)
        If (Not resObj Is Nothing) Then
            Return CType(resObj, Int64)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Loads one row from the view into a fresh structure. Because Item is a structure, SetDefault
    ''' is all it needs before use. If no row matches, the caller gets the defaults back, so ID = -1
    ''' means not found. The reader is closed before returning on both the found and the not-found
    ''' path.
    ''' </summary>
    Public Function GetItem(ByVal IDArtDataScadenza As Int64) As ArtDataScadenza
        Dim Query As String = _
            String.Format("SELECT * FROM {0} WHERE {1} = {2}", _
                          "viewArticolo_DateScadenza", _
                          "IDArtDataScadenza", IDArtDataScadenza)
        Dim dtr As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(Query, _DBConn, CommandBehavior.SingleResult)
        Dim Item As ArtDataScadenza
        Item.SetDefault()

        If dtr.Read Then
            Item.ID = CLng(dtr.Item("IDArtDataScadenza"))
            Item.IDPV = CInt(dtr.Item("IDPV"))
            Item.IDArt = CInt(dtr.Item("IDArt"))
            Item.Data = CDate(dtr.Item("Data"))
            Item.Esaurito = CBool(dtr.Item("FLEsaurito"))
            Item.DataEsaurito = CDate(dtr.Item("DataEsaurito"))
            Item.DataIns = CDate(dtr.Item("DataIns"))
            Item.TimeStamp = dtr.Item("TimeStampCol")
            ' CodPV, DescrPV and CodArt come only from the view and are trimmed of padding.
            ' AddItem and UpdItem never write them back.
            Item.CodPV = dtr.Item("CodPV").ToString.Trim
            Item.DescrPV = dtr.Item("DescrPV").ToString.Trim
            Item.CodArt = dtr.Item("CodArt").ToString.Trim
            Item.Cancellato = CBool(dtr.Item("FLCancellato"))
        End If

        dtr.Close()

        Return Item
    End Function

    ''' <summary>
    ''' Inserts the item through a stored procedure and writes the generated ID and the new
    ''' timestamp back into the ByRef Item. After the call, the item can go straight to UpdItem or
    ''' DelItem.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArtDataScadenza)
        Dim salDBSP As New SqlDBStoredProc("uspInsArtDataScadenza", "@TimeStampCol", "@IDArtDataScadenza")
        salDBSP.ParamNames = New String() {"@IDPV", _
                                            "@IDArt", _
                                            "@Data", _
                                            "@FLEsaurito", _
                                            "@DataEsaurito", _
                                            "@DataIns", _
                                            "@TimeStampCol", _
                                            "@IDArtDataScadenza"}
        ' Values pair with ParamNames by position. The last two are placeholders for @TimeStampCol
        ' and @IDArtDataScadenza, whose results are read back from TimeStampFieldValue and
        ' IDFieldValue after execution.
        salDBSP.ParamValues = New Object() {Item.IDPV, _
                                            Item.IDArt, _
                                            Item.Data, _
                                            Item.Esaurito, _
                                            Item.DataEsaurito, _
                                            Item.DataIns, _
                                            Nothing, _
                                            -1}
        _MSSqlServer.ExecStoredProcedure(salDBSP, _DBConn)
        Item.ID = CType(salDBSP.IDFieldValue, Int64)
        Item.TimeStamp = salDBSP.TimeStampFieldValue

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.None, _
                 String.Format("Ins. IDArt '{0}' Data Scadenza '{1:dd/MM/yyyy}' FLEsaurito '{2}'", _
                               Item.IDArt, Item.Data, Item.Esaurito))
    End Sub

    Public Sub UpdItem(ByRef Item As ArtDataScadenza)
        Dim salDBSP As New SqlDBStoredProc("uspUpdArtDataScadenza", "@TimeStampCol")
        salDBSP.ParamNames = New String() {"@IDArtDataScadenza", _
                                            "@IDPV", _
                                            "@IDArt", _
                                            "@Data", _
                                            "@FLEsaurito", _
                                            "@DataEsaurito", _
                                            "@DataIns", _
                                            "@OriginalTimeStampCol", _
                                            "@TimeStampCol"}
        salDBSP.ParamValues = New Object() {Item.ID, _
                                            Item.IDPV, _
                                            Item.IDArt, _
                                            Item.Data, _
                                            Item.Esaurito, _
                                            Item.DataEsaurito, _
                                            Item.DataIns, _
                                            Item.TimeStamp, _
                                            Nothing}
        _MSSqlServer.ExecStoredProcedure(salDBSP, _DBConn)
        Item.TimeStamp = salDBSP.TimeStampFieldValue

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.None, _
                 String.Format("Upd. IDArt '{0}' Data Scadenza '{1:dd/MM/yyyy}' FLEsaurito '{2}'", _
                               Item.IDArt, Item.Data, Item.Esaurito))
    End Sub

    ''' <summary>
    ''' Removes the row by ID and passes the held timestamp. The ByRef Item is not changed, so its
    ''' ID stays set afterwards. Compare SetDeletedFlag, which only marks the row.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ArtDataScadenza)
        Dim salDBSP As New SqlDBStoredProc("uspDelArtDataScadenza")
        salDBSP.ParamNames = New String() {"@IDArtDataScadenza", _
                                            "@TimeStampCol"}
        salDBSP.ParamValues = New Object() {Item.ID, _
                                            Item.TimeStamp}
        _MSSqlServer.ExecStoredProcedure(salDBSP, _DBConn)

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.None, _
                 String.Format("Del. IDArt '{0}' Data Scadenza '{1:dd/MM/yyyy}' FLEsaurito '{2}'", _
                               Item.IDArt, Item.Data, Item.Esaurito))
    End Sub

    ''' <summary>
    ''' Marks the row as sold out with the given date and time. It also sets FLEsportato back to 0,
    ''' undoing SetExportFlag for this row.
    ''' </summary>
    Public Sub SetEsauritoFlag(ByVal IDArtDataScadenza As Int64, ByVal Data As Date)
        Dim ExecQuery As String = _
                String.Format("UPDATE {0} SET {1} = 1, {2} = '{3:yyyyMMdd HH:mm:ss}', {4} = 0 WHERE {5} = {6}", _
                              "Articolo_DateScadenza", _
                              "FLEsaurito", _
                              "DataEsaurito", Data, _
                              "FLEsportato", _
                              "IDArtDataScadenza", IDArtDataScadenza)
        _MSSqlServer.ExecuteNonQuery(ExecQuery, _DBConn, 30)

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.None, _
                 String.Format("SetEsauritoFlag IDArtDataScadenza '{0}' DataEsaurito '{1}'", _
                               IDArtDataScadenza, Data))
    End Sub

    ''' <summary>
    ''' Sets FLEsportato to 1. SetEsauritoFlag and SetDeletedFlag both put it back to 0.
    ''' </summary>
    Public Sub SetExportFlag(ByVal IDArtDataScadenza As Int64)
        Dim ExecQuery As String = _
                String.Format("UPDATE {0} SET {1} = 1 WHERE {2} = {3}", _
                              "Articolo_DateScadenza", _
                              "FLEsportato", _
                              "IDArtDataScadenza", IDArtDataScadenza)
        _MSSqlServer.ExecuteNonQuery(ExecQuery, _DBConn, 30)

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.None, _
                 String.Format("SetExportFlag IDArtDataScadenza '{0}'", _
                               IDArtDataScadenza))
    End Sub

    ''' <summary>
    ''' Marks the row as cancelled without removing it, and clears FLEsportato. CheckItem ignores
    ''' rows with FLCancellato = 1 when it looks for duplicates.
    ''' </summary>
    Public Sub SetDeletedFlag(ByVal IDArtDataScadenza As Int64)
        Dim ExecQuery As String = _
                String.Format("UPDATE {0} SET {1} = 1, {2} = 0 WHERE {3} = {4}", _
                              "Articolo_DateScadenza", _
                              "FLCancellato", _
                              "FLEsportato", _
                              "IDArtDataScadenza", IDArtDataScadenza)
        _MSSqlServer.ExecuteNonQuery(ExecQuery, _DBConn, 30)

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.None, _
                 String.Format("SetDeletedFlag IDArtDataScadenza '{0}'", _
                               IDArtDataScadenza))
    End Sub

    ''' <summary>
    ''' Outcome of CheckItem. DataPassata means a date before today. DataGiaAssociata means another
    ''' non-cancelled row already has the same point of sale, article and day.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        DataPassata
        DataGiaAssociata
    End Enum

    ''' <summary>
    ''' The date test runs first, so a past date is reported even when it would also be a duplicate.
    ''' Today's date passes, because only dates strictly before Now.Date fail.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ArtDataScadenza) As CheckItemResult
        If (Item.Data < Now.Date) Then Return CheckItemResult.DataPassata

        ' An unsaved item (ID -1) is compared against every row. A saved item excludes itself: ID
        ' 42 gives the prefix "IDArtDataScadenza <> 42 AND ", so re-saving a row with an unchanged
        ' key is not reported as a duplicate.
        Dim IDArtDSclause As String = _
            If(Item.ID = -1, String.Empty, String.Format("{0} <> {1} AND ", "IDArtDataScadenza", Item.ID))
        Dim Filter As String = _
            String.Format("{0}{1} = {2} AND {3} = {4} AND {5} = '{6:yyyyMMdd}' AND {7} = 0", _
                            IDArtDSclause, _
                            "IDPV", Item.IDPV, _
                            "IDArt", Item.IDArt, _
                            "Data", Item.Data, _
                            "FLCancellato")
        ' Count is given only the WHERE filter. Any number of matching rows above zero yields
        ' DataGiaAssociata.
        If (Count(Filter) = 0) Then
            Return CheckItemResult.OK
        Else
            Return CheckItemResult.DataGiaAssociata
        End If
    End Function

    ''' <summary>
    ''' In-memory copy of one row. Declared with Dim, it starts with zeros and Nothing; SetDefault
    ''' replaces those with -1 for the IDs and 1/1/1900 for the dates.
    ''' </summary>
    Public Structure ArtDataScadenza
        Public ID As Int64
        Public IDPV As Integer
        Public IDArt As Integer
        Public Data As Date
        Public Esaurito As Boolean
        Public DataEsaurito As Date
        Public DataIns As Date
        Public TimeStamp As Object
        Public CodArt As String
        Public CodPV As String
        Public DescrPV As String
        Public Cancellato As Boolean

        Public Sub SetDefault()
            Me.ID = -1
            Me.IDPV = -1
            Me.IDArt = -1
            Me.Data = #1/1/1900#
            Me.Esaurito = False
            Me.DataEsaurito = #1/1/1900#
            Me.DataIns = #1/1/1900#
            Me.TimeStamp = Nothing
            Me.CodArt = String.Empty
            Me.CodPV = String.Empty
            Me.DescrPV = String.Empty
            Me.Cancellato = False
        End Sub

    End Structure

    ''' <summary>
    ''' Copies the structure into an existing DataRow using the view's column names. TimeStampCol is
    ''' set to Nothing, and CodArt and Cancellato are not copied.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As ArtDataScadenza, ByRef ItemRow As DataRow)
        ItemRow.Item("IDArtDataScadenza") = Item.ID
        ItemRow.Item("IDPV") = Item.IDPV
        ItemRow.Item("IDArt") = Item.IDArt
        ItemRow.Item("Data") = Item.Data
        ItemRow.Item("FLEsaurito") = Item.Esaurito
        ItemRow.Item("DataEsaurito") = Item.DataEsaurito
        ItemRow.Item("DataIns") = Item.DataIns
        ItemRow.Item("TimeStampCol") = Nothing
        ItemRow.Item("CodPV") = Item.CodPV
        ItemRow.Item("DescrPV") = Item.DescrPV
    End Sub
#End Region

#Region "Construction - Destruction"

    ' *****************************************************************************
    ' Costructor
    ' *****************************************************************************
    Public Sub New(ByVal DBParams As DBParams)
        ' Hands the base class the table, the view, the ID column and the three columns IDPV,
        ' IDArt and Data, which CheckItem also treats as the row's key.
        MyBase.New(DBParams, _
            "Articolo_DateScadenza", "viewArticolo_DateScadenza", _
            "IDArtDataScadenza", _
            New String() {"IDPV", "IDArt", "Data"})
    End Sub

#End Region

End Class
