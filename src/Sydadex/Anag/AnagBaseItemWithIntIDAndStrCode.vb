Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer

Namespace Global.Sydadex.Anag

    ''' <summary>Base of the master-data classes whose rows have an int ID and a unique text code.</summary>
    Public Class AnagBaseItemWithIntIDAndStrCode
        Inherits AnagBase

        Protected _IDFieldName As String
        Protected _CodeFieldName As String
        ''' <summary>The timeout, in seconds, of the subclasses' commands.</summary>
        Protected _DBCommandTimeout As Integer = MSSqlServer.TIMEOUT_SEC

        Public Sub New(ByVal DBParams As MSSqlServer.DBParams, ByVal TableName As String, ByVal ViewName As String,
                       ByVal IDFieldName As String, ByVal CodeFieldName As String, ByVal KeyFields As String())
            MyBase.New(DBParams, TableName, ViewName, KeyFields)
            _IDFieldName = IDFieldName
            _CodeFieldName = CodeFieldName
        End Sub

        ''' <summary>The ID of the row with that code, or -1 when there is none.</summary>
        Public Function GetItemID(ByVal Codice As String) As Integer
            Dim SQL As String = String.Format("SELECT {0} FROM {1} WHERE {2} = @Codice", _IDFieldName, _TableName, _CodeFieldName)
            Using Cmd As New SqlCommand(SQL, _DBConn) With {.CommandTimeout = _DBCommandTimeout}
                Cmd.Parameters.AddWithValue("@Codice", Codice)
                Dim ID As Object = Cmd.ExecuteScalar()
                Return If(ID Is Nothing OrElse IsDBNull(ID), -1, CInt(ID))
            End Using
        End Function

        ''' <summary>True when no row other than the one with that ID has that code.</summary>
        Public Function CheckUniqueItemCod(ByVal Codice As String, ByVal ID As Integer) As Boolean
            Dim SQL As String = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = @Codice AND {2} <> @ID", _TableName, _CodeFieldName, _IDFieldName)
            Using Cmd As New SqlCommand(SQL, _DBConn) With {.CommandTimeout = _DBCommandTimeout}
                Cmd.Parameters.AddWithValue("@Codice", If(Codice, String.Empty))
                Cmd.Parameters.AddWithValue("@ID", ID)
                Return CInt(Cmd.ExecuteScalar()) = 0
            End Using
        End Function

    End Class

End Namespace
