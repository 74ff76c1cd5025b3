Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer

''' <summary>
''' Reads the counters kept per article and sales point. The constructor hands the table, view, ID
''' column and the IDPV/IDArt key pair to the base class, which also supplies the _MSSqlServer and
''' _DBConn members used below.
''' </summary>
Public Class ArticoliPuntoVenditaContatori
    Inherits AnagBaseItemWithInt64ID

    ''' <summary>
    ''' One row of counters. Initial stock, purchased, sold and current stock each come as an
    ''' integer quantity (Qta), a decimal measured quantity (QtaMisura) and a decimal value (Val).
    ''' </summary>
    Structure ArticoloPuntoVenditaContatori
        Public ID As Long
        Public IDArt As Integer
        Public IDPV As Integer
        Public QtaGiacenzaIniziale As Integer
        Public QtaMisuraGiacenzaIniziale As Decimal
        Public ValGiacenzaIniziale As Decimal
        Public QtaAcquistato As Integer
        Public QtaMisuraAcquistato As Decimal
        Public ValAcquistato As Decimal
        Public QtaVenduto As Integer
        Public QtaMisuraVenduto As Decimal
        Public ValVenduto As Decimal
        Public QtaGiacenza As Integer
        Public QtaMisuraGiacenza As Decimal
        Public ValGiacenza As Decimal
        Public TimeStamp As Object
        Public Sub SetDefault()
            ID = -1
            IDArt = -1
            IDPV = -1
            QtaGiacenzaIniziale = 0
            QtaMisuraGiacenzaIniziale = 0D
            ValGiacenzaIniziale = 0D
            QtaAcquistato = 0
            QtaMisuraAcquistato = 0D
            ValAcquistato = 0D
            QtaVenduto = 0
            QtaMisuraVenduto = 0D
            ValVenduto = 0D
            QtaGiacenza = 0
            QtaMisuraGiacenza = 0D
            ValGiacenza = 0D
            TimeStamp = Nothing
        End Sub
    End Structure

#Region "Accesso ai dati"
#Region "Lettura dati strutturati"
    ''' <summary>
    ''' Looks up by the IDPV and IDArt pair rather than by IDArtPVContatori. With no matching row,
    ''' the result keeps ID, IDArt and IDPV at -1 and every counter at 0.
    ''' </summary>
    Public Function GetItem(IDPV As Integer, IDArt As Integer) As ArticoloPuntoVenditaContatori
        ' The view name is written out here and again in the constructor, so renaming the view
        ' means changing both.
        Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE IDPV = {1} AND IDArt = {2}", "viewArticolo_PuntoVendita_Contatori", IDPV, IDArt)
        Dim dbReader As SqlDataReader = _MSSqlServer.ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)
        Dim objItem As ArticoloPuntoVenditaContatori
        objItem.SetDefault()
        If dbReader.Read() Then
            With objItem
                .ID = dbReader.Item("IDArtPVContatori")
                .IDArt = dbReader.Item("IDArt")
                .IDPV = dbReader.Item("IDPV")
                .QtaGiacenzaIniziale = dbReader.Item("QtaGiacenzaIniziale")
                .QtaMisuraGiacenzaIniziale = dbReader.Item("QtaMisuraGiacenzaIniziale")
                .ValGiacenzaIniziale = dbReader.Item("ValGiacenzaIniziale")
                .QtaAcquistato = dbReader.Item("QtaAcquistato")
                .QtaMisuraAcquistato = dbReader.Item("QtaMisuraAcquistato")
                .ValAcquistato = dbReader.Item("ValAcquistato")
                .QtaVenduto = dbReader.Item("QtaVenduto")
                .QtaMisuraVenduto = dbReader.Item("QtaMisuraVenduto")
                .ValVenduto = dbReader.Item("ValVenduto")
                .QtaGiacenza = dbReader.Item("QtaGiacenza")
                .QtaMisuraGiacenza = dbReader.Item("QtaMisuraGiacenza")
                .ValGiacenza = dbReader.Item("ValGiacenza")
                ' Every column is converted implicitly, so a DBNull in any counter raises a
                ' conversion error instead of leaving the default 0.
                .TimeStamp = dbReader.Item("TimeStampCol")
            End With
        End If
        ' Closing the reader frees the connection for the next command issued through the base
        ' class.
        dbReader.Close()
        Return objItem
    End Function

#End Region
#End Region

#Region "Costruttori/distruttori"
    Public Sub New(DBParams As MSSqlServer.DBParams)
        ' The arguments are table, view, ID column and the key columns, in that order.
        MyBase.New(DBParams, "Articolo_PuntoVendita_Contatori", "viewArticolo_PuntoVendita_Contatori", "IDArtPVContatori", {"IDPV", "IDArt"})
    End Sub

#End Region

End Class
