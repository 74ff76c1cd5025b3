Imports System.Data.SqlClient

Namespace Global.Sydadex.DB.SqlServer

    ''' <summary>
    ''' ADO.NET helper over System.Data.SqlClient. It holds no connection: every call runs on the
    ''' open connection the caller passes (see OpenDBConn).
    ''' </summary>
    Public Class MSSqlServer

        ''' <summary>The command timeout, in seconds, of the calls that give none.</summary>
        Public Const TIMEOUT_SEC As Integer = 360

#Region "Nested types"

        ''' <summary>The connection settings a caller fills in.</summary>
        Public Class DBParams
            ''' <summary>The server as "host" or "host,port" (for example "127.0.0.1,14330").</summary>
            Public Server As String
            Public Database As String
            ''' <summary>SQL authentication.</summary>
            Public UserID As String
            Public Password As String
        End Class

        ''' <summary>What ExecStoredProcedure returns. Spellings that mean the same share a value.</summary>
        Public Enum ReturnValueType
            None = 0
            NoValue = 0
            NoReturnValue = 0
            IDValue = 1
            DataReader = 2
            SPDataReader = 2
        End Enum

        ''' <summary>
        ''' A stored procedure call: its name, the parameters (ParamNames and ParamValues matched by
        ''' position) and the names of its two output parameters, the row version (binary(8)) and
        ''' the ID (bigint). After the call their values are in TimeStampFieldValue and IDFieldValue.
        ''' </summary>
        Public Class SqlDBStoredProc

            Public ReadOnly Name As String
            Public ReadOnly TimeStampParamName As String
            Public ReadOnly IDParamName As String

            Public ParamNames As String()
            Public ParamValues As Object()

            Public IDFieldValue As Object
            Public TimeStampFieldValue As Object

            Public Sub New(ByVal Name As String, Optional ByVal TimeStampParamName As String = Nothing, Optional ByVal IDParamName As String = Nothing)
                Me.Name = Name
                Me.TimeStampParamName = TimeStampParamName
                Me.IDParamName = IDParamName
            End Sub

            ''' <summary>
            ''' The RPC command. Nothing goes to the server as NULL; an enum as its number. The
            ''' output parameters are InputOutput, so an Upd call's current row version reaches
            ''' the procedure too.
            ''' </summary>
            Friend Function CreateCommand(ByVal Conn As SqlConnection, ByVal Timeout As Integer) As SqlCommand
                Dim Cmd As New SqlCommand(Name, Conn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = Timeout}
                If ParamNames Is Nothing Then Return Cmd

                For i As Integer = 0 To ParamNames.Length - 1
                    Dim Value As Object = If(ParamValues IsNot Nothing AndAlso i < ParamValues.Length, ParamValues(i), Nothing)
                    Dim Param As SqlParameter

                    If String.Equals(ParamNames(i), TimeStampParamName, StringComparison.OrdinalIgnoreCase) Then
                        Param = New SqlParameter(ParamNames(i), SqlDbType.Binary, 8) With {.Direction = ParameterDirection.InputOutput}
                    ElseIf String.Equals(ParamNames(i), IDParamName, StringComparison.OrdinalIgnoreCase) Then
                        Param = New SqlParameter(ParamNames(i), SqlDbType.BigInt) With {.Direction = ParameterDirection.InputOutput}
                    Else
                        Param = New SqlParameter With {.ParameterName = ParamNames(i)}
                        If TypeOf Value Is [Enum] Then Value = Convert.ChangeType(Value, [Enum].GetUnderlyingType(Value.GetType()))
                    End If

                    Param.Value = If(Value, DBNull.Value)
                    Cmd.Parameters.Add(Param)
                Next

                Return Cmd
            End Function

            ''' <summary>Copies the output values (NULL as Nothing) after the call.</summary>
            Friend Sub ReadOutputValues(ByVal Cmd As SqlCommand)
                If TimeStampParamName IsNot Nothing AndAlso Cmd.Parameters.Contains(TimeStampParamName) Then
                    TimeStampFieldValue = OutputValue(Cmd.Parameters(TimeStampParamName))
                End If
                If IDParamName IsNot Nothing AndAlso Cmd.Parameters.Contains(IDParamName) Then
                    IDFieldValue = OutputValue(Cmd.Parameters(IDParamName))
                End If
            End Sub

            Private Shared Function OutputValue(ByVal Param As SqlParameter) As Object
                Return If(IsDBNull(Param.Value), Nothing, Param.Value)
            End Function

        End Class

#End Region

#Region "Connection"

        ''' <summary>
        ''' Opens a connection with SQL authentication and no TLS (Encrypt=False). MaxPoolSize is
        ''' the most pooled connections (callers pass 400), ConnectTimeout the seconds to wait
        ''' for the login (callers pass 120).
        ''' </summary>
        Public Function OpenDBConn(ByVal Params As DBParams, ByVal MaxPoolSize As Integer, ByVal ConnectTimeout As Integer) As SqlConnection
            Dim Builder As New SqlConnectionStringBuilder With {
                .DataSource = Params.Server,
                .InitialCatalog = Params.Database,
                .UserID = Params.UserID,
                .Password = Params.Password,
                .Encrypt = False,
                .MaxPoolSize = MaxPoolSize,
                .ConnectTimeout = ConnectTimeout
            }
            Dim Conn As New SqlConnection(Builder.ConnectionString)
            Conn.Open()
            Return Conn
        End Function

#End Region

#Region "Inline SQL"

        ''' <summary>The first column of the first row; Nothing when there is no row, DBNull for NULL.</summary>
        Public Function ExecuteScalar(ByVal SQL As String, ByVal Conn As SqlConnection) As Object
            Using Cmd As New SqlCommand(SQL, Conn)
                Return Cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>A reader on the caller's connection; the caller closes it.</summary>
        Public Function ExecuteReader(ByVal SQL As String, ByVal Conn As SqlConnection, ByVal Behavior As CommandBehavior,
                                      Optional ByVal Timeout As Integer = TIMEOUT_SEC) As SqlDataReader
            Dim Cmd As New SqlCommand(SQL, Conn) With {.CommandTimeout = Timeout}
            Return Cmd.ExecuteReader(Behavior)
        End Function

        Public Function ExecuteNonQuery(ByVal SQL As String, ByVal Conn As SqlConnection, ByVal Timeout As Integer) As Integer
            Using Cmd As New SqlCommand(SQL, Conn) With {.CommandTimeout = Timeout}
                Return Cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' The rows of a query in a DataTable of no DataSet, with the primary key from KeyFields (a
        ''' column name, an array of them, or Nothing for no key) when they identify the rows.
        ''' Columns stay writable.
        ''' </summary>
        Public Function GetDataTable(ByVal SQL As String, ByVal Conn As SqlConnection, Optional ByVal KeyFields As Object = Nothing,
                                     Optional ByVal Timeout As Integer = TIMEOUT_SEC, Optional ByVal TableName As String = Nothing) As DataTable
            Using Cmd As New SqlCommand(SQL, Conn) With {.CommandTimeout = Timeout}
                Return FillDataTable(Cmd, KeyFields, TableName)
            End Using
        End Function

        ''' <summary>The columns of a table or view, with no rows, and the primary key from KeyFields.</summary>
        Public Function GetTableSchema(ByVal ObjectName As String, ByVal Conn As SqlConnection, Optional ByVal KeyFields As String() = Nothing) As DataTable
            Return GetDataTable(String.Format("SELECT * FROM {0} WHERE 1 = 0", ObjectName), Conn, KeyFields)
        End Function

#End Region

#Region "Stored procedures"

        ''' <summary>
        ''' Runs a stored procedure. None: nothing is returned; IDValue: the ID output value;
        ''' DataReader: the open SqlDataReader (output values are not read then).
        ''' </summary>
        Public Function ExecStoredProcedure(ByVal SP As SqlDBStoredProc, ByVal Conn As SqlConnection,
                                            Optional ByVal RVType As ReturnValueType = ReturnValueType.None,
                                            Optional ByVal Timeout As Integer = TIMEOUT_SEC) As Object
            Dim Cmd As SqlCommand = SP.CreateCommand(Conn, Timeout)

            If RVType = ReturnValueType.DataReader Then Return Cmd.ExecuteReader()

            Using Cmd
                Cmd.ExecuteNonQuery()
                SP.ReadOutputValues(Cmd)
            End Using

            Return If(RVType = ReturnValueType.IDValue, SP.IDFieldValue, Nothing)
        End Function

        ''' <summary>
        ''' The first result set of a stored procedure, as GetDataTable gives a query's.
        ''' ReadOutputValues copies the output parameters into the SqlDBStoredProc after the fill.
        ''' </summary>
        Public Function GetDataTable(ByVal SP As SqlDBStoredProc, ByVal Conn As SqlConnection, Optional ByVal TableName As String = Nothing,
                                     Optional ByVal Timeout As Integer = TIMEOUT_SEC, Optional ByVal ReadOutputValues As Boolean = False,
                                     Optional ByVal KeyFields As Object = Nothing) As DataTable
            Using Cmd As SqlCommand = SP.CreateCommand(Conn, Timeout)
                Dim DT As DataTable = FillDataTable(Cmd, KeyFields, TableName)
                If ReadOutputValues Then SP.ReadOutputValues(Cmd)
                Return DT
            End Using
        End Function

#End Region

        Private Shared Function FillDataTable(ByVal Cmd As SqlCommand, ByVal KeyFields As Object, ByVal TableName As String) As DataTable
            Dim DT As New DataTable
            If Not String.IsNullOrEmpty(TableName) Then DT.TableName = TableName

            ' Fill without schema information: no ReadOnly, MaxLength or AutoIncrement column flags.
            Using DA As New SqlDataAdapter(Cmd)
                DA.Fill(DT)
            End Using

            Dim Keys As String() = If(TypeOf KeyFields Is String, New String() {CStr(KeyFields)}, CType(KeyFields, String()))
            ' The key fields become the primary key when they are all columns of the result and identify
            ' the rows: a field list may leave them out, a view may give several rows with the same key fields.
            If Keys IsNot Nothing AndAlso Keys.Length > 0 AndAlso Array.TrueForAll(Keys, AddressOf DT.Columns.Contains) AndAlso
               DT.DefaultView.ToTable(True, Keys).Rows.Count = DT.Rows.Count Then
                DT.PrimaryKey = Array.ConvertAll(Keys, Function(Key) DT.Columns(Key))
            End If

            Return DT
        End Function

    End Class

End Namespace
