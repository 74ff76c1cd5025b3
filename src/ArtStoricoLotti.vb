Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared
Imports System.Data.SqlClient

''' <summary>
''' _MSSqlServer and _DBConn are not declared in this class, yet every query and stored-procedure
''' call goes through them. The constructor hands the base class the table, view and key names.
''' </summary>
Public Class ArtStoricoLotti
    Inherits AnagBaseItemWithInt64ID

#Region "    Structures"
    ''' <summary>
    ''' One lot record. The fields from ID to TimeStamp are written by AddItem and UpdItem. CodArt
    ''' and the Doc* fields are only filled by GetItem from the view, and neither write method sends
    ''' them.
    ''' </summary>
    Public Structure Lotto
        Public ID As Long
        Public IDArt As Integer
        Public CodTipoDoc As ArtStoricoLotti_TipoDoc
        Public IDDoc As Long
        Public Codice As String
        Public CodTipo As ArtStoricoLotti_Tipo
        Public Data As Date
        Public DataScadenza As Date
        Public CodBilancia As String
        Public ConservazioneATM As Boolean
        Public Nota As String
        Public TimeStamp As Object

        Public CodArt As String
        Public DocCodPV As String
        Public DocCodPV2 As String
        Public DocCodForn As String
        Public DocCodTipoDocAcq As Short
        Public DocCodRepartoProd As String
        Public DocCodMagazzinoProd As String
        Public DocCodOperatoreProd As String
        Public DocData As Date
        Public DocNumero As String


        ''' <summary>
        ''' CodTipo is not reset here, so it keeps the structure's zero value. Every date field uses
        ''' the same fixed placeholder date as its empty value.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDArt = -1
            CodTipoDoc = ArtStoricoLotti_TipoDoc.DocAcq
            IDDoc = -1
            Codice = String.Empty
            Data = #1/1/1900#
            DataScadenza = #1/1/1900#
            CodBilancia = String.Empty
            ConservazioneATM = False
            Nota = String.Empty
            TimeStamp = Nothing

            CodArt = String.Empty
            DocCodPV = String.Empty
            DocCodPV2 = String.Empty
            DocCodForn = String.Empty
            DocCodTipoDocAcq = -1
            DocCodRepartoProd = String.Empty
            DocCodMagazzinoProd = String.Empty
            DocCodOperatoreProd = String.Empty
            DocData = #1/1/1900#
            DocNumero = String.Empty
        End Sub
    End Structure
#End Region

#Region "    Funzioni Pubbliche"
    ''' <summary>
    ''' Finds a lot by code within one article, whatever the document. A Nothing Codice becomes an
    ''' empty string, and single quotes are doubled, so A'1 becomes A''1. TOP 1 without ORDER BY
    ''' leaves the choice among duplicate codes to the database. Returns -1 when there is no row or
    ''' the value is NULL.
    ''' </summary>
    Public Function GetItemID(ByVal Codice As String, ByVal IDArt As Integer) As Long
        Dim Query As String
        Query = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3} AND {4} = '{5}'",
                              "IDLotto", "Articolo_StoricoLotti",
                              "IDArt", IDArt,
                              "Codice", If(Codice, String.Empty).Replace("'", "''"))
        Dim Risultato As Object
        Risultato = _MSSqlServer.ExecuteScalar(Query, _DBConn)
        If Risultato IsNot Nothing AndAlso Not IsDBNull(Risultato) Then
            ' The Object result is converted implicitly to Long here.
            Return Risultato
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Narrower lookup that also matches the document type and the document ID. An empty or Nothing
    ''' Codice returns -1 without running any query.
    ''' </summary>
    Public Function GetItemID(ByVal Codice As String, ByVal IDArt As Integer, ByVal CodTipoDoc As ArtStoricoLotti_TipoDoc, ByVal IDDoc As Long) As Long

        If String.IsNullOrEmpty(Codice) Then Return -1

        Dim Query As String
        ' {5:D} writes the enum as its number, so a type whose value is 2 appears as "CodTipoDoc =
        ' 2".
        Query = String.Format("SELECT TOP 1 {0} FROM {1}",
                              "IDLotto", "Articolo_StoricoLotti") &
                String.Format(" WHERE {0} = {1} AND {2} = '{3}' AND {4} = {5:D} AND {6} = {7}",
                              "IDArt", IDArt,
                              "Codice", Codice.Replace("'", "''"),
                              "CodTipoDoc", CodTipoDoc,
                              "IDDoc", IDDoc)
        Dim Risultato As Object
        Risultato = _MSSqlServer.ExecuteScalar(Query, _DBConn)

        Dim IDLotto As Long = -1

        ' Only for transfer documents, a miss in the history table falls back to the
        ' transfer-lines view. That second query matches IDDocTrasfMerciTestata and the Lotto
        ' column instead of IDDoc and Codice. Every other document type returns -1 on a miss.
        If Risultato Is Nothing OrElse IsDBNull(Risultato) Then
            'Se non trovo il ellemento provo a cercare nei documenti di trasferimento se non trovo nulla esco da funzione
            If CodTipoDoc = ArtStoricoLotti_TipoDoc.DocTraf Then
                Query = String.Format("SELECT TOP 1 {0} FROM {1} ",
                                      "IDLotto", "viewDocTrasfMerciRighe") &
                        String.Format("WHERE {0} = {1} AND {2} = {3} AND {4} = '{5}'",
                                      "IDDocTrasfMerciTestata", IDDoc,
                                      "IDArt", IDArt,
                                      "Lotto", Codice.Replace("'", "''"))
                Risultato = _MSSqlServer.ExecuteScalar(Query, _DBConn)
                If Risultato IsNot Nothing AndAlso Not IsDBNull(Risultato) Then
                    IDLotto = Risultato
                End If
            End If
        Else
            IDLotto = Risultato
        End If

        Return IDLotto
    End Function

    Public Sub AddItem(ByRef Item As Lotto)

        Dim SP As Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc
        SP = New DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspInsLottoArt", "@TimeStampCol", "@IDLotto")

        With SP
            .ParamNames = {"@IDArt", "@CodTipoDoc", "@IDDoc", "@Codice",
                           "@CodTipo", "@Data", "@DataScadenza", "@CodBilancia",
                           "@FLConservazioneATM", "@Nota", "@TimeStampCol", "@IDLotto"}

            ' CodTipoDoc is sent as its numeric string, while CodTipo is passed as the enum value
            ' itself. ConservazioneATM is sent as @FLConservazioneATM.
            .ParamValues = {Item.IDArt, Item.CodTipoDoc.ToString("D"), Item.IDDoc, Item.Codice,
                            Item.CodTipo, Item.Data, Item.DataScadenza, Item.CodBilancia,
                            Item.ConservazioneATM, Item.Nota,
                            Nothing, -1}
        End With

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn, DB.SqlServer.MSSqlServer.ReturnValueType.NoValue, DB.SqlServer.MSSqlServer.TIMEOUT_SEC)
        Item.ID = SP.IDFieldValue
        Item.TimeStamp = SP.TimeStampFieldValue

        ' Logging runs only after ExecStoredProcedure has returned.
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Database, "ArtStoricoLotti AddItem", SP.ParamNames, SP.ParamValues)

    End Sub

    Public Sub UpdItem(ByRef Item As Lotto)
        Dim SP As Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc
        SP = New DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspUpdLottoArt", "@TimeStampCol")
        With SP
            .ParamNames = {"@IDLotto", "@IDArt", "@CodTipoDoc", "@IDDoc", "@Codice",
                           "@CodTipo", "@Data", "@DataScadenza", "@CodBilancia",
                           "@FLConservazioneATM", "@Nota",
                           "@OriginalTimeStampCol", "@TimeStampCol"}

            .ParamValues = {Item.ID, Item.IDArt, Item.CodTipoDoc.ToString("D"), Item.IDDoc, Item.Codice,
                            Item.CodTipo, Item.Data, Item.DataScadenza, Item.CodBilancia,
                            Item.ConservazioneATM, Item.Nota,
                            Item.TimeStamp, Nothing}
        End With

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn, DB.SqlServer.MSSqlServer.ReturnValueType.NoValue, DB.SqlServer.MSSqlServer.TIMEOUT_SEC)
        Item.TimeStamp = SP.TimeStampFieldValue
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Database, "ArtStoricoLotti AddItem", SP.ParamNames, SP.ParamValues)
    End Sub

    ''' <summary>
    ''' Deletes by ID and passes the item's current TimeStamp. No output parameter names are given
    ''' to the procedure here, so nothing is read back.
    ''' </summary>
    Public Sub DelItem(ByRef Item As Lotto)
        Dim SP As Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc
        SP = New DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspDelLottoArt")
        With SP
            .ParamNames = {"@IDLotto", "@TimeStampCol"}

            .ParamValues = {Item.ID, Item.TimeStamp}
        End With

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn, DB.SqlServer.MSSqlServer.ReturnValueType.NoValue, DB.SqlServer.MSSqlServer.TIMEOUT_SEC)
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Database, "ArtStoricoLotti AddItem", SP.ParamNames, SP.ParamValues)
    End Sub

    ''' <summary>
    ''' Reads one lot from the view. When no row matches, the result keeps its SetDefault values, so
    ''' ID = -1 means "not found".
    ''' </summary>
    Public Function GetItem(ByVal IDLotto As Long) As Lotto
        Dim Query As String
        Query = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                            "viewArticolo_StoricoLotti",
                            "IDLotto", IDLotto)

        Dim Risultato As SqlDataReader = _MSSqlServer.ExecuteReader(Query, _DBConn, CommandBehavior.SingleResult)
        Dim Ritorno As Lotto
        Ritorno.SetDefault()

        If Risultato.Read Then
            Ritorno.ID = Risultato("IDLotto")
            Ritorno.IDArt = Risultato("IDArt")
            Ritorno.CodTipoDoc = Risultato("CodTipoDoc")
            Ritorno.IDDoc = Risultato("IDDoc")
            ' Codice, CodBilancia and Nota are trimmed. Data, DataScadenza, DocCodTipoDocAcq and
            ' DocData are converted without a DBNull check, so the view must supply values for
            ' them.
            Ritorno.Codice = Risultato("Codice").ToString.Trim
            Ritorno.CodTipo = Risultato("CodTipo")
            Ritorno.Data = Risultato("Data")
            Ritorno.DataScadenza = Risultato("DataScadenza")
            Ritorno.CodBilancia = Risultato("CodBilancia").ToString.Trim
            Ritorno.ConservazioneATM = Risultato("FLConservazioneATM")
            Ritorno.Nota = Risultato("Nota").ToString.Trim
            Ritorno.TimeStamp = Risultato("TimeStampCol")

            ' These values exist only in the view, and they are not trimmed.
            Ritorno.CodArt = Risultato("CodArt").ToString
            Ritorno.DocCodPV = Risultato("DocCodPV").ToString
            Ritorno.DocCodPV2 = Risultato("DocCodPV2").ToString
            Ritorno.DocCodForn = Risultato("DocCodForn").ToString
            Ritorno.DocCodTipoDocAcq = Risultato("DocCodTipoDocAcq")
            Ritorno.DocCodRepartoProd = Risultato("DocCodRepartoProd").ToString
            Ritorno.DocCodMagazzinoProd = Risultato("DocCodMagazzinoProd").ToString
            Ritorno.DocCodOperatoreProd = Risultato("DocCodOperatoreProd").ToString
            Ritorno.DocData = Risultato("DocData")
            Ritorno.DocNumero = Risultato("DocNumero").ToString
        End If

        ' Closing the reader frees the connection for the next command.
        Risultato.Close()
        Return Ritorno
    End Function

    'Se Filtro Nothing torna tutti
    Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                             Optional ByVal Filter As String = Nothing,
                             Optional ByVal Sort As String = Nothing,
                             Optional ByVal DataTableName As String = Nothing) As DataTable

        ' Same query shape as the other list methods: a Sort of "Data DESC" appends " ORDER BY
        ' Data DESC", and Filter is added as raw SQL.
        Dim Query As String = String.Format("SELECT {0} FROM {1}",
                                            If(Fields Is Nothing OrElse Fields.Length = 0, "*", String.Join(",", Fields)),
                                            "viewArticolo_StoricoLotti")

        If Not String.IsNullOrEmpty(Filter) Then Query &= " WHERE " & Filter
        If Not String.IsNullOrEmpty(Sort) Then Query &= " ORDER BY " & Sort

        ' IDLotto is passed as the key column, and DataTableName is passed on as the table name.
        Dim Ritorno As DataTable = _MSSqlServer.GetDataTable(Query, _DBConn, "IDLotto", DB.SqlServer.MSSqlServer.TIMEOUT_SEC, DataTableName)
        ' QtaGiacenza is an expression column that the DataTable computes itself, e.g. QtaEntrata
        ' 10 and QtaUscita 3 give 7. It is added only when both source columns were selected, so a
        ' Fields list without them returns no QtaGiacenza.
        If Ritorno.Columns.Contains("QtaEntrata") AndAlso Ritorno.Columns.Contains("QtaUscita") Then
            Ritorno.Columns.Add(New DataColumn("QtaGiacenza", GetType(Decimal), String.Format("[{0}] - [{1}]", "QtaEntrata", "QtaUscita")))
        End If
        Return Ritorno

    End Function

#End Region

#Region "    Costructor"
    ''' <summary>
    ''' Passes the base table, the view, the ID column and the key-column array. The Int64 key
    ''' agrees with Lotto.ID being a Long.
    ''' </summary>
    Public Sub New(ByVal DBParams As Sydadex.DB.SqlServer.MSSqlServer.DBParams)
        MyBase.New(DBParams, "Articolo_StoricoLotti", "viewArticolo_StoricoLotti", "IDLotto", {"IDLotto"})
    End Sub
#End Region

End Class
