' Queues articles for shelf and product label printing, and clears those requests again, by
' writing print-request columns on the Articolo and Articolo_CodiciCassa tables. Queueing goes
' through stored procedures that receive the article, the label count and, for shelf labels, a set
' of Boolean reasons. Each of these procedure calls is logged with its parameter names and values.
' Count and layout changes are direct UPDATE statements; two of them switch to the cash-code table
' when an IDArtCodCassa other than -1 is given, and separate reset methods clear the shelf,
' product and cash-code columns. The constants name the view's columns and their grid captions,
' and ItemListOfferta returns report rows for a set of offers.
Imports System.Data
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared

Public Class ArtEtichetteCodaStampa
    Inherits AnagBase

#Region "Const"

    ''' <summary>
    ''' The constructor also passes this same name twice to the base class.
    ''' </summary>
    Public Const ViewName As String = "viewArticolo_Etichette_CodaStampa"

#Region "Database Table Field"

    ''' <summary>
    ''' Column names of the view. TableField_NumEtichetteStampare,
    ''' TableField_IDLayoutEtichettaStampare, TableField_IDArt and TableField_IDArtCodCassa also
    ''' serve as column names in the UPDATE statements below, so changing one of them changes those
    ''' queries too.
    ''' </summary>
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_IDArtCodCassa As String = "IDArtCodCassa"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_CodCategoria As String = "CodCategoria"
    Public Const TableField_CodClasse As String = "CodClasse"
    Public Const TableField_CodSottoClasse As String = "CodSottoClasse"
    Public Const TableField_CodRepartoCassa As String = "CodRepartoCassa"
    Public Const TableField_DescrCategoria As String = "DescrCategoria"
    Public Const TableField_DescrClasse As String = "DescrClasse"
    Public Const TableField_DescrSottoClasse As String = "DescrSottoClasse"
    Public Const TableField_DescrRepartoCassa As String = "DescrRepartoCassa"
    Public Const TableField_NumEtichetteStampare As String = "NumEtichetteStampare"
    Public Const TableField_CodCausaleEtichetteStampare As String = "CodCausaleEtichetteStampare"
    Public Const TableField_EtichetteCodTerm As String = "EtichetteCodTerm"
    Public Const TableField_OrdEtichetteFlussoTerm As String = "OrdEtichetteFlussoTerm"
    Public Const TableField_FLInOfferta As String = "FLInOfferta"
    Public Const TableField_IDLayoutEtichettaStampare As String = "IDLayoutEtichettaStampare"
    Public Const TableField_CodTipoLayoutEtichettaStampare As String = "CodTipoLayoutEtichettaStampare"
    Public Const TableField_CodLayoutEtichettaStampare As String = "CodLayoutEtichettaStampare"
    Public Const TableField_DescrLayoutEtichettaStampare As String = "DescrLayoutEtichettaStampare"
    Public Const TableField_FLEtichettaCodiceCassa As String = "FLEtichettaCodiceCassa"
    Public Const TableField_FLEtichettaProdotto As String = "FLEtichettaProdotto"
    Public Const TableField_IDOffertaDettaglio As String = "IDOffertaDettaglio"
    Public Const TableField_IDArtCodBilancia As String = "IDArtCodBilancia"
    Public Const TableField_PrezzoVendIvato As String = "PrezzoVendIvato"
    Public Const TableField_DescrCausaleEtichetteStampare As String = "DescrCausaleEtichetteStampare"

#End Region

#Region "DataView Fields Caption"

    ''' <summary>
    ''' Grid captions for the matching TableField columns. The captions built with ControlChars.CrLf
    ''' put the header on two lines; for example, "Codice" appears above "Reparto Cassa".
    ''' </summary>
    Public Const CaptionField_Codice As String = "Codice"
    Public Const CaptionField_Descrizione As String = "Descrizione"
    Public Const CaptionField_EtichetteCodTerm As String = "Cod. Term."
    Public Const CaptionField_CodRepartoCassa As String = "Codice" & ControlChars.CrLf & "Reparto Cassa"
    Public Const CaptionField_CodCategoria As String = "Codice" & ControlChars.CrLf & "Categoria"
    Public Const CaptionField_CodClasse As String = "Codice" & ControlChars.CrLf & "Classe"
    Public Const CaptionField_CodSottoClasse As String = "Codice" & ControlChars.CrLf & "Sotto Classe"
    Public Const CaptionField_DescrCategoria As String = "Categoria"
    Public Const CaptionField_DescrClasse As String = "Classe"
    Public Const CaptionField_DescrSottoClasse As String = "Sotto Classe"
    Public Const CaptionField_DescrRepartoCassa As String = "Reparto Cassa"
    Public Const CaptionField_NumEtichetteStampare As String = "Numumero" & ControlChars.CrLf & "Etichette"
    Public Const CaptionField_DescrLayoutEtichettaStampare As String = "Layout"
    Public Const CaptionField_FLInOfferta As String = "In Offerta"
    Public Const CaptionField_FLEtichettaCodiceCassa As String = "Eichetta" & ControlChars.CrLf & "Codice Cassa"
    Public Const CaptionField_PrezzoVendIvato As String = "Prezzo" & ControlChars.CrLf & "Vend."
    Public Const CaptionField_DescrCausaleEtichetteStampare As String = "Causale Stampa"

#End Region

#End Region

#Region "Enums"

    ''' <summary>
    ''' Two label kinds, matching the Scaffale and Prodotto variants of the queue and reset methods
    ''' below.
    ''' </summary>
    Public Enum TipoEtichetta
        Scaffale
        Prodotto
    End Enum

#End Region

#Region "Methods"

    ''' <summary>
    ''' Queues shelf labels for one article. Every Boolean reason defaults to False and NumEtichette
    ''' defaults to 0, so a call with only IDArt sends all reasons off. What happens with those
    ''' values is decided by the stored procedure.
    ''' </summary>
    Public Sub SetFlagEtichettaScaffale(ByVal IDArt As Integer, _
                                        Optional ByVal NumEtichette As Integer = 0, _
                                        Optional ByVal ArtNuovo As Boolean = False, _
                                        Optional ByVal ArtVerificato As Boolean = False, _
                                        Optional ByVal VarDescrizione As Boolean = False, _
                                        Optional ByVal VarConfInfo As Boolean = False, _
                                        Optional ByVal VarPrzVendDec As Boolean = False, _
                                        Optional ByVal VarPrzVendInc As Boolean = False, _
                                        Optional ByVal AccodamentoManuale As Boolean = False, _
                                        Optional ByVal CodTerminale As String = Nothing, _
                                        Optional ByVal VarStatoAssortimento As Boolean = False)

        ' Turns a missing terminal code into an empty string, so @CodTerminale always receives a
        ' string.
        If CodTerminale Is Nothing Then CodTerminale = String.Empty

        Dim SalDBSP As New SqlDBStoredProc("uspSetFlagStampaEtichetteScaffale")
        SalDBSP.ParamNames = New String() {"@IDArt", _
                                            "@NumEtichette", _
                                            "@CodCausaleArtNuovo", _
                                            "@CodCausaleArtVer", _
                                            "@CodCausaleDescr", _
                                            "@CodCausaleConfInfo", _
                                            "@CodCausaleVarPrzVendDec", _
                                            "@CodCausaleVarPrzVendInc", _
                                            "@CodCausaleAccodamento", _
                                            "@CodCausaleVarStatoAssortimento", _
                                            "@CodTerminale"}
        ' Values pair with ParamNames by position, not by the order of the method's parameters.
        ' VarStatoAssortimento is the tenth value and CodTerminale the eleventh, even though
        ' CodTerminale comes first in the signature. Each Boolean goes as it is into its
        ' @CodCausale parameter.
        SalDBSP.ParamValues = New Object() {IDArt, _
                                            NumEtichette, _
                                            ArtNuovo, _
                                            ArtVerificato, _
                                            VarDescrizione, _
                                            VarConfInfo, _
                                            VarPrzVendDec, _
                                            VarPrzVendInc, _
                                            AccodamentoManuale, _
                                            VarStatoAssortimento, _
                                            CodTerminale}
        _MSSqlServer.ExecStoredProcedure(SalDBSP, _DBConn)

        ' Logs the procedure call with the same name and value arrays that were just sent.
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.None, _
                   "ArtEtichetteCodaStampa SetFlagEtichettaScaffale", _
                   SalDBSP.ParamNames, SalDBSP.ParamValues)
    End Sub

    ''' <summary>
    ''' Queues product labels. Only the article and the count are sent, with no reasons and no
    ''' terminal code.
    ''' </summary>
    Public Sub SetFlagEtichettaProdotto(ByVal IDArt As Integer, _
                                        ByVal NumEtichette As Integer)

        Dim SalDBSP As New SqlDBStoredProc("uspSetFlagStampaEtichetteProdotto")
        SalDBSP.ParamNames = New String() {"@IDArt", _
                                            "@NumEtichette"}
        SalDBSP.ParamValues = New Object() {IDArt, _
                                            NumEtichette}
        _MSSqlServer.ExecStoredProcedure(SalDBSP, _DBConn)

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.None, _
                   "ArtEtichetteCodaStampa SetFlagEtichettaProdotto", _
                   SalDBSP.ParamNames, SalDBSP.ParamValues)
    End Sub

    Public Sub SetFlagEtichettaProdottoLotto(ByVal IDArt As Integer, _
                                        ByVal NumEtichette As Integer, _
                                        ByVal IDLotto As Int64)

        Dim salDBSP As New SqlDBStoredProc("uspSetFlagStampaEtichetteProdottoLotto")
        salDBSP.ParamNames = New String() {"@IDArt", _
                                            "@NumEtichette", _
                                            "@IDLotto"}
        salDBSP.ParamValues = New Object() {IDArt, _
                                            NumEtichette, _
                                            IDLotto}
        _MSSqlServer.ExecStoredProcedure(salDBSP, _DBConn)

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.None, _
                   "ArtEtichetteCodaStampa SetFlagEtichettaProdottoLotto", _
                   salDBSP.ParamNames, salDBSP.ParamValues)
    End Sub

    ''' <summary>
    ''' Sets the shelf-label count. With the default IDArtCodCassa of -1, the Articolo row for IDArt
    ''' changes. With any other value, only that Articolo_CodiciCassa row changes and IDArt is not
    ''' used. NumEtichette is a Byte, so counts range from 0 to 255 here, while the product-label
    ''' count method takes an Integer.
    ''' </summary>
    Public Sub UpdNumEtichetteStampare(ByVal IDArt As Integer, _
                                        ByVal NumEtichette As Byte, _
                                        Optional ByVal IDArtCodCassa As Integer = -1)

        Dim ExecQuery As String
        If IDArtCodCassa = -1 Then
            ExecQuery = _
                String.Format("UPDATE {0} SET {1} = {2} WHERE {3} = {4}", _
                                "Articolo", _
                                ArtEtichetteCodaStampa.TableField_NumEtichetteStampare, NumEtichette, _
                                ArtEtichetteCodaStampa.TableField_IDArt, IDArt)
        Else
            ExecQuery = _
                String.Format("UPDATE {0} SET {1} = {2} WHERE {3} = {4}", _
                                "Articolo_CodiciCassa", _
                                ArtEtichetteCodaStampa.TableField_NumEtichetteStampare, NumEtichette, _
                                ArtEtichetteCodaStampa.TableField_IDArtCodCassa, IDArtCodCassa)
        End If
        ' Runs the chosen statement with a 30 second timeout, the same value every ExecuteNonQuery
        ' call in this class uses.
        _MSSqlServer.ExecuteNonQuery(ExecQuery, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Product labels keep their own count column, NumEtichetteProdottoStampare, and it exists only
    ''' on Articolo, so there is no cash-code branch.
    ''' </summary>
    Public Sub UpdNumEtichetteProdottoStampare(ByVal IDArt As Integer, _
                                               ByVal NumEtichette As Integer)
        Dim ExecQuery As String
        ExecQuery = _
            String.Format("UPDATE {0} SET {1} = {2} WHERE {3} = {4}", _
                            "Articolo", _
                            "NumEtichetteProdottoStampare", NumEtichette, _
                            ArtEtichetteCodaStampa.TableField_IDArt, IDArt)
        _MSSqlServer.ExecuteNonQuery(ExecQuery, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Same table choice as UpdNumEtichetteStampare: -1 updates the article row by IDArt, and any
    ''' other IDArtCodCassa updates only that cash-code row.
    ''' </summary>
    Public Sub UpdIDLayoutEtichettaStampare(ByVal IDArt As Integer, _
                                              ByVal IDLayoutEtichetta As Integer, _
                                              Optional ByVal IDArtCodCassa As Integer = -1)
        Dim ExecQuery As String
        If IDArtCodCassa = -1 Then
            ExecQuery = _
                String.Format("UPDATE {0} SET {1} = {2} WHERE {3} = {4}", _
                                "Articolo", _
                                ArtEtichetteCodaStampa.TableField_IDLayoutEtichettaStampare, IDLayoutEtichetta, _
                                ArtEtichetteCodaStampa.TableField_IDArt, IDArt)
        Else
            ExecQuery = _
                String.Format("UPDATE {0} SET {1} = {2} WHERE {3} = {4}", _
                                "Articolo_CodiciCassa", _
                                ArtEtichetteCodaStampa.TableField_IDLayoutEtichettaStampare, IDLayoutEtichetta, _
                                ArtEtichetteCodaStampa.TableField_IDArtCodCassa, IDArtCodCassa)
        End If
        _MSSqlServer.ExecuteNonQuery(ExecQuery, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Writes the product-label layout to Articolo, in a column separate from the shelf layout.
    ''' </summary>
    Public Sub UpdIDLayoutEtichettaProdottoStampare(ByVal IDArt As Integer, _
                                                    ByVal IDLayoutEtichetta As Integer)
        Dim ExecQuery As String
        ExecQuery = _
            String.Format("UPDATE {0} SET {1} = {2} WHERE {3} = {4}", _
                            "Articolo", _
                            "IDLayoutEtichettaProdottoStampare", IDLayoutEtichetta, _
                            ArtEtichetteCodaStampa.TableField_IDArt, IDArt)
        _MSSqlServer.ExecuteNonQuery(ExecQuery, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Clears the article's shelf-label request. It sets layout to -1, count to 0, the causale
    ''' column to the literal shown, the terminal code to empty and OrdEtichetteFlussoTerm to 0.
    ''' Cash-code rows are left alone; ResetFlagStampaEtichetteScaffaleCodiceCassa handles those.
    ''' </summary>
    Public Sub ResetFlagStampaEtichetteScaffale(ByVal IDArt As Integer)
        Dim ExecQuery As String
        ExecQuery = _
            "UPDATE Articolo SET IDLayoutEtichettaStampare = -1, NumEtichetteStampare = 0, " & _
                                "CodCausaleEtichetteStampare = '00000000000000000000', " & _
                                "EtichetteCodTerm = '', " & _
                                "OrdEtichetteFlussoTerm = 0 " & _
                          "WHERE IDArt = {0}"
        ' The query text holds a {0} placeholder, so IDArt is filled in only here, just before
        ' execution.
        _MSSqlServer.ExecuteNonQuery(String.Format(ExecQuery, IDArt), _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Clears the product-label layout and count. It also zeroes OrdEtichetteFlussoTerm, the same
    ''' column the shelf reset clears, so resetting either label kind resets that value for the
    ''' article.
    ''' </summary>
    Public Sub ResetFlagStampaEtichetteProdotto(ByVal IDArt As Integer)
        Dim ExecQuery As String
        ExecQuery = _
            "UPDATE Articolo SET IDLayoutEtichettaProdottoStampare = -1, NumEtichetteProdottoStampare = 0, " & _
                                "OrdEtichetteFlussoTerm = 0 " & _
                          "WHERE IDArt = {0}"
        _MSSqlServer.ExecuteNonQuery(String.Format(ExecQuery, IDArt), _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Clears layout and count on one cash-code row. Unlike the article shelf reset, it sets only
    ''' these two columns.
    ''' </summary>
    Public Sub ResetFlagStampaEtichetteScaffaleCodiceCassa(ByVal IDArtCodCassa As Integer)
        Dim ExecQuery As String
        ExecQuery = _
            "UPDATE Articolo_CodiciCassa SET IDLayoutEtichettaStampare = -1, NumEtichetteStampare = 0 " & _
                          "WHERE IDArtCodCassa = {0}"
        _MSSqlServer.ExecuteNonQuery(String.Format(ExecQuery, IDArtCodCassa), _DBConn, 30)
    End Sub

    Public Function ItemListOfferta(ByVal IDOffertaTestate() As String) As DataTable

        If IDOffertaTestate Is Nothing OrElse IDOffertaTestate.Length = 0 Then Return Nothing

        Dim salDBSP As New SqlDBStoredProc("uspRptStampaEtichetteOfferta")
        salDBSP.ParamNames = New String() {"@IDOffertaTestate"}
        salDBSP.ParamValues = New Object() {String.Join(",", _
                                            IDOffertaTestate)}
        Dim dtb As DataTable = _MSSqlServer.GetDataTable(salDBSP, _DBConn)

        Return dtb
    End Function

#End Region

#Region "Construction - Destruction"

    ''' <summary>
    ''' Passes the view name twice to the base class, together with the five ID columns listed.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParams)
        MyBase.New(DBParams, _
            "viewArticolo_Etichette_CodaStampa", _
            "viewArticolo_Etichette_CodaStampa", _
            New String() {"IDArt", "IDArtCodCassa", "IDArtCodBilancia", "IDOffertaDettaglio", "IDLayoutEtichettaStampare"})
    End Sub

#End Region

End Class
