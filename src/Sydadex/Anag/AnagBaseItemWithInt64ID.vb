Imports Sydadex.DB.SqlServer

Namespace Global.Sydadex.Anag

    ''' <summary>Base of the master-data classes whose rows have a bigint ID.</summary>
    Public Class AnagBaseItemWithInt64ID
        Inherits AnagBase

        ''' <summary>The timeout, in seconds, of the subclasses' stored procedure calls.</summary>
        Protected _DefTimeout As Integer = MSSqlServer.TIMEOUT_SEC

        Public Sub New(ByVal DBParams As MSSqlServer.DBParams, ByVal TableName As String, ByVal ViewName As String,
                       ByVal IDFieldName As String, ByVal KeyFields As String())
            MyBase.New(DBParams, TableName, ViewName, KeyFields)
        End Sub

    End Class

End Namespace
