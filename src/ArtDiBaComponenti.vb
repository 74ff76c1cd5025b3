Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Base
Imports System.Data.SqlClient
Imports Sydadex.Shared

Public Class ArtDiBaComponenti
    Implements IDisposable

#Region " Item Member"
    ''' <summary>
    ''' Holds one bill-of-materials component in memory. AddItem and UpdItem send only the fields
    ''' from ID to Nota and TimeStamp. Descrizione, CodTipo, DescrTipo, PercScarto and
    ''' IDUnitaMisuraRif are filled only by GetItem from the view and are never written back.
    ''' </summary>
    Public Structure ArticoloDistintaBaseComponente
        Public ID As Long
        Public IDArtDistintaBase As Integer
        Public IDCompDistintaBase As Integer
        Public NumRiga As Integer
        Public IDUnitaMisura As Integer
        Public Quantita As Decimal
        Public Costo As Decimal
        Public Fisso As Boolean
        Public Nota As String
        ''' <summary>
        ''' Opaque row-version value read from TimeStampCol. It must travel unchanged from GetItem
        ''' or AddItem to the next UpdItem or DelItem, which pass it back to the stored procedures.
        ''' </summary>
        Public TimeStamp As Object

        Public Descrizione As String
        Public CodTipo As Enumerati.ComponentiDiBa_Tipo
        Public DescrTipo As String
        Public PercScarto As Decimal
        Public IDUnitaMisuraRif As Integer
        ''' <summary>
        ''' Uses -1 as the "no ID" marker for every key field, which CheckItem and Item2DataRow test
        ''' for. Quantita, Costo and PercScarto become 0 and Fisso becomes False, since assigning
        ''' Nothing to a value type gives its default. Nota is not touched here.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDArtDistintaBase = -1
            IDCompDistintaBase = -1
            NumRiga = -1
            IDUnitaMisura = -1
            Quantita = Nothing
            Costo = Nothing
            Fisso = Nothing
            TimeStamp = Nothing

            Descrizione = String.Empty
            CodTipo = Enumerati.ComponentiDiBa_Tipo.NonDefinito
            DescrTipo = String.Empty
            PercScarto = Nothing
            IDUnitaMisuraRif = -1
        End Sub
    End Structure

    ''' <summary>
    ''' Returned by CheckItem, which reports only the first rule that fails.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK = 0
        IDComponenteDistintaBaseErrato = 1
        QuantitaObbligatoria = 2
    End Enum

#End Region

#Region " Const/Dim"
    ''' <summary>
    ''' Shared by every query and stored-procedure call in this class. The DBParams constructor or
    ''' InitDBConn opens it; after the parameterless constructor it stays Nothing until InitDBConn
    ''' runs.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing
#End Region

#Region " DBConn init"
    ''' <summary>
    ''' Opens the connection for an instance built with the parameterless constructor, using the
    ''' same arguments as the DBParams constructor. It must run before any other method here.
    ''' </summary>
    Public Sub InitDBConn(DBParams As DBParams)
        Dim db As New MSSqlServer
        _DBConn = db.OpenDBConn(DBParams, 400, 120)
    End Sub
#End Region

#Region " Multiple get"
    ''' <summary>
    ''' Filter and Sort are appended verbatim as SQL text after WHERE and ORDER BY. They must
    ''' therefore be valid SQL fragments over the columns of the base table, not the view.
    ''' </summary>
    Public Function GetItemIDs(Optional Filter As String = Nothing, Optional Sort As String = Nothing) As Long()

        Dim SQLcmd As String = String.Format("SELECT {0} FROM {1}", "IDArtDistinaBaseComp", "Articolo_DistintaBase_Componenti")

        If Not String.IsNullOrEmpty(Filter) Then SQLcmd &= " WHERE " & Filter
        If Not String.IsNullOrEmpty(Sort) Then SQLcmd &= " ORDER BY " & Sort

        ' Starts empty so that a query with no matching rows gives the caller a zero-length array
        ' rather than Nothing.
        Dim ItemIDs As Long() = {}

        Dim rdr As SqlDataReader = New MSSqlServer().ExecuteReader(SQLcmd, _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)

        While rdr.Read
            ' Grows the array by one slot per row, and the new last slot receives the ID. For
            ' three rows the upper bound goes -1, 0, 1, 2, and each growth copies the existing
            ' elements.
            ReDim Preserve ItemIDs(ItemIDs.GetUpperBound(0) + 1)
            ItemIDs(ItemIDs.GetUpperBound(0)) = CInt(rdr.Item("IDArtDistinaBaseComp"))
        End While
        rdr.Close()

        Return ItemIDs
    End Function
#End Region

#Region " Single get"
    ''' <summary>
    ''' Reads only the row-version column of one component, so a caller can compare it with the
    ''' TimeStamp it holds to see whether the row changed since it was read.
    ''' </summary>
    Public Function GetItemTimeStamp(ByVal IDArtDistinaBaseComp As Long) As Object

        Dim SQLcmd As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}",
                                             "TimeStampCol", "Articolo_DistintaBase_Componenti",
                                             "IDArtDistinaBaseComp", IDArtDistinaBaseComp)

        Dim Result As Object = New MSSqlServer().ExecuteScalar(SQLcmd, _DBConn)

        Return Result
    End Function

    ''' <summary>
    ''' Reads one component from the view, which adds descriptive and type columns to the table's
    ''' fields. When no row has the ID, the result stays in the SetDefault state, so ID = -1 tells
    ''' the caller nothing was found.
    ''' </summary>
    Public Function GetItem(ByVal IDArtDistinaBaseComp As Long) As ArticoloDistintaBaseComponente

        Dim SQLCmd = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                                   "viewArticolo_DistintaBase_Componenti", "IDArtDistinaBaseComp", IDArtDistinaBaseComp)

        Dim rdr As SqlDataReader = New MSSqlServer().ExecuteReader(SQLCmd, _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)

        ' Resets the implicit return variable to all defaults before SetDefault runs, which also
        ' leaves Nota as Nothing, a field SetDefault does not set.
        GetItem = Nothing

        GetItem.SetDefault()

        If rdr.Read Then
            ' Each column is converted implicitly to the field type, so a DBNull in a numeric or
            ' boolean column fails the conversion. Nota, Descrizione and DescrTipo go through
            ' ToString, which turns DBNull into an empty string.
            GetItem.ID = rdr.Item("IDArtDistinaBaseComp")
            GetItem.IDArtDistintaBase = rdr.Item("IDArtDistintaBase")
            GetItem.IDCompDistintaBase = rdr.Item("IDCompDistintaBase")
            GetItem.NumRiga = rdr.Item("NumRiga")
            GetItem.IDUnitaMisura = rdr.Item("IDUnitaMisura")
            GetItem.Quantita = rdr.Item("Quantita")
            GetItem.Costo = rdr.Item("Costo")
            GetItem.Fisso = rdr.Item("FLFisso")
            GetItem.Nota = rdr.Item("Nota").ToString
            GetItem.TimeStamp = rdr.Item("TimeStampCol")

            GetItem.Descrizione = rdr.Item("Descrizione").ToString
            GetItem.CodTipo = rdr.Item("CodTipo")
            GetItem.DescrTipo = rdr.Item("DescrTipo").ToString
            GetItem.PercScarto = rdr.Item("PercScarto")
            GetItem.IDUnitaMisuraRif = rdr.Item("IDUnitaMisuraRif")
        End If
        rdr.Close()
    End Function
#End Region

#Region " Single Add/Update/Delete"
    ''' <summary>
    ''' Inserts a new component through a stored procedure. Because Item is ByRef, the new key and
    ''' row version are written back into the caller's structure, which can then go straight to
    ''' UpdItem or DelItem.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArticoloDistintaBaseComponente)

        ' The second and third arguments name the output parameters whose values are read back
        ' afterwards as TimeStampFieldValue and IDFieldValue.
        Dim sp As New SqlDBStoredProc("uspInsArtDistintaBaseComp", "@TimeStampCol", "@IDArtDistintaBaseComp")

        ' ParamNames and ParamValues are paired by position, so both arrays must keep the same
        ' order and length. The last two values, Nothing and -1, are placeholders for the output
        ' parameters.
        sp.ParamNames = New String() {"@IDArtDistintaBase",
                                      "@IDCompDistintaBase",
                                      "@NumRiga",
                                      "@IDUnitaMisura",
                                      "@Quantita",
                                      "@Costo",
                                      "@FLFisso",
                                      "@Nota",
                                      "@TimeStampCol",
                                      "@IDArtDistintaBaseComp"}

        sp.ParamValues = New Object() {Item.IDArtDistintaBase,
                                       Item.IDCompDistintaBase,
                                       Item.NumRiga,
                                       Item.IDUnitaMisura,
                                       Item.Quantita,
                                       Item.Costo,
                                       Item.Fisso,
                                       Item.Nota,
                                       Nothing,
                                       -1}

        Call New MSSqlServer().ExecStoredProcedure(sp, _DBConn)

        Item.ID = CInt(sp.IDFieldValue)
        Item.TimeStamp = sp.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As ArticoloDistintaBaseComponente)

        Dim sp As New SqlDBStoredProc("uspUpdArtDistintaBaseComp", "@TimeStampCol")

        sp.ParamNames = New String() {"@IDArtDistintaBaseComp",
                                      "@IDArtDistintaBase",
                                      "@IDCompDistintaBase",
                                      "@NumRiga",
                                      "@IDUnitaMisura",
                                      "@Quantita",
                                      "@Costo",
                                      "@FLFisso",
                                      "@Nota",
                                      "@OriginalTimeStampCol",
                                      "@TimeStampCol"}
        sp.ParamValues = New Object() {Item.ID,
                                       Item.IDArtDistintaBase,
                                       Item.IDCompDistintaBase,
                                       Item.NumRiga,
                                       Item.IDUnitaMisura,
                                       Item.Quantita,
                                       Item.Costo,
                                       Item.Fisso,
                                       Item.Nota,
                                       Item.TimeStamp,
                                       Nothing}
        Call New MSSqlServer().ExecStoredProcedure(sp, _DBConn)

        ' Without this refresh, a second UpdItem or a DelItem on the same structure would send an
        ' outdated row version.
        Item.TimeStamp = sp.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Deletes by ID and sends the held row version along; Item itself is left unchanged.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ArticoloDistintaBaseComponente)

        Dim sp As New SqlDBStoredProc("uspDelArtDistintaBaseComp")

        sp.ParamNames = New String() {"@IDArtDistintaBaseComp",
                                      "@TimeStampCol"}
        sp.ParamValues = New Object() {Item.ID,
                                       Item.TimeStamp}
        Call New MSSqlServer().ExecStoredProcedure(sp, _DBConn)

    End Sub
#End Region

#Region " List"
    ''' <summary>
    ''' Returns rows from the view. Given Fields, they are joined with commas: {"NumRiga",
    ''' "Quantita"} builds "SELECT NumRiga,Quantita FROM viewArticolo_DistintaBase_Componenti". A
    ''' null or empty array selects every column.
    ''' </summary>
    Public Function ItemList(Optional Fields As String() = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable

        Dim SQLCmd = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length = 0 Then
            SQLCmd = String.Format(SQLCmd, "*",
                                   "viewArticolo_DistintaBase_Componenti")
        Else
            SQLCmd = String.Format(SQLCmd, String.Join(",", Fields),
                                   "viewArticolo_DistintaBase_Componenti")
        End If

        If Not String.IsNullOrEmpty(Filter) Then SQLCmd &= " WHERE " & Filter
        If Not String.IsNullOrEmpty(Sort) Then SQLCmd &= " ORDER BY " & Sort

        Return New MSSqlServer().GetDataTable(SQLCmd, _DBConn, "IDArtDistinaBaseComp", MSSqlServer.TIMEOUT_SEC)
    End Function

    ''' <summary>
    ''' Returns the column layout of the view, matching the rows that ItemList returns and
    ''' Item2DataRow fills.
    ''' </summary>
    Public Function ItemListSchema() As DataTable
        Return New MSSqlServer().GetTableSchema("viewArticolo_DistintaBase_Componenti", _DBConn)
    End Function
#End Region

#Region " Check"
    ''' <summary>
    ''' Rules are tested in order, so a component with IDCompDistintaBase -1 is rejected before its
    ''' quantity is looked at.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ArticoloDistintaBaseComponente) As CheckItemResult
        If Item.IDCompDistintaBase = -1 Then
            Return CheckItemResult.IDComponenteDistintaBaseErrato
        ElseIf Item.Quantita = Nothing Then
            Return CheckItemResult.QuantitaObbligatoria
        Else
            Return CheckItemResult.OK
        End If
    End Function
#End Region

#Region " Item2DataRow/DataRow2Item"
    ''' <summary>
    ''' Copies a structure into a row shaped like the view. It also fills SiglaUM with the unit
    ''' symbol looked up in UnitaMisura.
    ''' </summary>
    Public Sub Item2DataRow(ByVal Item As ArticoloDistintaBaseComponente, ByRef ItemRow As DataRow, ByRef UnitaMisura As DataTable)

        ItemRow.Item("IDArtDistinaBaseComp") = Item.ID
        ItemRow.Item("IDArtDistintaBase") = Item.IDArtDistintaBase
        ItemRow.Item("IDCompDistintaBase") = Item.IDCompDistintaBase
        ItemRow.Item("NumRiga") = Item.NumRiga
        ItemRow.Item("IDUnitaMisura") = Item.IDUnitaMisura
        ItemRow.Item("Quantita") = Item.Quantita
        ItemRow.Item("Costo") = Item.Costo
        ItemRow.Item("FLFisso") = Item.Fisso
        ItemRow.Item("Nota") = Item.Nota
        ' The row version is not carried into the row.
        ItemRow.Item("TimeStampCol") = Nothing

        ItemRow.Item("Descrizione") = Item.Descrizione
        ItemRow.Item("CodTipo") = Item.CodTipo
        ItemRow.Item("DescrTipo") = Item.DescrTipo
        ItemRow.Item("PercScarto") = Item.PercScarto

        ' When no unit is chosen, SiglaUM gets -1 instead of a symbol.
        If Item.IDUnitaMisura = -1 Then
            ItemRow.Item("SiglaUM") = -1
        Else
            ' Rows.Find needs UnitaMisura to have a primary key on the unit ID. If the ID is not
            ' in that table, Find returns Nothing and reading Sigla throws.
            ItemRow.Item("SiglaUM") = UnitaMisura.Rows.Find(Item.IDUnitaMisura).Item("Sigla").ToString
        End If
    End Sub

    ''' <summary>
    ''' Inverse of Item2DataRow for the editable table fields only. Descrizione, CodTipo, DescrTipo,
    ''' PercScarto, IDUnitaMisuraRif and TimeStamp keep their SetDefault values, so TimeStamp must
    ''' be set again before the result goes to UpdItem or DelItem.
    ''' </summary>
    Public Function DataRow2Item(ByVal ItemRow As DataRow) As ArticoloDistintaBaseComponente

        DataRow2Item.SetDefault()

        DataRow2Item.ID = ItemRow.Item("IDArtDistinaBaseComp")
        DataRow2Item.IDArtDistintaBase = ItemRow.Item("IDArtDistintaBase")
        DataRow2Item.IDCompDistintaBase = ItemRow.Item("IDCompDistintaBase")
        DataRow2Item.NumRiga = ItemRow.Item("NumRiga")
        DataRow2Item.IDUnitaMisura = ItemRow.Item("IDUnitaMisura")
        DataRow2Item.Quantita = ItemRow.Item("Quantita")
        DataRow2Item.Costo = ItemRow.Item("Costo")
        DataRow2Item.Fisso = ItemRow.Item("FLFisso")
        ' Trims surrounding spaces from the note, which GetItem does not do.
        DataRow2Item.Nota = ItemRow.Item("Nota").ToString.Trim
    End Function
#End Region

#Region " Count"
    ''' <summary>
    ''' Counts rows of the base table, not the view. With no Filter it counts every component;
    ''' otherwise the Filter text is appended unchanged.
    ''' </summary>
    Public Function Count(Optional Filter As String = Nothing) As Integer

        Dim SQLcmd As String = String.Format("SELECT COUNT(*) FROM {0}", "Articolo_DistintaBase_Componenti")

        If Not String.IsNullOrEmpty(Filter) Then SQLcmd &= " WHERE " & Filter

        Dim Tot As Integer = New MSSqlServer().ExecuteScalar(SQLcmd, _DBConn)

        Return Tot
    End Function
#End Region

#Region " Constructors/Destructors"
    ''' <summary>
    ''' Opens the shared connection during construction, so the instance is ready for queries at
    ''' once.
    ''' </summary>
    Public Sub New(DBParams As DBParams)
        MyBase.New()

        Dim db As New MSSqlServer

        _DBConn = db.OpenDBConn(DBParams, 400, 120)
    End Sub

    ''' <summary>
    ''' Leaves the connection unset, so InitDBConn must be called before use.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _DBConn = Nothing
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Runs the cleanup at most once. The connection is closed and released only when it is
        ' currently open, and the flag is set even when disposing is False.
        If Not Me.disposedValue Then
            If disposing Then
                If Not _DBConn Is Nothing Then
                    If _DBConn.State = ConnectionState.Open Then
                        _DBConn.Close()
                        _DBConn.Dispose()
                        _DBConn = Nothing
                    End If
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

#Region " Abstract/Override"

#End Region

End Class
