Partial Public Class ArtPrezziVendCluster

    ''' <summary>Column names of viewArticolo_PrezzoVendCluster that LogicaGestArt builds filters and sorts with.</summary>
    Public NotInheritable Class FieldNames
        Public Const IDClusterPrezzi As String = "IDClusterPrezzi"
        Public Const IDArt As String = "IDArt"
        Public Const Descrizione As String = "Descrizione"
    End Class

End Class
