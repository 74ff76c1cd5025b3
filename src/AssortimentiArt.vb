Imports Sydadex.Base.PaginatedList
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Base
Imports System.Data.SqlClient
Imports Sydadex.Shared

Public Class AssortimentiArt
    Inherits AnagBaseItemWithIntIDAndStrCode

    ''' <summary>
    ''' Mirrors one assortment row. NumArt and NumCliFatt come only from the view and are never sent
    ''' to the stored procedures.
    ''' </summary>
    Public Structure AssortimentoArt
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public Nota As String
        Public TimeStamp As Object
        Public NumArt As Integer
        Public NumCliFatt As Integer
        ''' <summary>
        ''' The two counts start at 0 rather than -1 because they are numbers of related rows, not
        ''' keys.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
            NumArt = 0          '-- This is a joined field
            NumCliFatt = 0      '-- This is a joined field
        End Sub
    End Structure

    Public Enum CheckItemResult As Integer
        OK = 0
        CodiceNonUnivoco = 1
        DescrizioneObbligatoria = 2
    End Enum

#Region " GET"
    ''' <summary>
    ''' Reads from the view so the two joined counts are filled as well. With no match, the result
    ''' keeps ID -1 from SetDefault.
    ''' </summary>
    Public Function GetItem(ByVal IDAssortimentoArt As Integer) As AssortimentoArt

        Dim SQLCmd As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", _
                                             "viewAssortimentoArt", "IDAssortimentoArt", IDAssortimentoArt)
        ' SingleRow asks the reader for the first row only, which fits a lookup by key.
        Dim rdr As SqlDataReader = New MSSqlServer().ExecuteReader(SQLCmd, _DBConn, CommandBehavior.SingleResult Or CommandBehavior.SingleRow)
        ' The implicit return variable starts as a default structure, and SetDefault then sets ID
        ' to -1 and the strings to empty.
        GetItem.SetDefault()

        If rdr.Read Then
            GetItem.ID = rdr.Item("IDAssortimentoArt")
            GetItem.Codice = rdr.Item("Codice").ToString
            GetItem.Descrizione = rdr.Item("Descrizione").ToString
            GetItem.Nota = rdr.Item("Nota").ToString
            GetItem.TimeStamp = rdr.Item("TimeStampCol")
            GetItem.NumArt = rdr.Item("NumArt")
            GetItem.NumCliFatt = rdr.Item("NumCliFatt")
        End If
        rdr.Close()

    End Function

#End Region

#Region " ADD"
    ''' <summary>
    ''' Inserts through a stored procedure, then copies the generated ID (converted to Integer) and
    ''' the new row version into the caller's structure.
    ''' </summary>
    Public Sub AddItem(ByRef Item As AssortimentoArt)
        Dim sp As New SqlDBStoredProc("uspInsAssortimentoArt", "@TimeStampCol", "@IDAssortimentoArt")

        sp.ParamNames = New String() {"@Codice",
                                      "@Descrizione",
                                      "@Nota",
                                      "@TimeStampCol",
                                      "@IDAssortimentoArt"}
        sp.ParamValues = New Object() {Item.Codice,
                                       Item.Descrizione,
                                       Item.Nota,
                                       Nothing,
                                       -1}
        Call New MSSqlServer().ExecStoredProcedure(sp, _DBConn)

        Item.ID = CType(sp.IDFieldValue, Integer)
        Item.TimeStamp = sp.TimeStampFieldValue
    End Sub
#End Region

#Region " UPD"
    Public Sub UpdItem(ByRef Item As AssortimentoArt)
        Dim sp As New SqlDBStoredProc("uspUpdAssortimentoArt", "@TimeStampCol")

        sp.ParamNames = New String() {"@IDAssortimentoArt",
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
                                       Item.TimeStamp}
        Call New MSSqlServer().ExecStoredProcedure(sp, _DBConn)

        Item.TimeStamp = sp.TimeStampFieldValue
    End Sub
#End Region

#Region " DEL"
    ''' <summary>
    ''' Deletes by ID, sending the row version held in Item.
    ''' </summary>
    Public Sub DelItem(ByRef Item As AssortimentoArt)
        Dim sp As New SqlDBStoredProc("uspDelAssortimentoArt")

        sp.ParamNames = New String() {"@IDAssortimentoArt",
                                      "@TimeStampCol"}
        sp.ParamValues = New Object() {Item.ID,
                                       Item.TimeStamp}
        Call New MSSqlServer().ExecStoredProcedure(sp, _DBConn)
    End Sub
#End Region

#Region " CHECK"
    ''' <summary>
    ''' The code is checked for uniqueness before the description, so only the first failing rule is
    ''' reported.
    ''' </summary>
    Public Function CheckItem(ByRef Item As AssortimentoArt) As CheckItemResult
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
    ''' Hands the table, view, ID column and code column to the base class for its shared lookups.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParams)
        MyBase.New(DBParams, "AssortimentoArt", "viewAssortimentoArt", "IDAssortimentoArt", "Codice", New String() {"IDAssortimentoArt"})
    End Sub
#End Region

End Class
