Imports Sydadex.DB.SqlServer

''' <summary>
''' Each data-access method runs on _DBConn, which is owned by this instance. The parameterless
''' constructor leaves it Nothing, and in that case Dispose skips closing it.
''' </summary>
Public Class ArtPVHoReCaArtComposto
    Implements IDisposable

#Region "    Structures"
    ''' <summary>
    ''' One row linking an article at a point of sale to a component entity. IDPV, IDArt,
    ''' CodSottoMenu and NumRiga together form the key used by ItemList and GetItem. CodArt,
    ''' DescrArt and CodTipoVariante are used only by Item2DataRow; AddItem never sends them and
    ''' GetItem never reads them.
    ''' </summary>
    Public Structure ArtHoReCaArtComposto
        Public IDPV As Integer
        Public IDArt As Integer
        Public NumRiga As Integer
        Public CodTipoEntitaAnag As TipoEntitaAnag
        Public IDEntitaAnag As Integer
        Public CodSottoMenu As Byte
        ''' <summary>
        ''' Opaque value taken from the TimeStampCol column; it stays Nothing until GetItem or
        ''' AddItem fills it.
        ''' </summary>
        Public TimeStamp As Object

        Public CodArt As String
        Public DescrArt As String

        Public CodTipoVariante As Articoli.HoReCaTipoVar

        ''' <summary>
        ''' The -1 IDs let callers tell an unloaded or not-found item from a real one; NumRiga
        ''' starts at 1.
        ''' </summary>
        Public Sub SetDefault()
            IDPV = -1
            IDArt = -1
            NumRiga = 1
            CodTipoEntitaAnag = TipoEntitaAnag.Articolo
            IDEntitaAnag = -1
            CodSottoMenu = 0
            TimeStamp = Nothing
            CodArt = String.Empty
            DescrArt = String.Empty
            CodTipoVariante = Articoli.HoReCaTipoVar.Nessuno
        End Sub
    End Structure
#End Region

#Region "    Enumerations"
    ''' <summary>
    ''' Stored as the numeric code produced by ToString("D"), e.g. Variante is sent as "2", so these
    ''' numbers must match the Codice values in the lookup table read by Item2DataRow.
    ''' </summary>
    Public Enum TipoEntitaAnag
        Articolo = 1
        Variante = 2
        ScalaCoperto = 3
    End Enum
#End Region

#Region "    Funzioni Private"
#End Region

#Region "    Funzioni Pubbliche"

    ''' <summary>
    ''' Builds "SELECT cols FROM view" and then appends the clauses: Fields {"IDPV","IDArt"} with
    ''' Filter "IDPV = 3" gives "SELECT IDPV,IDArt FROM viewArticolo_PuntoVendita_HoReCaArtComposto
    ''' WHERE IDPV = 3". Filter and Sort are added as raw SQL text, so they must be valid clauses
    ''' using the view's column names.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                             Optional ByVal Filter As String = Nothing,
                             Optional ByVal Sort As String = Nothing) As DataTable

        Dim Query As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            Query = String.Format(Query, "*", "viewArticolo_PuntoVendita_HoReCaArtComposto")
        Else
            Query = String.Format(Query, String.Join(",", Fields), "viewArticolo_PuntoVendita_HoReCaArtComposto")
        End If

        If Not String.IsNullOrEmpty(Filter) Then Query &= " WHERE " & Filter
        If Not String.IsNullOrEmpty(Sort) Then Query &= " ORDER BY " & Sort

        Dim DB As New DB.SqlServer.MSSqlServer
        ' These four key columns match the WHERE clause in GetItem and are passed to GetDataTable
        ' as the table's key.
        Dim MyPrimaryKey() As String = {"IDPV", "IDArt", "CodSottoMenu", "NumRiga"}
        Return DB.GetDataTable(Query, _DBConn, MyPrimaryKey, MSSqlServer.TIMEOUT_SEC, Nothing)

    End Function

    Public Function GetItem(ByVal IDPV As Integer,
                            ByVal IDArt As Integer,
                            ByVal CodSottoMenu As Byte,
                            ByVal NumRiga As Integer) _
        As ArtHoReCaArtComposto
        ' The Integer and Byte arguments are formatted straight into the SQL text, so no quoting
        ' is involved.
        Dim Query As String = String.Format("SELECT * FROM {0} WHERE IDPV = {1} AND IDArt = {2} " &
                                            "AND CodSottoMenu = {3} AND NumRiga = {4}",
                                            "viewArticolo_PuntoVendita_HoReCaArtComposto", IDPV, IDArt, CodSottoMenu, NumRiga)

        Dim DB As New DB.SqlServer.MSSqlServer
        Dim Risultato As SqlClient.SqlDataReader = DB.ExecuteReader(Query, _DBConn,
                                                                    CommandBehavior.SingleResult,
                                                                    MSSqlServer.TIMEOUT_SEC)
        Dim ritorno As New ArtHoReCaArtComposto
        ritorno.SetDefault()

        ' When no row matches, the item keeps its SetDefault values, so IDPV = -1 signals "not
        ' found" to the caller.
        If Risultato.Read Then
            ritorno.IDPV = Risultato.Item("IDPV")
            ritorno.IDArt = Risultato.Item("IDArt")
            ritorno.NumRiga = Risultato.Item("NumRiga")
            ritorno.CodTipoEntitaAnag = Risultato.Item("CodTipoEntitaAnag")
            ritorno.IDEntitaAnag = Risultato.Item("IDEntitaAnag")
            ritorno.CodSottoMenu = Risultato.Item("CodSottoMenu")
            ritorno.TimeStamp = Risultato.Item("TimeStampCol")
        End If

        ' Closing the reader before returning lets the same connection run the next command.
        Risultato.Close()
        Return ritorno
    End Function

    Public Sub AddItem(ByRef Item As ArtHoReCaArtComposto)
        Dim SP As Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc
        SP = New DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspInsArtPVHoReCaArtComposto", "@TimeStampCol")
        With SP
            .ParamNames = {"@IDPV", "@IDArt", "@NumRiga", "@CodTipoEntitaAnag",
                           "@IDEntitaAnag", "@CodSottoMenu", "@TimeStampCol"}
            .ParamValues = {Item.IDPV, Item.IDArt, Item.NumRiga, Item.CodTipoEntitaAnag.ToString("D"),
                            Item.IDEntitaAnag, Item.CodSottoMenu, Nothing}
        End With
        Dim DB As New DB.SqlServer.MSSqlServer
        DB.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.NoValue, MSSqlServer.TIMEOUT_SEC)
        Item.TimeStamp = SP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Deletes every composition row of one article at one point of sale, whatever its CodSottoMenu
    ''' or NumRiga. It works on the base table rather than the view, and uses a fixed timeout of 30
    ''' instead of TIMEOUT_SEC.
    ''' </summary>
    Public Sub ClearAllRows(ByVal IDPV As Integer,
                            ByVal IDArt As Integer)
        Dim Query As String = String.Format("DELETE FROM {0} WHERE IDPV = {1} AND IDArt = {2}",
                                            "Articolo_PuntoVendita_HoReCaArtComposto", IDPV, IDArt)

        Dim DB As New DB.SqlServer.MSSqlServer
        DB.ExecuteNonQuery(Query, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Copies the item into a row shaped like ItemList's output. DescrTipoEntitaAnag is then built
    ''' from the two lookup tables, which are searched by their Codice column.
    ''' </summary>
    Public Sub Item2DataRow(ByVal Item As ArtHoReCaArtComposto,
                            ByRef ItemRow As DataRow,
                            ByVal HoReCaTipoEntitaAng As DataTable,
                            ByVal HoReCaTipoVar As DataTable)
        ItemRow("IDPV") = Item.IDPV
        ItemRow("IDArt") = Item.IDArt
        ItemRow("NumRiga") = Item.NumRiga
        ItemRow("CodTipoEntitaAnag") = Item.CodTipoEntitaAnag.ToString("D")
        ItemRow("IDEntitaAnag") = Item.IDEntitaAnag
        ItemRow("CodSottoMenu") = Item.CodSottoMenu
        ItemRow("CodArt") = Item.CodArt
        ItemRow("DescrArt") = Item.DescrArt

        ' For a Variante whose CodTipoVariante code is 1, the searches are "Codice = 2" and then
        ' "Codice = 1", giving a description of the form "A - B". If Select returns an empty
        ' array, the (0) index throws, so both tables must hold every code used.
        Dim SearchExpr As String = String.Concat("Codice", " = ", Item.CodTipoEntitaAnag.ToString("D"))
        ItemRow("DescrTipoEntitaAnag") = HoReCaTipoEntitaAng.Select(SearchExpr)(0).Item("Descrizione").ToString()
        If Item.CodTipoEntitaAnag = TipoEntitaAnag.Variante Then
            SearchExpr = String.Concat("Codice", " = ", Item.CodTipoVariante.ToString("D"))
            ItemRow("DescrTipoEntitaAnag") = ItemRow("DescrTipoEntitaAnag").ToString() & " - " & HoReCaTipoVar.Select(SearchExpr)(0).Item("Descrizione").ToString()
        End If
    End Sub

    ''' <summary>
    ''' Reverses Item2DataRow for the key and entity columns only. Values are converted directly, so
    ''' they must not be DBNull, and the description, CodArt and TimeStamp fields stay at their
    ''' defaults.
    ''' </summary>
    Public Function DataRow2Item(ByVal ItemRow As DataRow) As ArtHoReCaArtComposto
        Dim ritorno As New ArtHoReCaArtComposto
        ritorno.SetDefault()

        ritorno.IDPV = ItemRow("IDPV")
        ritorno.IDArt = ItemRow("IDArt")
        ritorno.NumRiga = ItemRow("NumRiga")
        ritorno.CodTipoEntitaAnag = ItemRow("CodTipoEntitaAnag")
        ritorno.IDEntitaAnag = ItemRow("IDEntitaAnag")
        ritorno.CodSottoMenu = ItemRow("CodSottoMenu")

        Return ritorno
    End Function

    ''' <summary>
    ''' Counts rows in the base table, not the view that ItemList reads, so Filter may refer only to
    ''' base-table columns. The scalar result is converted to Integer on return.
    ''' </summary>
    Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
        Dim Query As String = String.Format("SELECT COUNT(*) FROM {0}", "Articolo_PuntoVendita_HoReCaArtComposto")
        If Not String.IsNullOrEmpty(Filter) Then
            Query &= " WHERE " & Filter
        End If

        Dim DB As New DB.SqlServer.MSSqlServer
        Return DB.ExecuteScalar(Query, _DBConn)
    End Function

#End Region

#Region "    Costructor & Dispose"
    ''' <summary>
    ''' Owned by this instance and released only through Dispose.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing
    Public Sub New(ByVal DBParams As Sydadex.DB.SqlServer.MSSqlServer.DBParams)
        Dim _DB As New DB.SqlServer.MSSqlServer
        ' The connection is opened at construction and held for the object's whole lifetime.
        _DBConn = _DB.OpenDBConn(DBParams, 400, 120)
    End Sub
    ''' <summary>
    ''' Leaves _DBConn Nothing. Item2DataRow and DataRow2Item do not use the connection.
    ''' </summary>
    Public Sub New()
        _DBConn = Nothing
    End Sub
    'IDisposable
    Private disposedValue As Boolean = False        ' Per rilevare chiamate ridondanti a Dispose

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The connection is closed and disposed only when it is open. disposedValue is set on
        ' every call, so a second call does nothing more.
        If Not Me.disposedValue Then
            If disposing Then
                'dispose di risorse gestite chiamate in modo esplicito
                If _DBConn IsNot Nothing AndAlso _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If

            'dispose di risorse gestite chiamate in modo implicito
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
