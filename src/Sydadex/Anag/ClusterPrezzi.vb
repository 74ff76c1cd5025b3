Imports System.Collections.ObjectModel
Imports Sydadex.DB.SqlServer

Namespace Global.Sydadex.Anag

    ''' <summary>The price clusters (table ClusterPrezzi), as far as LogicaGestArt reads them.</summary>
    Public Class ClusterPrezzi
        Inherits AnagBase

        Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ClusterPrezzi", "ClusterPrezzi", {"IDClusterPrezzi"})
        End Sub

        ''' <summary>The IDs of the clusters that match Filter (a WHERE body; Nothing for all), in ID order.</summary>
        Public Function GetItemIDs(Optional ByVal Filter As String = Nothing) As Collection(Of Integer)
            Dim IDs As New Collection(Of Integer)
            Dim SQL As String = "SELECT IDClusterPrezzi FROM ClusterPrezzi"
            If Not String.IsNullOrEmpty(Filter) Then SQL &= " WHERE " & Filter
            SQL &= " ORDER BY IDClusterPrezzi"

            Using Rdr As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult)
                While Rdr.Read()
                    IDs.Add(CInt(Rdr(0)))
                End While
            End Using

            Return IDs
        End Function

    End Class

End Namespace
