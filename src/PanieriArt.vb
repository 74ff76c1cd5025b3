' Reads and writes article baskets and the links between a basket and its articles in SQL Server.
' PanieriArt loads one basket row from a view by its integer ID. It adds, updates and deletes
' baskets through stored procedures. Its write methods take the structure ByRef, so the generated
' ID and refreshed timestamp reach the caller's copy, ready for the next update or delete.
' PanieriArtArt adds or deletes single basket–article pairs through stored procedures and logs
' each successful call, and it removes all links of a basket with one direct DELETE.
Imports System.Collections.ObjectModel
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

Public Class PanieriArt
    Inherits AnagBaseItemWithIntIDAndStrCode
    ''' <summary>
    ''' One basket row. An ID of -1 is what SetDefault leaves, and it stays -1 when GetItem finds no
    ''' row.
    ''' </summary>
    Public Structure PaniereArt
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public Nota As String
        ''' <summary>
        ''' Held as Object and sent back unchanged to the update and delete procedures.
        ''' </summary>
        Public TimeStamp As Object
        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure
	Public Enum CheckItemResult
		OK
		CodiceObbligatorio
		CodiceNonUnivoco
		DescrizioneObbligatoria
    End Enum

    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        MyBase.New(DBParams, "PaniereArt", "viewPaniereArt", "IDPaniereArt", "Codice", New String() {"IDPaniereArt"})
    End Sub

    Public Function GetItem(ByVal IDPaniereArt As Integer) As PaniereArt
        Dim SQL As String
        ' The ID is an Integer formatted into the SQL text, so only a number can appear in the
        ' filter.
        SQL = String.Format("SELECT * FROM {0} WHERE {1} = {2}", _
                            "viewPaniereArt", _
                            "IDPaniereArt", _
                            IDPaniereArt)
        ' SingleRow returns at most the first matching row.
        Dim DAReader As SqlClient.SqlDataReader = MyBase._MSSqlServer.ExecuteReader(SQL, MyBase._DBConn, CommandBehavior.SingleRow Or CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)
        Dim PaniereArt As New PaniereArt
        ' Defaults are set first, so a missing row gives ID -1 and empty strings instead of an
        ' exception: GetItem(999) with no such row returns ID -1.
        PaniereArt.SetDefault()
        If DAReader.Read Then
            PaniereArt.ID = DAReader("IDPaniereArt")
            PaniereArt.Codice = DAReader("Codice").ToString()
            PaniereArt.Descrizione = DAReader("Descrizione").ToString()
            PaniereArt.Nota = DAReader("Nota").ToString()
            PaniereArt.TimeStamp = DAReader("TimeStampCol")
        End If
        ' The reader is closed before returning because it holds the shared _DBConn, which needs
        ' it closed before later commands on that connection.
        DAReader.Close()
        Return PaniereArt
    End Function
    Public Sub AddItem(ByRef Item As PaniereArt)
        ' The second and third arguments name the output parameters that are read back below as
        ' TimeStampFieldValue and IDFieldValue.
        Dim SP As New MSSqlServer.SqlDBStoredProc("uspInsPaniereArt", "@TimeStampCol", "@IDPaniereArt")
        SP.ParamNames = New String() {"@Codice", _
                                      "@Descrizione", _
                                      "@Nota", _
                                      "@TimeStampCol", _
                                      "@IDPaniereArt"}
        ' Values match ParamNames by position, and the last two are placeholders for the output
        ' parameters.
        SP.ParamValues = New Object() {Item.Codice, _
                                       Item.Descrizione, _
                                       Item.Nota, _
                                       Nothing, _
                                       -1}
        MyBase._MSSqlServer.ExecStoredProcedure(SP, MyBase._DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)
        ' Item is a ByRef structure, so the caller's copy receives the new ID and timestamp.
        Item.ID = SP.IDFieldValue
        Item.TimeStamp = SP.TimeStampFieldValue
    End Sub
    Public Sub UpdItem(ByRef Item As PaniereArt)
        Dim SP As New MSSqlServer.SqlDBStoredProc("uspUpdPaniereArt", "@TimeStampCol", Nothing)
        SP.ParamNames = New String() {"@IDPaniereArt", _
                                      "@Codice", _
                                      "@Descrizione", _
                                      "@Nota", _
                                      "@OriginalTimeStampCol", _
                                      "@TimeStampCol"}
        ' Item.TimeStamp fills both @OriginalTimeStampCol and @TimeStampCol, and only
        ' @TimeStampCol is read back afterwards.
        SP.ParamValues = New Object() {Item.ID, _
                                       Item.Codice, _
                                       Item.Descrizione, _
                                       Item.Nota, _
                                       Item.TimeStamp, _
                                       Item.TimeStamp}
        MyBase._MSSqlServer.ExecStoredProcedure(SP, MyBase._DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)
        ' Refreshing the timestamp lets a later UpdItem or DelItem send the current value instead
        ' of the one first loaded.
        Item.TimeStamp = SP.TimeStampFieldValue
    End Sub
    Public Sub DelItem(ByRef Item As PaniereArt)
        Dim SP As New MSSqlServer.SqlDBStoredProc("uspDelPaniereArt", Nothing, Nothing)
        SP.ParamNames = New String() {"@IDPaniereArt", "@TimeStampCol"}
        ' Item is left unchanged after the delete.
        SP.ParamValues = New Object() {Item.ID, Item.TimeStamp}
        MyBase._MSSqlServer.ExecStoredProcedure(SP, MyBase._DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)
    End Sub
    ''' <summary>
    ''' Hides the base CheckItem and returns the first failing rule in order. For example, an empty
    ''' Codice with CodRequired False skips the first test but is still checked for uniqueness
    ''' together with Item.ID.
    ''' </summary>
    Public Shadows Function CheckItem(ByRef Item As PaniereArt, ByVal CodRequired As Boolean) As CheckItemResult
        If CodRequired AndAlso String.IsNullOrEmpty(Item.Codice) Then Return CheckItemResult.CodiceObbligatorio
        If Not MyBase.CheckUniqueItemCod(Item.Codice, Item.ID) Then Return CheckItemResult.CodiceNonUnivoco
        If String.IsNullOrEmpty(Item.Descrizione) Then Return CheckItemResult.DescrizioneObbligatoria
        Return CheckItemResult.OK
    End Function
End Class

Public Class PanieriArtArt
    Inherits AnagBase
    Public Structure PaniereArtArt
        Public IDPaniereArt As Integer
        Public IDArt As Integer
        Public Sub SetDefault()
            IDPaniereArt = -1
            IDArt = -1
        End Sub
    End Structure
    Public Sub New(ByVal DBParams As Sydadex.DB.SqlServer.MSSqlServer.DBParams)
        ' An empty key-column array is passed.
        MyBase.New(DBParams, "PaniereArt_Articoli", "viewPaniereArt_Articoli", New String() {})
    End Sub
    ''' <summary>
    ''' One structure is reused and both fields are overwritten on each pass. An empty collection
    ''' inserts nothing, and a failure partway through keeps the rows already inserted by this loop.
    ''' </summary>
    Public Sub AddItems(ByVal IDPaniereArt As Integer, ByVal IDArticoli As Collection(Of Integer))
        Dim PaniereArtArt As New PaniereArtArt
        For i As Integer = 0 To IDArticoli.Count - 1
            PaniereArtArt.IDPaniereArt = IDPaniereArt
            PaniereArtArt.IDArt = IDArticoli.Item(i)
            AddItem(PaniereArtArt)
        Next
    End Sub
    Public Sub AddItem(ByRef Item As PaniereArtArt)
        Dim SP As New MSSqlServer.SqlDBStoredProc("uspInsPaniereArtArt", Nothing, Nothing)
        SP.ParamNames = New String() {"@IDPaniereArt", _
                                      "@IDArt"}
        SP.ParamValues = New Object() {Item.IDPaniereArt, _
                                       Item.IDArt}
        MyBase._MSSqlServer.ExecStoredProcedure(SP, MyBase._DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)
        ' Logging happens after execution, so a call that throws is not logged.
        Log.WriteSPLog(Log.LevelType.Information, Log.LoggerType.None, "PanieriArtArt AddItem", SP.ParamNames, SP.ParamValues, Nothing)
    End Sub
    Public Sub DelItem(ByRef Item As PaniereArtArt)
        Dim SP As New MSSqlServer.SqlDBStoredProc("uspDelPaniereArtArt", Nothing, Nothing)
        SP.ParamNames = New String() {"@IDPaniereArt", _
                                      "@IDArt"}
        SP.ParamValues = New Object() {Item.IDPaniereArt, _
                                       Item.IDArt}
        MyBase._MSSqlServer.ExecStoredProcedure(SP, MyBase._DBConn, MSSqlServer.ReturnValueType.None, MSSqlServer.TIMEOUT_SEC)
        Log.WriteSPLog(Log.LevelType.Information, Log.LoggerType.None, "PanieriArtArt DelItem", SP.ParamNames, SP.ParamValues, Nothing)
    End Sub
    Public Sub ClearAll(ByVal IDPaniereArt As Integer)
        ' The links are deleted with direct SQL rather than a procedure, with a literal 30 instead
        ' of TIMEOUT_SEC, and this deletion is not logged.
        MyBase._MSSqlServer.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE {1} = {2}", _
                                                          "PaniereArt_Articoli", _
                                                          "IDPaniereArt", _
                                                         IDPaniereArt), MyBase._DBConn, 30)
    End Sub
End Class
