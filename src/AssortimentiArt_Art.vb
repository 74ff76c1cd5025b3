Imports System.Collections.ObjectModel
Imports Sydadex.DB.SqlServer.MSSqlServer

''' <summary>
''' Links articles to an assortment in AssortimentoArt_Articoli using plain SQL statements run on
''' the inherited connection.
''' </summary>
Public Class AssortimentiArt_Art
    Inherits AnagBase

    '-- Table
    Public Const TableName As String = "AssortimentoArt_Articoli"
    '-- View
    Public Const ViewName As String = "viewAssortimentoArt_Articoli"

    '-- Fields
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_IDAssortimentoArt As String = "IDAssortimentoArt"
    Public Const TableField_CodArt As String = "CodArt"
    Public Const TableField_DescrArt As String = "DescrArt"
    Public Const TableField_CodRepartoCassa As String = "CodRepartoCassa"
    Public Const TableField_DescrRepartoCassa As String = "DescrRepartoCassa"
    Public Const TableField_CodCategoria As String = "CodCategoria"
    Public Const TableField_DescrCategoria As String = "DescrCategoria"
    Public Const TableField_CodClasse As String = "CodClasse"
    Public Const TableField_DescrClasse As String = "DescrClasse"
    Public Const TableField_CodSottoClasse As String = "CodSottoClasse"
    Public Const TableField_DescrSottoClasse As String = "DescrSottoClasse"

#Region " GET"
#End Region

#Region " ADD"
    ''' <summary>
    ''' The doubled braces survive the first Format as {0}. With IDAssortimentoArt 5 the template
    ''' becomes "INSERT INTO AssortimentoArt_Articoli (IDAssortimentoArt, IDArt) VALUES (5, {0})",
    ''' and IDs 12 and 40 then give two separate INSERT statements. An empty collection inserts
    ''' nothing.
    ''' </summary>
    Public Sub AddItems(ByVal IDAssortimentoArt As Integer, ByVal IDArticoli As Collection(Of Integer))
        Dim sqlIns As String = String.Format("INSERT INTO {0} ({1}, {2}) VALUES ({3}, {{0}})",
                                             New Object() {TableName, TableField_IDAssortimentoArt, TableField_IDArt, IDAssortimentoArt})

        For i = 0 To IDArticoli.Count - 1
            _MSSqlServer.ExecuteNonQuery(String.Format(sqlIns, IDArticoli.Item(i)), _DBConn, 30)
        Next
    End Sub
#End Region

#Region " UPD"
    '-- Nessuno ...
#End Region

#Region " DEL"
    ''' <summary>
    ''' Removes every article link of the assortment in one statement. Calling it before AddItems
    ''' replaces the whole set of links.
    ''' </summary>
    Public Sub ClearAll(ByVal IDAssortimentoArt As Integer)
        _MSSqlServer.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE {1} = {2}",
                                                   TableName, TableField_IDAssortimentoArt, IDAssortimentoArt),
                                     _DBConn, 30)
    End Sub
#End Region

#Region " Constructors/Finalizers"
    ''' <summary>
    ''' Builds the base class from the table and view names declared above.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParams)
        MyBase.New(DBParams, TableName, ViewName, New String() {})
    End Sub
#End Region

End Class
