Imports Sydadex.Base.PaginatedList
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Base
Imports System.Data.SqlClient
Imports Sydadex.Shared

Public Class ArtTipiCodiceAlt
    Inherits AnagBaseItemWithIntIDAndStrCode

    ''' <summary>
    ''' In-memory copy of one alternate-code type row. TimeStamp carries the row version between
    ''' reads and writes.
    ''' </summary>
    Public Structure ArtTipoCodiceAlt
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public Nota As String
        Public TimeStamp As Object

        ''' <summary>
        ''' ID -1 marks an item not yet saved. CheckItem passes that ID to the uniqueness check
        ''' together with the code.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    Public Enum CheckItemResult As Integer
        OK = 0
        CodiceNonUnivoco = 1
        DescrizioneObbligatoria = 2
    End Enum

#Region " GET"
    ''' <summary>
    ''' Reads one row from the base table; when the ID is not found, the SetDefault state comes back
    ''' with ID -1. Text columns go through ToString, so DBNull becomes an empty string.
    ''' </summary>
    Public Function GetItem(ByVal IDArtTipoCodAlt As Integer) As ArtTipoCodiceAlt
        Dim SQLCmd As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                                             "Articolo_TipiCodiceAlt", "IDArtTipoCodAlt", IDArtTipoCodAlt)
        ' _DBConn belongs to the base class, which receives the connection parameters through the
        ' constructor.
        Dim rdr As SqlDataReader = New MSSqlServer().ExecuteReader(SQLCmd, _DBConn, CommandBehavior.SingleResult)
        GetItem = Nothing
        GetItem.SetDefault()

        If rdr.Read Then
            GetItem.ID = rdr.Item("IDArtTipoCodAlt")
            GetItem.Codice = rdr.Item("Codice").ToString
            GetItem.Descrizione = rdr.Item("Descrizione").ToString
            GetItem.Nota = rdr.Item("Nota").ToString
            GetItem.TimeStamp = rdr.Item("TimeStampCol")
        End If
        rdr.Close()
    End Function
#End Region

#Region " ADD"
    ''' <summary>
    ''' Inserts through a stored procedure and writes the generated ID and row version back into the
    ''' caller's ByRef structure.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArtTipoCodiceAlt)
        Dim sp As New SqlDBStoredProc("uspInsArtTipoCodiceAlt", "@TimeStampCol", "@IDArtTipoCodAlt")

        ' Names and values are paired by position. @TimeStampCol and @IDArtTipoCodAlt are the
        ' output slots read back after execution.
        sp.ParamNames = New String() {"@Codice",
                                      "@Descrizione",
                                      "@Nota",
                                      "@TimeStampCol",
                                      "@IDArtTipoCodAlt"}
        sp.ParamValues = New Object() {Item.Codice,
                                       Item.Descrizione,
                                       Item.Nota,
                                       Nothing,
                                       -1}

        Call New MSSqlServer().ExecStoredProcedure(sp, _DBConn)

        Item.ID = sp.IDFieldValue
        Item.TimeStamp = sp.TimeStampFieldValue

        ' Log
        Log.WriteSPLog(Log.LevelType.Information, Log.LoggerType.Application, "AddItem Tipi Codice Art. Alternativi", sp.ParamNames, sp.ParamValues, Nothing)
    End Sub
#End Region

#Region " UPD"
    Public Sub UpdItem(ByRef Item As ArtTipoCodiceAlt)
        Dim sp As New SqlDBStoredProc("uspUpdArtTipoCodiceAlt", "@TimeStampCol")

        sp.ParamNames = New String() {"@IDArtTipoCodAlt",
                                      "@Codice",
                                      "@Descrizione",
                                      "@Nota",
                                      "@OriginalTimeStampCol",
                                      "@TimeStampCol"}
        sp.ParamValues = New Object() {Item.ID,
                                       Item.Codice,
                                       Item.Descrizione,
                                       Item.Nota,
                                       Item.TimeStamp,
                                       Nothing}

        Call New MSSqlServer().ExecStoredProcedure(sp, _DBConn)

        Item.TimeStamp = sp.TimeStampFieldValue

        ' Log
        Log.WriteSPLog(Log.LevelType.Information, Log.LoggerType.Application, "UpdItem Tipi Codice Art. Alternativi", sp.ParamNames, sp.ParamValues, Nothing)
    End Sub
#End Region

#Region " DEL"
    ''' <summary>
    ''' Deletes by ID with the held row version. The log entry is written only after the stored
    ''' procedure call returns.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ArtTipoCodiceAlt)
        Dim sp As New SqlDBStoredProc("uspDelArtTipoCodiceAlt")

        sp.ParamNames = New String() {"@IDArtTipoCodAlt",
                                      "@TimeStampCol"}
        sp.ParamValues = New Object() {Item.ID,
                                       Item.TimeStamp}

        Call New MSSqlServer().ExecStoredProcedure(sp, _DBConn)

        ' Log
        Log.WriteSPLog(Log.LevelType.Information, Log.LoggerType.Application, "DelItem Tipi Codice Art. Alternativi", sp.ParamNames, sp.ParamValues, Nothing)
    End Sub
#End Region

#Region " CHECK"
    ''' <summary>
    ''' Code uniqueness is checked first through the base class. An item with a duplicate code and
    ''' an empty description therefore reports CodiceNonUnivoco.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ArtTipoCodiceAlt) As CheckItemResult
        If Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrEmpty(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        Else
            Return CheckItemResult.OK
        End If
    End Function
#End Region

#Region " Constructors/Finalizers"
    ''' <summary>
    ''' Passes the table, the view, the ID column and the code column to the base class, whose
    ''' inherited members such as CheckUniqueItemCod work from them.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParams)
        MyBase.New(DBParams, "Articolo_TipiCodiceAlt", "viewArticolo_TipiCodiceAlt", "IDArtTipoCodAlt", "Codice", New String() {"IDArtTipoCodAlt"})
    End Sub
#End Region

End Class
