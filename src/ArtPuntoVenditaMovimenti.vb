Imports System.Data.SqlClient
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer

''' <summary>
''' Stores stock movements per article and store. The constructor opens a private connection that
''' every method shares, so instances must be disposed to close it.
''' </summary>
Public Class ArtPuntoVenditaMovimenti
    Implements IDisposable

#Region "Members"

    ''' <summary>
    ''' Opened once in the constructor and used by every method; Dispose sets it to Nothing.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

#End Region

#Region "Structures"
    ''' <summary>
    ''' One movement row. It has no surrogate key: ItemList passes IDPV, IDArt, CodTipo and Data as
    ''' the key columns of the returned table.
    ''' </summary>
    Public Structure ArtPuntoVenditaMovimento
        Public IDArt As Integer
        Public IDPV As Integer
        Public CodTipo As ArtPuntoVenditaMovimento_Tipo
        Public Data As DateTime
        Public Quantita As Decimal
        Public QtaMisura As Decimal
        Public ValAcq As Decimal
        Public ValVend As Decimal
        Public TimeStamp As Object

        ''' <summary>
        ''' Data defaults to 1 January 1900 and all amounts default to zero.
        ''' </summary>
        Public Sub SetDefault()
            IDArt = -1
            IDPV = -1
            CodTipo = ArtPuntoVenditaMovimento_Tipo.InventarioEntrata
            Data = New Date(1900, 1, 1)
            Quantita = 0
            QtaMisura = 0
            ValAcq = 0
            ValVend = 0
            TimeStamp = Nothing
        End Sub

    End Structure
#End Region

#Region "Methods"

    ''' <summary>
    ''' Inserts through uspInsArtPVMov. CodTipo is sent as its decimal code string, and only the new
    ''' row version is read back, into Item.TimeStamp.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArtPuntoVenditaMovimento)
        Dim MSSQL As MSSQLServer
        Dim SPDesc As New MSSQLServer.SqlDBStoredProc("uspInsArtPVMov", "@TimeStampCol", Nothing)

        SPDesc.ParamNames = {"@IDArt",
                             "@IDPV",
                             "@CodTipo",
                             "@Data",
                             "@Quantita",
                             "@QtaMisura",
                             "@ValAcq",
                             "@ValVend",
                             "@TimeStampCol"}

        SPDesc.ParamValues = {Item.IDArt,
                              Item.IDPV,
                              Item.CodTipo.ToString("D"),
                              Item.Data,
                              Item.Quantita,
                              Item.QtaMisura,
                              Item.ValAcq,
                              Item.ValVend,
                              Nothing}

        MSSQL = New MSSQLServer
        MSSQL.ExecStoredProcedure(SPDesc,
                                  _DBConn,
                                  MSSQLServer.ReturnValueType.NoReturnValue,
                                  MSSqlServer.TIMEOUT_SEC)

        Item.TimeStamp = SPDesc.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As ArtPuntoVenditaMovimento)
        Dim MSSQL As MSSQLServer
        Dim SPDesc As New MSSQLServer.SqlDBStoredProc("uspUpdArtPVMov", "@TimeStampCol", Nothing)

        SPDesc.ParamNames = {"@IDArt",
                             "@IDPV",
                             "@CodTipo",
                             "@Data",
                             "@Quantita",
                             "@QtaMisura",
                             "@ValAcq",
                             "@ValVend",
                             "@TimeStampCol"}

        SPDesc.ParamValues = {Item.IDArt,
                              Item.IDPV,
                              Item.CodTipo.ToString("D"),
                              Item.Data,
                              Item.Quantita,
                              Item.QtaMisura,
                              Item.ValAcq,
                              Item.ValVend,
                              Item.TimeStamp}

        MSSQL = New MSSQLServer
        MSSQL.ExecStoredProcedure(SPDesc, _DBConn, MSSQLServer.ReturnValueType.NoReturnValue, MSSqlServer.TIMEOUT_SEC)

        Item.TimeStamp = SPDesc.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Fields, Filter and Sort are spliced verbatim into SELECT, WHERE and ORDER BY. When Fields is
    ''' given it must include CodTipo, Quantita and QtaMisura, because the four computed columns
    ''' added below refer to them.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                              Optional ByVal Filter As String = Nothing,
                              Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQL As String
        Dim ExprField As String
        Dim NewField As DataColumn
        Dim Items As DataTable = Nothing
        Dim MSSQL As New MSSQLServer()

        SQL = String.Format("SELECT {0} FROM {1}",
                            If(Fields Is Nothing OrElse Fields.Length = 0, "*", String.Join(",", Fields)),
                            "viewArticolo_PuntoVendita_Movimenti")

        If Not String.IsNullOrEmpty(Filter) Then
            SQL &= " WHERE " & Filter
        End If
        If Not String.IsNullOrEmpty(Sort) Then
            SQL &= " ORDER BY " & Sort
        End If

        Items = MSSQL.GetDataTable(SQL, _DBConn, {"IDPV", "IDArt", "CodTipo", "Data"}, MSSqlServer.TIMEOUT_SEC, Nothing)

        ' QtaUscita keeps Quantita with its sign for codes 1, 5, 7, 8 and 11, and for codes 6 and
        ' 4 when the quantity is negative; otherwise it is 0. For example, CodTipo 6 with Quantita
        ' -3 gives -3, and CodTipo 1 with 5 gives 5.
        ExprField = String.Format("IIF({0} IN (1,5,7,8,11) OR ({1} = 6 And {2} < 0) OR ({3} = 4 AND {4} < 0), {5}, 0)",
                                   "CodTipo", "CodTipo", "Quantita", "CodTipo", "Quantita", "Quantita")

        NewField = New DataColumn("QtaUscita", GetType(System.Decimal), ExprField)
        Items.Columns.Add(NewField)

        ExprField = String.Format("IIF({0} IN (1,5,7,8,11) OR ({1} = 6 AND {2} < 0) OR ({3} = 4 AND {4} < 0), {5}, 0)",
                                   "CodTipo", "CodTipo", "QtaMisura", "CodTipo", "QtaMisura", "QtaMisura")

        NewField = New DataColumn("QtaMisuraUscita", GetType(System.Decimal), ExprField)
        Items.Columns.Add(NewField)
        ' QtaEntrata is the mirror case: code 2 always, and codes 6 and 4 only when positive. For
        ' example, CodTipo 4 with Quantita 2 gives 2 here and 0 in QtaUscita, while CodTipo 4 with
        ' 0 gives 0 in both.
        ExprField = String.Format("IIF({0} IN (2) OR ({1} = 6 AND {2} > 0) OR ({3} = 4 AND {4} > 0), {5}, 0)",
                                   "CodTipo", "CodTipo", "Quantita", "CodTipo", "Quantita", "Quantita")

        NewField = New DataColumn("QtaEntrata", GetType(System.Decimal), ExprField)
        Items.Columns.Add(NewField)

        ExprField = String.Format("IIF({0} IN (2) OR ({1} = 6 AND {2} > 0) OR ({3} = 4 AND {4} > 0), {5}, 0)",
                                   "CodTipo", "CodTipo", "QtaMisura", "CodTipo", "QtaMisura", "QtaMisura")

        NewField = New DataColumn("QtaMisuraEntrata", GetType(System.Decimal), ExprField)
        Items.Columns.Add(NewField)

        Return Items

    End Function

    Public Function ComputeQtaGiacenzaArt(IDArt As Integer,
                                          IDPV As Integer,
                                          Data As Date) As Integer

        Dim ReturnValue As Integer
        Dim MSSQL As New MSSQLServer
        ' The database function takes IDPV first, although this method's parameters put IDArt
        ' first. The format " yyyyMMdd" writes a space and then eight digits inside the quotes.
        Dim SQL As String = String.Format("SELECT dbo.ufnComputeQtaGiacenzaArticolo ({0}, {1}, '{2: yyyyMMdd}')",
                                          IDPV,
                                          IDArt,
                                          Data)

        ReturnValue = MSSQL.ExecuteScalar(SQL, _DBConn)

        ' The scalar is converted implicitly to Integer, which rounds half to even; for example,
        ' 2.5 becomes 2. ComputeQtaMisuraGiacenzaArt returns Decimal and so keeps the fraction.
        Return ReturnValue

    End Function

    Public Function ComputeQtaMisuraGiacenzaArt(IDArt As Integer,
                                                 IDPV As Integer,
                                                 Data As Date) As Decimal

        Dim ReturnValue As Decimal
        Dim MSSQL As New MSSQLServer
        ' Same argument order and date format as ComputeQtaGiacenzaArt, but it calls the QtaMisura
        ' function.
        Dim SQL As String = String.Format("SELECT dbo.ufnComputeQtaMisuraGiacenzaArticolo ({0}, {1}, '{2: yyyyMMdd}')",
                                          IDPV,
                                          IDArt,
                                          Data)

        ReturnValue = MSSQL.ExecuteScalar(SQL, _DBConn)

        Return ReturnValue

    End Function

#End Region

#Region "Constructors"

    Public Sub New(ByVal DBParams As MSSQLServer.DBParams)

        Dim MSSQL As MSSQLServer

        MSSQL = New MSSQLServer
        ' Every method on this instance uses this connection until Dispose.
        _DBConn = MSSQL.OpenDBConn(DBParams, 400, 120)

    End Sub

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes repeated Dispose calls do nothing. The connection is closed,
        ' disposed and cleared only when its state is Open.
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        ' No finalizer is declared in this class; the call tells the garbage collector not to run
        ' one for this object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
