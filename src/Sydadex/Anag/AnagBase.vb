Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer

Namespace Global.Sydadex.Anag

    ''' <summary>
    ''' Base of the master-data classes over one table and its view. The constructor opens the
    ''' connection that the subclass uses (_DBConn); Dispose closes it. The key fields are the
    ''' primary key of the lists, in the order given, when the lists hold them and they identify the rows.
    ''' </summary>
    Public Class AnagBase
        Implements IDisposable

        Protected _MSSqlServer As MSSqlServer
        Protected _DBConn As SqlConnection
        Protected _TableName As String
        Protected _ViewName As String
        Protected _KeyFields As String()

        Public Sub New(ByVal DBParams As MSSqlServer.DBParams, ByVal TableName As String, ByVal ViewName As String, ByVal KeyFields As String())
            _TableName = TableName
            _ViewName = ViewName
            _KeyFields = KeyFields
            _MSSqlServer = New MSSqlServer()
            _DBConn = _MSSqlServer.OpenDBConn(DBParams, 400, 120)
        End Sub

        ''' <summary>
        ''' The rows of the view: Fields (Nothing for all columns), Filter (a WHERE body) and Sort
        ''' (an ORDER BY body) as raw SQL. The key fields are the primary key when Fields holds them and they identify the rows.
        ''' </summary>
        Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing,
                                 Optional ByVal Sort As String = Nothing) As DataTable
            Dim SQL As String = String.Format("SELECT {0} FROM {1}", If(Fields Is Nothing OrElse Fields.Length = 0, "*", String.Join(", ", Fields)), _ViewName)
            If Not String.IsNullOrEmpty(Filter) Then SQL &= " WHERE " & Filter
            If Not String.IsNullOrEmpty(Sort) Then SQL &= " ORDER BY " & Sort
            Return _MSSqlServer.GetDataTable(SQL, _DBConn, _KeyFields, MSSqlServer.TIMEOUT_SEC)
        End Function

        ''' <summary>The number of rows of the table that match Filter (a WHERE body; Nothing for all).</summary>
        Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
            Dim SQL As String = "SELECT COUNT(*) FROM " & _TableName
            If Not String.IsNullOrEmpty(Filter) Then SQL &= " WHERE " & Filter
            Return CInt(_MSSqlServer.ExecuteScalar(SQL, _DBConn))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _DBConn IsNot Nothing Then
                _DBConn.Dispose()
                _DBConn = Nothing
            End If
        End Sub

    End Class

End Namespace
