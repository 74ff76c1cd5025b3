' Data access for supplier article codes and for their per-IDPV settings. ArticoliForn works on
' Fornitore_Articoli, where each row links a supplier and its own article code to an internal
' IDArt. ArticoliFornPV works on Fornitore_PuntoVendita_Articoli, whose rows hang off an IDArtForn
' and add ordering data for one IDPV. Lookups build SQL text and run it through _MSSqlServer and
' _DBConn from the base class. Reads go through views, and writes go through stored procedures
' that hand back the new key and the row timestamp. That timestamp must stay in the structure and
' be passed to the next update or delete, and -1 is the "none" value throughout.
Imports Sydadex.DB.SqlServer
Imports Sydadex.Base
Imports Sydadex.Shared

Public Class ArticoliForn
    Inherits AnagBaseItemWithInt64ID

#Region "Strutture"

    ''' <summary>
    ''' Result of CheckItem, which returns the first rule that fails in the order supplier, code,
    ''' then code uniqueness.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        FornitoreObbligatorio
        CodiceObbligatorio
        CodiceAssociatoAltroArticolo
        ArticoloGiaAssociato
    End Enum

    ''' <summary>
    ''' One Fornitore_Articoli row plus CodForn, DescrForn, CodArt and DescrArt, which only GetItem
    ''' fills from the view; AddItem and UpdItem never send those four. Because this is a value
    ''' type, the write methods take it ByRef so they can store the new ID and timestamp back into
    ''' the caller's copy.
    ''' </summary>
    Public Structure ArticoloForn
        Public ID As Long
        Public IDFornitore As Integer
        Public IDArt As Integer
        Public CodArtForn As String
        Public Descrizione As String
        Public NumRigaListino As Integer
        Public PezziCartone As Integer
        Public PalletNumImballiStrato As Short
        Public PalletNumImballi As Short
        Public PalletNumStrati As Short
        Public Attivo As Boolean
        Public Nota As String
        ''' <summary>
        ''' Row version read from TimeStampCol; UpdItem sends it as the original timestamp and
        ''' DelItem sends it alongside the ID, so it must come from the latest read or write of the
        ''' row.
        ''' </summary>
        Public TimeStamp As Object
        Public CodForn As String
        Public DescrForn As String
        Public CodArt As String
        Public DescrArt As String

        ''' <summary>
        ''' ID values of -1 mark a record that is unsaved or was not found; CheckItem treats
        ''' IDFornitore = -1 as no supplier, and PezziCartone starts at 1 rather than 0.
        ''' </summary>
        Public Sub SetDefault()
            Me.ID = -1
            Me.IDFornitore = -1
            Me.IDArt = -1
            Me.CodArtForn = String.Empty
            Me.Descrizione = String.Empty
            Me.NumRigaListino = 0
            Me.PezziCartone = 1
            Me.PalletNumImballiStrato = 0
            Me.PalletNumImballi = 0
            Me.PalletNumStrati = 0
            Me.Attivo = True
            Me.Nota = String.Empty
            Me.TimeStamp = Nothing
            Me.CodForn = String.Empty
            Me.DescrForn = String.Empty
            Me.CodArt = String.Empty
            Me.DescrArt = String.Empty
        End Sub
    End Structure

#End Region

#Region "Private"

    ''' <summary>
    ''' True when no other article of the same supplier already uses this code. It counts rows with
    ''' the same IDFornitore and trimmed code but a different IDArt. Example: code "A1" is stored
    ''' for supplier 5 on IDArt 10; checking IDArt 10 counts 0 and returns True, while IDArt 11
    ''' counts 1 and returns False. Only the argument is trimmed, and single quotes are doubled so
    ''' they stay inside the SQL string literal.
    ''' </summary>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal IDFornitore As Integer, IDArt As Integer) As Boolean
        Dim SQL As String
        SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = {2} AND {3} <> {4} AND {5} = '{6}'", _
             "Fornitore_Articoli", _
             "IDFornitore", IDFornitore, _
             "IDArt", IDArt, _
             "CodArtForn", Codice.Trim.Replace("'", "''"))

        Return CInt(_MSSqlServer.ExecuteScalar(SQL, _DBConn)) = 0
    End Function

#End Region

#Region "Public"

    ''' <summary>
    ''' Internal IDArt for a supplier's code, or -1 when the code is null or empty or no row
    ''' matches; the code is compared untrimmed, unlike in CheckUniqueItemCod.
    ''' </summary>
    Public Function GetItemIDArt(ByVal IDFornitore As Integer, ByVal CodArtForn As String) As Integer
        If String.IsNullOrEmpty(CodArtForn) Then Return -1

        Dim SQL As String
        SQL = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = '{5}'", "IDArt", "Fornitore_Articoli", "IDFornitore", IDFornitore, "CodArtForn", CodArtForn.Replace("'", "''"))

        Dim Val As Object
        Val = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
        Return If((Val Is Nothing OrElse IsDBNull(Val)), -1, CInt(Val))

    End Function

    ''' <summary>
    ''' Internal IDArt for a Fornitore_Articoli key, or -1 when the row is absent or the column is
    ''' NULL.
    ''' </summary>
    Public Function GetItemIDArt(ByVal IDArtForn As Int64) As Integer
        Dim SQL As String
        SQL = String.Format("SELECT {0} FROM {1} WHERE {2} = {3}", "IDArt", "Fornitore_Articoli", "IDArtForn", IDArtForn)

        Dim Val As Object
        Val = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
        If (Val Is Nothing OrElse IsDBNull(Val)) Then Return -1

        Return CInt(Val)
    End Function

    ''' <summary>
    ''' Same lookup as GetItemIDArt by supplier and code, but it returns the row key IDArtForn as a
    ''' Long, with -1 for empty code or no match.
    ''' </summary>
    Public Function GetItemID(ByVal IDFornitore As Integer, ByVal CodArtForn As String) As Long
        If String.IsNullOrEmpty(CodArtForn) Then Return -1

        Dim SQL As String
        SQL = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = '{5}'", "IDArtForn", "Fornitore_Articoli", "IDFornitore", IDFornitore, "CodArtForn", CodArtForn.Replace("'", "''"))

        Dim Val As Object
        Val = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
        Return If((Val Is Nothing OrElse IsDBNull(Val)), -1, CLng(Val))

    End Function

    Public Function GetLastItemID(ByVal IDPV As Integer, ByVal IDFornitore As Integer, ByVal IDArt As Integer) As Long
        Dim SQLSP As New MSSqlServer.SqlDBStoredProc("uspGetLastIDArtForn", , "@IDArtForn")

        SQLSP.ParamNames = New String() {"@IDPV", "@IDFornitore", "@IDArt", "@IDArtForn"}
        SQLSP.ParamValues = New Object() {IDPV, IDFornitore, IDArt, -1}
        _MSSqlServer.ExecStoredProcedure(SQLSP, _DBConn, MSSqlServer.ReturnValueType.IDValue, _DefTimeout)
        Return CInt(SQLSP.IDFieldValue)
    End Function

    ''' <summary>
    ''' Key of the newest row for an article, picked by the highest DataInserimento across all
    ''' suppliers, or -1 when the article has none.
    ''' </summary>
    Public Function GetLastItemID(ByVal IDArt As Integer) As Long

        Dim SQL As String
        SQL = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3} ORDER BY {4} DESC", _
             "IDArtForn", _
             "Fornitore_Articoli", _
             "IDArt", IDArt, _
             "DataInserimento")

        Dim Val As Object
        Val = _MSSqlServer.ExecuteScalar(SQL, _DBConn)

        If (Val Is Nothing OrElse IsDBNull(Val)) Then Return -1

        Return CLng(Val)

    End Function

    ''' <summary>
    ''' Supplier code for a key; If() turns a Nothing scalar into String.Empty, and a DBNull result
    ''' also gives an empty string through ToString.
    ''' </summary>
    Public Function GetItemCode(ByVal IDArtForn As Int64) As String

        Dim SQL As String
        SQL = String.Format("SELECT {0} FROM {1} WHERE {2} = {3}", _
             "CodArtForn", _
             "Fornitore_Articoli", _
             "IDArtForn", IDArtForn)

        Return If(_MSSqlServer.ExecuteScalar(SQL, _DBConn), String.Empty).ToString

    End Function

    ''' <summary>
    ''' Reads one row from the view by key. When nothing matches, the result keeps SetDefault
    ''' values, so callers test ID = -1 to spot a missing row. The reader is closed before the
    ''' structure is returned.
    ''' </summary>
    Public Function GetItem(ByVal IDArtForn As Int64) As ArticoloForn
        Dim SQLReader As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader( _
        String.Format("SELECT * FROM {0} WHERE IDArtForn = {1}", "viewFornitore_Articoli", IDArtForn), _
        _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)

        Dim ItemRes As New ArticoloForn
        ItemRes.SetDefault()

        If SQLReader.Read Then
            ItemRes.ID = CLng(SQLReader("IDArtForn"))
            ItemRes.IDFornitore = CInt(SQLReader("IDFornitore"))
            ItemRes.IDArt = CInt(SQLReader("IDArt"))
            ItemRes.CodArtForn = SQLReader("CodArtForn").ToString
            ItemRes.Descrizione = SQLReader("Descrizione").ToString
            ItemRes.NumRigaListino = CInt(SQLReader("NumRigaListino"))
            ItemRes.PezziCartone = CInt(SQLReader("PezziCartone"))
            ItemRes.PalletNumImballiStrato = CShort(SQLReader("PalletNumImballiStrato"))
            ItemRes.PalletNumImballi = CShort(SQLReader("PalletNumImballi"))
            ItemRes.PalletNumStrati = CShort(SQLReader("PalletNumStrati"))
            ItemRes.Attivo = CBool(SQLReader("FLAttivo"))
            ItemRes.Nota = SQLReader("Nota").ToString
            ' Kept as the raw provider object so it can be passed back unchanged as the original
            ' timestamp.
            ItemRes.TimeStamp = SQLReader("TimeStampCol")
            ItemRes.CodForn = SQLReader("CodForn").ToString
            ItemRes.DescrForn = SQLReader("DescrForn").ToString
            ItemRes.CodArt = SQLReader("CodArt").ToString
            ItemRes.DescrArt = SQLReader("DescrArt").ToString
        End If

        SQLReader.Close()

        Return ItemRes

    End Function

    Public Sub AddItem(ByRef Item As ArticoloForn)

        Dim SQLSP As New MSSqlServer.SqlDBStoredProc("uspInsFornArt", "@TimeStampCol", "@IDArtForn")

        SQLSP.ParamNames = New String() {"@IDFornitore", "@IDArt", "@CodArtForn", "@Descrizione", "@NumRigaListino", _
                                         "@PezziCartone", "@PalletNumImballiStrato", "@PalletNumImballi", "@PalletNumStrati", _
                                         "@FLAttivo", "@Nota", "@TimeStampCol", "@IDArtForn"}
        SQLSP.ParamValues = New Object() {Item.IDFornitore, Item.IDArt, Item.CodArtForn, Item.Descrizione, Item.NumRigaListino, _
                                         Item.PezziCartone, Item.PalletNumImballiStrato, Item.PalletNumImballi, Item.PalletNumStrati, _
                                         Item.Attivo, Item.Nota, Nothing, -1}
        _MSSqlServer.ExecStoredProcedure(SQLSP, _DBConn, MSSqlServer.ReturnValueType.IDValue, _DefTimeout)
        Item.ID = CInt(SQLSP.IDFieldValue)
        Item.TimeStamp = SQLSP.TimeStampFieldValue
        Log.WriteSPLog(Log.LevelType.Log, Log.LoggerType.File, MyClass.GetType.Name & " AddItem", SQLSP.ParamNames, SQLSP.ParamValues)
    End Sub

    Public Sub UpdItem(ByRef Item As ArticoloForn)

        Dim SQLSP As New MSSqlServer.SqlDBStoredProc("uspUpdFornArt", "@TimeStampCol")
        SQLSP.ParamNames = New String() {"@IDArtForn", "@IDFornitore", "@IDArt", "@CodArtForn", "@Descrizione", "@NumRigaListino", _
                                         "@PezziCartone", "@PalletNumImballiStrato", "@PalletNumImballi", "@PalletNumStrati", _
                                         "@FLAttivo", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        SQLSP.ParamValues = New Object() {Item.ID, Item.IDFornitore, Item.IDArt, Item.CodArtForn, Item.Descrizione, Item.NumRigaListino, _
                                         Item.PezziCartone, Item.PalletNumImballiStrato, Item.PalletNumImballi, Item.PalletNumStrati, _
                                         Item.Attivo, Item.Nota, Item.TimeStamp, Nothing}
        _MSSqlServer.ExecStoredProcedure(SQLSP, _DBConn, MSSqlServer.ReturnValueType.IDValue, _DefTimeout)
        Item.TimeStamp = SQLSP.TimeStampFieldValue
        Log.WriteSPLog(Log.LevelType.Log, Log.LoggerType.File, MyClass.GetType.Name & " UpdItem", SQLSP.ParamNames, SQLSP.ParamValues)
    End Sub

    ''' <summary>
    ''' Deletes by key together with the stored row version, then logs the parameters sent.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ArticoloForn)

        Dim SQLSP As New MSSqlServer.SqlDBStoredProc("uspDelFornArt")
        SQLSP.ParamNames = New String() {"@IDArtForn", "@TimeStampCol"}
        SQLSP.ParamValues = New Object() {Item.ID, Item.TimeStamp}
        _MSSqlServer.ExecStoredProcedure(SQLSP, _DBConn, MSSqlServer.ReturnValueType.IDValue, _DefTimeout)
        Log.WriteSPLog(Log.LevelType.Log, Log.LoggerType.File, MyClass.GetType.Name & " DelItem", SQLSP.ParamNames, SQLSP.ParamValues)
    End Sub

    ''' <summary>
    ''' Sets NumRigaListino to 0 on every article of one supplier in a single statement. It uses a
    ''' fixed 30-second timeout instead of _DefTimeout.
    ''' </summary>
    Public Sub ResetNumeroRigaListino(ByVal IDFornitore As Integer)
        _MSSqlServer.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = 0 WHERE {2} = {3}", "Fornitore_Articoli", "NumRigaListino", "IDFornitore", IDFornitore), _DBConn, 30)
        Log.WriteLog(Log.LevelType.Log, Log.LoggerType.File, String.Format("Reset Num Riga Listino IDFornitore {0}", IDFornitore))
    End Sub

    ''' <summary>
    ''' The empty-code test runs before the database query, so no query is made for an empty code. A
    ''' code of only spaces passes that test and is compared trimmed to an empty string.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ArticoloForn) As CheckItemResult
        If Item.IDFornitore = -1 Then Return CheckItemResult.FornitoreObbligatorio
        If String.IsNullOrEmpty(Item.CodArtForn) Then Return CheckItemResult.CodiceObbligatorio
        If Not CheckUniqueItemCod(Item.CodArtForn, Item.IDFornitore, Item.IDArt) Then Return CheckItemResult.CodiceAssociatoAltroArticolo
        Return CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Marks one row as exported by setting FLEsportato to 1.
    ''' </summary>
    Public Sub SetExportFlag(ByVal IDArtForn As Int64)
        _MSSqlServer.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = 1 WHERE {2} = {3}", "Fornitore_Articoli", "FLEsportato", "IDArtForn", IDArtForn), _DBConn, 30)
    End Sub
#End Region

#Region "Shared"

    ''' <summary>
    ''' Copies a structure into a row shaped like the view. FLEsportato is forced to False and
    ''' TimeStampCol to Nothing whatever the item holds. CodStatoArt gets the OK state as its
    ''' numeric text, because the "D" format writes an enum as its integer value.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As ArticoloForn, ByRef ItemRow As DataRow)
        ItemRow("IDArtForn") = Item.ID
        ItemRow("IDFornitore") = Item.IDFornitore
        ItemRow("IDArt") = Item.IDArt
        ItemRow("CodArtForn") = Item.CodArtForn
        ItemRow("Descrizione") = Item.Descrizione
        ItemRow("PezziCartone") = Item.PezziCartone
        ItemRow("PalletNumImballiStrato") = Item.PalletNumImballiStrato
        ItemRow("PalletNumImballi") = Item.PalletNumImballi
        ItemRow("PalletNumStrati") = Item.PalletNumStrati
        ItemRow("FLAttivo") = Item.Attivo
        ItemRow("FLEsportato") = False
        ItemRow("Nota") = Item.Nota
        ItemRow("TimeStampCol") = Nothing
        ItemRow("CodForn") = Item.CodForn
        ItemRow("DescrForn") = Item.DescrForn
        ItemRow("CodArt") = Item.CodArt
        ItemRow("DescrArt") = Item.DescrArt
        ItemRow("CodStatoArt") = Enumerati.Articolo_CodStato.OK.ToString("D")

    End Sub

    ''' <summary>
    ''' Builds a structure from a row. The ID comes from the row only when IDArtForn is -1;
    ''' otherwise the argument wins, so IDArtForn = 42 gives ID 42 whatever the row holds. Code,
    ''' description and note are trimmed, CodForn and DescrForn are not, and the fields not read
    ''' here keep their SetDefault values.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, ByVal IDArtForn As Int64) As ArticoloForn
        Dim ItemRes As New ArticoloForn
        ItemRes.SetDefault()
        If IDArtForn = -1 Then
            ItemRes.ID = CLng(ItemRow("IDArtForn"))
        Else
            ItemRes.ID = IDArtForn
        End If
        ItemRes.IDFornitore = CInt(ItemRow("IDFornitore"))
        ItemRes.IDArt = CInt(ItemRow("IDArt"))
        ItemRes.CodArtForn = ItemRow("CodArtForn").ToString.Trim
        ItemRes.Descrizione = ItemRow("Descrizione").ToString.Trim
        ItemRes.PezziCartone = CInt(ItemRow("PezziCartone"))
        ItemRes.PalletNumImballiStrato = CShort(ItemRow("PalletNumImballiStrato"))
        ItemRes.PalletNumImballi = CShort(ItemRow("PalletNumImballi"))
        ItemRes.PalletNumStrati = CShort(ItemRow("PalletNumStrati"))
        ItemRes.Attivo = CBool(ItemRow("FLAttivo"))
        ItemRes.Nota = ItemRow("Nota").ToString.Trim
        ItemRes.CodForn = ItemRow("CodForn").ToString
        ItemRes.DescrForn = ItemRow("DescrForn").ToString
        Return ItemRes
    End Function

#End Region

#Region "Costruttore"

    ''' <summary>
    ''' Gives the base class the table, the view used for reads and the key column IDArtForn.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        MyBase.New(DBParams, _
                   "Fornitore_Articoli", "viewFornitore_Articoli", "IDArtForn", _
                   New String() {"IDArtForn"})
    End Sub

#End Region

End Class

''' <summary>
''' Per-IDPV data for a supplier article: whether it can be ordered, its DataNPO and its supplier
''' deposit, each row tied to one IDArtForn.
''' </summary>
Public Class ArticoliFornPV
    Inherits AnagBaseItemWithInt64ID

#Region "Strutture"

    ''' <summary>
    ''' One Fornitore_PuntoVendita_Articoli row; the Cod and Descr fields are filled only by GetItem
    ''' from the view and are not sent by AddItem or UpdItem.
    ''' </summary>
    Public Structure ArticoloFornPV
        Public ID As Long
        Public IDArtForn As Long
        Public IDPV As Integer
        Public Ordinabile As Boolean
        Public DataNPO As Date
        Public IDDepositoForn As Integer
        Public TimeStamp As Object

        Public CodArtForn As String

        Public CodPV As String
        Public DescrPV As String
        Public CodArt As String
        Public DescrArt As String
        Public CodForn As String
        Public DescrForn As String
        Public CodDepositoForn As String
        Public DescrDepositoForn As String

        Public Sub SetDefault()
            Me.ID = -1
            Me.IDArtForn = -1
            Me.IDPV = -1
            Me.Ordinabile = False
            ' 1/1/1900 is the same default date used by SetInfoOrdinabilità when DataNPO is
            ' omitted.
            Me.DataNPO = #1/1/1900#
            Me.IDDepositoForn = -1
            Me.TimeStamp = Nothing

            Me.CodArtForn = String.Empty
            Me.CodArt = String.Empty
            Me.DescrArt = String.Empty
            Me.CodForn = String.Empty
            Me.DescrForn = String.Empty
            Me.CodPV = String.Empty
            Me.DescrPV = String.Empty
            Me.CodDepositoForn = String.Empty
            Me.DescrDepositoForn = String.Empty
        End Sub
    End Structure

#End Region

#Region "Public"

    ''' <summary>
    ''' Key of the row for one IDArtForn and IDPV pair. A missing row, NULL or any negative value
    ''' all come back as -1, so callers only need to test for -1.
    ''' </summary>
    Public Function GetItemID(ByVal IDArtForn As Long, ByVal IDPV As Integer) As Long
        Dim SQL As String
        SQL = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = {5}", _
             "IDArtFornPV", "Fornitore_PuntoVendita_Articoli", _
             "IDArtForn", IDArtForn, _
             "IDPV", IDPV)

        Dim Val As Object
        Val = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
        GetItemID = If((Val Is Nothing OrElse IsDBNull(Val)), -1, CLng(Val))
        If GetItemID < 0 Then GetItemID = -1
    End Function

    ''' <summary>
    ''' Reads one row from the view by key; with no match the SetDefault values come back, with ID
    ''' -1.
    ''' </summary>
    Public Function GetItem(ByVal IDArtFornPV As Long) As ArticoloFornPV
        Dim SQL As String
        SQL = String.Format("SELECT * FROM {0} WHERE {1} = {2}", _
             "viewFornitore_PuntoVendita_Articoli", _
             "IDArtFornPV", IDArtFornPV)

        Dim SQLReader As SqlClient.SqlDataReader
        SQLReader = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)

        Dim ItemRes As New ArticoloFornPV
        ItemRes.SetDefault()

        If SQLReader.Read Then
            ItemRes.ID = CLng(SQLReader("IDArtFornPV"))
            ItemRes.IDArtForn = CLng(SQLReader("IDArtForn"))
            ItemRes.IDPV = CInt(SQLReader("IDPV"))
            ItemRes.Ordinabile = CBool(SQLReader("FLOrdinabile"))
            ItemRes.DataNPO = CDate(SQLReader("DataNPO"))
            ItemRes.IDDepositoForn = CInt(SQLReader("IDDepositoForn"))
            ItemRes.TimeStamp = SQLReader("TimeStampCol")

            ItemRes.CodDepositoForn = SQLReader("CodDepositoForn").ToString
            ItemRes.DescrDepositoForn = SQLReader("DescrDepositoForn").ToString
            ItemRes.CodArtForn = SQLReader("CodArtForn").ToString
            ItemRes.CodArt = SQLReader("CodArt").ToString
            ItemRes.DescrArt = SQLReader("DescrArt").ToString
            ItemRes.CodForn = SQLReader("CodForn").ToString
            ItemRes.DescrForn = SQLReader("DescrForn").ToString
            ItemRes.CodPV = SQLReader("CodPV").ToString
            ItemRes.DescrPV = SQLReader("DescrPV").ToString
        End If

        SQLReader.Close()

        Return ItemRes

    End Function

    ''' <summary>
    ''' Resolves the pair to a key with GetItemID and loads it with the other overload. When the key
    ''' is -1 it returns default values without running the second query.
    ''' </summary>
    Public Function GetItem(ByVal IDArtForn As Long, ByVal IDPV As Integer) As ArticoloFornPV
        Dim IDArtFornPV As Long
        IDArtFornPV = GetItemID(IDArtForn, IDPV)

        Dim ItemRes As New ArticoloFornPV

        If IDArtFornPV = -1 Then
            ItemRes.SetDefault()
            Return ItemRes
        End If
        Return GetItem(IDArtFornPV)
    End Function

    Public Sub AddItem(ByRef Item As ArticoloFornPV)

        Dim SQLSP As New MSSqlServer.SqlDBStoredProc("uspInsArtFornPV", "@TimeStampCol", "@IDArtFornPV")

        SQLSP.ParamNames = New String() {"@IDArtForn", "@IDPV", "@FLOrdinabile", "@DataNPO", "@IDDepositoForn", "@TimeStampCol", "@IDArtFornPV"}
        SQLSP.ParamValues = New Object() {Item.IDArtForn, Item.IDPV, Item.Ordinabile, Item.DataNPO, Item.IDDepositoForn, Nothing, -1}
        _MSSqlServer.ExecStoredProcedure(SQLSP, _DBConn, MSSqlServer.ReturnValueType.IDValue, _DefTimeout)
        Item.ID = CInt(SQLSP.IDFieldValue)
        Item.TimeStamp = SQLSP.TimeStampFieldValue
        Log.WriteSPLog(Log.LevelType.Log, Log.LoggerType.File, MyClass.GetType.Name & " AddItem", SQLSP.ParamNames, SQLSP.ParamValues)
    End Sub

    ''' <summary>
    ''' Same optimistic-version scheme as ArticoliForn.UpdItem: the held TimeStamp goes out as the
    ''' original, and the returned one replaces it in Item.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As ArticoloFornPV)

        Dim SQLSP As New MSSqlServer.SqlDBStoredProc("uspUpdArtFornPV", "@TimeStampCol")
        SQLSP.ParamNames = New String() {"@IDArtFornPV", "@IDArtForn", "@IDPV", "@FLOrdinabile", "@DataNPO", "@IDDepositoForn", "@OriginalTimeStampCol", "@TimeStampCol"}
        SQLSP.ParamValues = New Object() {Item.ID, Item.IDArtForn, Item.IDPV, Item.Ordinabile, Item.DataNPO, Item.IDDepositoForn, Item.TimeStamp, Nothing}
        _MSSqlServer.ExecStoredProcedure(SQLSP, _DBConn, MSSqlServer.ReturnValueType.IDValue, _DefTimeout)
        Item.TimeStamp = SQLSP.TimeStampFieldValue
        Log.WriteSPLog(Log.LevelType.Log, Log.LoggerType.File, MyClass.GetType.Name & " UpdItem", SQLSP.ParamNames, SQLSP.ParamValues)
    End Sub

    ''' <summary>
    ''' Clears FLOrdinabile for one IDPV on every article of the given supplier. The subquery
    ''' collects that supplier's IDArtForn keys from Fornitore_Articoli, and rows of other IDPV
    ''' values are left untouched.
    ''' </summary>
    Public Sub ResetOrdinabilita(ByVal IDFornitore As Integer, ByVal IDPV As Integer)

        Dim SQL As String
        SQL = String.Format("UPDATE {0} SET {1} = 0 ", "Fornitore_PuntoVendita_Articoli", "FLOrdinabile") & _
              String.Format("WHERE {0} IN (SELECT {1} FROM {2} WHERE {3} = {4}) AND {5} = {6}", _
                         "IDArtForn", _
                         "IDArtForn", "Fornitore_Articoli", _
                         "IDFornitore", IDFornitore, _
                         "IDPV", IDPV)
        _MSSqlServer.ExecuteNonQuery(SQL, _DBConn, 30)
        Log.WriteLog(Log.LevelType.Log, Log.LoggerType.File, String.Format("Reset Ordinabilità Articoli IDFornitore: {0} IDPV: {1}", IDFornitore, IDPV))
    End Sub

    ''' <summary>
    ''' Sets ordering data for one article and IDPV through a stored procedure and does not return
    ''' any key. The log line prints DataNPO as dd/MM/yyyy, so the default shows as 01/01/1900.
    ''' </summary>
    Public Sub SetInfoOrdinabilità(ByVal IDArtForn As Long, ByVal IDPV As Integer, ByVal FLOrdinabile As Boolean, Optional ByVal DataNPO As Date = #1/1/1900#)
        Dim SQLSP As New MSSqlServer.SqlDBStoredProc("uspSetInfoOrdiniabilitaArtForn")

        SQLSP.ParamNames = New String() {"@IDArtForn", "@IDPV", "@FLOrdinabile", "@DataNPO"}
        SQLSP.ParamValues = New Object() {IDArtForn, IDPV, FLOrdinabile, DataNPO}

        _MSSqlServer.ExecStoredProcedure(SQLSP, _DBConn, MSSqlServer.ReturnValueType.IDValue, _DefTimeout)

        Log.WriteLog(Log.LevelType.Log, Log.LoggerType.File, String.Format("Set Info Ordinabilità IDArtForn: {0} IDPV: {1} FLOrdinabile: {2} DataNPO: {3:dd/MM/yyyy}", IDArtForn, IDPV, FLOrdinabile, DataNPO))
    End Sub

#End Region

#Region "Costruttore"

    ''' <summary>
    ''' Gives the base class the table, the view used for reads and the key column IDArtFornPV.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        MyBase.New(DBParams, _
                   "Fornitore_PuntoVendita_Articoli", "viewFornitore_PuntoVendita_Articoli", "IDArtFornPV", _
                   New String() {"IDArtFornPV"})
    End Sub

#End Region

End Class
