Imports Sydadex.DB.SqlServer
Imports System.Data.SqlClient
Imports Sydadex.Base.Enumerati

''' <summary>
''' Keeps one row per pair of IDPV and IDArt. Single rows are read through the view and written
''' through three stored procedures. DataRow2Item and Item2DataRow convert between the structure and
''' a DataRow with the same column names.
''' </summary>
Public Class ArtPVHoReCa
    Inherits AnagBaseItemWithInt64ID

#Region "Structures"
    ''' <summary>
    ''' In-memory copy of one row. ID -1 means the row has not been stored. The
    ''' HoReCaCod/HoReCaDescr strings, IDRepartoCassa and CodStatoAssortimento are filled by GetItem
    ''' and DataRow2Item, but AddItem and UpdItem never send them.
    ''' </summary>
    Public Structure ArtHoReCa
        Public ID As Long
        Public IDPV As Integer
        Public IDArt As Integer
        Public Attivo As Boolean
        Public AbilitaGestGiacenze As Boolean
        Public TastoColoriPersonalizzati As Boolean
        Public TastoColoreSfondo As Integer
        Public TastoColoreCarattere As Integer
        Public PreferitiBAR As Boolean
        Public PreferitiTavoli As Boolean
        Public PreferitiPalmari As Boolean
        Public IDHoReCaReparto As Integer
        Public IDHoReCaCentroPrep As Integer
        Public IDHoReCaCentroPrep2 As Integer
        Public CodTipoCalcoloPrezzoArtCombinazione As TipoCalcoloPrzArtCombinazione
        Public MaxGustiArtCombinazione As Byte
        Public TimeStamp As Object
        Public HoReCaCodReparto As String
        Public HoReCaDescrReparto As String
        Public HoReCaCodCentroPrep As String
        Public HoReCaDescrCentroPrep As String
        Public HoReCaCodCentroPrep2 As String
        Public HoReCaDescrCentroPrep2 As String
        Public IDRepartoCassa As Integer
        Public CodStatoAssortimento As Short

        ''' <summary>
        ''' Sets every ID to -1, the "no value" marker that GetItemID returns and CheckItem tests.
        ''' GetItem calls it before reading so that a missing row still gives a predictable
        ''' structure.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDPV = -1
            IDArt = -1
            Attivo = False
            TastoColoriPersonalizzati = False
            TastoColoreSfondo = &HFFFFFF
            TastoColoreCarattere = &H0
            PreferitiBAR = False
            PreferitiTavoli = False
            PreferitiPalmari = False
            IDHoReCaReparto = -1
            IDHoReCaCentroPrep = -1
            IDHoReCaCentroPrep2 = -1
            ' Stored as its numeric code (RichiestaPrezzo = 1), because Item2DataRow writes it
            ' with ToString("D").
            CodTipoCalcoloPrezzoArtCombinazione = TipoCalcoloPrzArtCombinazione.RichiestaPrezzo
            MaxGustiArtCombinazione = 0
            TimeStamp = Nothing
            HoReCaCodReparto = String.Empty
            HoReCaDescrReparto = String.Empty
            HoReCaCodCentroPrep = String.Empty
            HoReCaDescrCentroPrep = String.Empty
            HoReCaCodCentroPrep2 = String.Empty
            HoReCaDescrCentroPrep2 = String.Empty
            IDRepartoCassa = -1
            CodStatoAssortimento = 0
        End Sub

    End Structure

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' These codes are stored as integers. GetItem and DataRow2Item convert the stored integer
    ''' straight to this enum without a range check, so a value outside 1 to 5 is kept as a bare
    ''' number.
    ''' </summary>
    Public Enum TipoCalcoloPrzArtCombinazione
        RichiestaPrezzo = 1
        PrezzoMax = 2
        Mediata = 3
        PrezzoFisso = 4
        Aritmetica = 5
    End Enum

    ''' <summary>
    ''' IDHoReCaRepartoObbligatorio takes the implicit value 1.
    ''' </summary>
    Public Enum CheckItemResult
        OK = 0
        IDHoReCaRepartoObbligatorio
    End Enum

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns False in three cases: no row for the pair, FLAttivo is NULL, or the flag is off. The
    ''' result therefore cannot tell a missing row from an inactive one; use GetItemID to test
    ''' whether the row exists.
    ''' </summary>
    Public Function ItemAttivo(ByVal IDPV As Integer,
                               ByVal IDArt As Integer) As Boolean
        Dim ReturnValue As Object
        Dim SQL As String
        Dim MSSQL As MSSQLServer

        ' Both integer keys are formatted directly into the SQL text, and the table name is passed
        ' in as the first format argument.
        SQL = String.Format("SELECT FLAttivo FROM {0} WHERE IDPV = {1} AND IDArt = {2}",
                            "Articolo_PuntoVendita_HoReCa",
                            IDPV,
                            IDArt)

        MSSQL = New MSSQLServer
        ReturnValue = MSSQL.ExecuteScalar(SQL, _DBConn)

        ' AndAlso stops before CBool when the scalar is Nothing (no row) or DBNull, so neither
        ' case reaches the conversion.
        ItemAttivo = (ReturnValue IsNot Nothing AndAlso
                      Not IsDBNull(ReturnValue) AndAlso
                      CBool(ReturnValue))

    End Function

    ''' <summary>
    ''' Maps the pair of IDPV and IDArt to the Int64 key. It returns -1 when no row matches or the
    ''' key is NULL, and GetItem(IDPV, IDArt) relies on that marker.
    ''' </summary>
    Public Function GetItemID(ByVal IDPV As Integer,
                              ByVal IDArt As Integer) As Long
        Dim ReturnValue As Object
        Dim SQL As String
        Dim MSSQL As MSSQLServer

        SQL = String.Format("SELECT IDArtPVHoReCa FROM {0} WHERE IDPV = {1} AND IDArt = {2}",
                            "Articolo_PuntoVendita_HoReCa",
                            IDPV,
                            IDArt)

        MSSQL = New MSSQLServer
        ReturnValue = MSSQL.ExecuteScalar(SQL, _DBConn)

        If ReturnValue IsNot Nothing AndAlso
           Not IsDBNull(ReturnValue) Then

            GetItemID = CLng(ReturnValue)

        Else

            GetItemID = -1

        End If

    End Function

    ''' <summary>
    ''' Takes two round trips: first GetItemID, then the key-based overload. With no match, the
    ''' caller gets the SetDefault structure with ID -1, the same as when GetItem(Long) finds
    ''' nothing.
    ''' </summary>
    Public Function GetItem(ByVal IDPV As Integer, ByVal IDArt As Integer) As ArtHoReCa
        Dim IDArtPVHoReCa As Long

        GetItem = New ArtHoReCa
        GetItem.SetDefault()

        IDArtPVHoReCa = GetItemID(IDPV, IDArt)

        If IDArtPVHoReCa <> -1 Then

            ' IDArtPVHoReCa is a Long, so overload resolution picks GetItem(Long) and not this
            ' Integer pair version.
            GetItem = GetItem(IDArtPVHoReCa)

        End If

    End Function

    ''' <summary>
    ''' Reads from viewArticolo_PuntoVendita_HoReCa and not from the table, because the HoReCa code
    ''' and description columns and TimeStampCol are read from there. The numeric and flag columns
    ''' must not be NULL, since CInt, CBool, CByte and CShort throw on DBNull. The string columns go
    ''' through ToString, which turns DBNull into an empty string.
    ''' </summary>
    Public Function GetItem(ByVal IDArtPVHoReCa As Long) As ArtHoReCa
        Dim MSSQL As MSSQLServer
        Dim Reader As SqlDataReader
        Dim ItemHoReCa As New ArtHoReCa
        Dim SQL As String

        SQL = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                            "viewArticolo_PuntoVendita_HoReCa",
                            "IDArtPVHoReCa",
                            IDArtPVHoReCa)

        MSSQL = New MSSQLServer
        Reader = MSSQL.ExecuteReader(SQL,
                                          _DBConn,
                                          CommandBehavior.SingleResult,
                                          MSSqlServer.TIMEOUT_SEC)

        ' Defaults are set before Read so that an unknown key returns ID -1 and not zeros.
        ItemHoReCa.SetDefault()

        If Reader.Read() Then

            ItemHoReCa.ID = CLng(Reader("IDArtPVHoReCa"))
            ItemHoReCa.IDPV = CInt(Reader("IDPV"))
            ItemHoReCa.IDArt = CInt(Reader("IDArt"))
            ItemHoReCa.Attivo = CBool(Reader("FLAttivo"))
            ItemHoReCa.AbilitaGestGiacenze = CBool(Reader("FLAbilitaGestGiacenze"))
            ItemHoReCa.TastoColoriPersonalizzati = CBool(Reader("FLTastoColoriPersonalizzati"))
            ItemHoReCa.TastoColoreSfondo = CInt(Reader("TastoColoreSfondo"))
            ItemHoReCa.TastoColoreCarattere = CInt(Reader("TastoColoreCarattere"))
            ItemHoReCa.PreferitiBAR = CBool(Reader("FLPreferitiBAR"))
            ItemHoReCa.PreferitiTavoli = CBool(Reader("FLPreferitiTavoli"))
            ItemHoReCa.PreferitiPalmari = CBool(Reader("FLPreferitiPalmari"))
            ItemHoReCa.IDHoReCaReparto = CInt(Reader("IDHoReCaReparto"))
            ItemHoReCa.IDHoReCaCentroPrep = CInt(Reader("IDHoReCaCentroPrep"))
            ItemHoReCa.IDHoReCaCentroPrep2 = CInt(Reader("IDHoReCaCentroPrep2"))
            ' The Integer is converted implicitly to the enum; for example, 3 becomes Mediata.
            ItemHoReCa.CodTipoCalcoloPrezzoArtCombinazione = CInt(Reader("CodTipoCalcoloPrezzoArtCombinazione"))
            ItemHoReCa.MaxGustiArtCombinazione = CByte(Reader("MaxGustiArtCombinazione"))
            ItemHoReCa.IDRepartoCassa = CInt(Reader("IDRepartoCassa"))
            ItemHoReCa.CodStatoAssortimento = CShort(Reader("CodStatoAssortimento"))
            ' Kept as the raw object so it can be passed back unchanged to UpdItem or DelItem.
            ItemHoReCa.TimeStamp = Reader("TimeStampCol")
            ItemHoReCa.HoReCaCodReparto = Reader("HoReCaCodReparto").ToString
            ItemHoReCa.HoReCaDescrReparto = Reader("HoReCaDescrReparto").ToString
            ItemHoReCa.HoReCaCodCentroPrep = Reader("HoReCaCodCentroPrep").ToString
            ItemHoReCa.HoReCaDescrCentroPrep = Reader("HoReCaDescrCentroPrep").ToString
            ItemHoReCa.HoReCaCodCentroPrep2 = Reader("HoReCaCodCentroPrep2").ToString
            ItemHoReCa.HoReCaDescrCentroPrep2 = Reader("HoReCaDescrCentroPrep2").ToString

        End If

        Reader.Close()

        GetItem = ItemHoReCa

    End Function

    Public Sub AddItem(ByRef Item As ArtHoReCa)
        Dim MSSQL As MSSQLServer
        Dim SPDesc As New MSSQLServer.SqlDBStoredProc("uspInsArtPVHoReCa", "@TimeStampCol", "@IDArtPVHoReCa")

        SPDesc.ParamNames = {
                                "@IDPV",
                                "@IDArt",
                                "@FLAttivo",
                                "@FLAbilitaGestGiacenze",
                                "@FLTastoColoriPersonalizzati",
                                "@TastoColoreSfondo",
                                "@TastoColoreCarattere",
                                "@FLPreferitiBAR",
                                "@FLPreferitiTavoli",
                                "@FLPreferitiPalmari",
                                "@IDHoReCaCentroPrep",
                                "@IDHoReCaCentroPrep2",
                                "@IDHoReCaReparto",
                                "@CodTipoCalcoloPrezzoArtCombinazione",
                                "@MaxGustiArtCombinazione",
                                "@TimeStampCol",
                                "@IDArtPVHoReCa"}

        SPDesc.ParamValues = {
                                    Item.IDPV,
                                    Item.IDArt,
                                    Item.Attivo,
                                    Item.AbilitaGestGiacenze,
                                    Item.TastoColoriPersonalizzati,
                                    Item.TastoColoreSfondo,
                                    Item.TastoColoreCarattere,
                                    Item.PreferitiBAR,
                                    Item.PreferitiTavoli,
                                    Item.PreferitiPalmari,
                                    Item.IDHoReCaCentroPrep,
                                    Item.IDHoReCaCentroPrep2,
                                    Item.IDHoReCaReparto,
                                    Item.CodTipoCalcoloPrezzoArtCombinazione,
                                    Item.MaxGustiArtCombinazione,
                                    Nothing,
                                    -1
                                }

        MSSQL = New MSSQLServer
        MSSQL.ExecStoredProcedure(SPDesc,
                                      _DBConn,
                                      MSSQLServer.ReturnValueType.NoReturnValue,
                                      MSSqlServer.TIMEOUT_SEC)

        ' Item is ByRef, so the caller's copy gets the new key and row version. UpdItem and
        ' DelItem need both.
        Item.ID = SPDesc.IDFieldValue
        Item.TimeStamp = SPDesc.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As ArtHoReCa)
        Dim MSSQL As MSSQLServer
        Dim SPDesc As New MSSQLServer.SqlDBStoredProc("uspUpdArtPVHoReCa", "@TimeStampCol", Nothing)

        SPDesc.ParamNames = {"@IDArtPVHoReCa",
                                  "@IDPV",
                                  "@IDArt",
                                  "@FLAttivo",
                                  "@FLAbilitaGestGiacenze",
                                  "@FLTastoColoriPersonalizzati",
                                  "@TastoColoreSfondo",
                                  "@TastoColoreCarattere",
                                  "@FLPreferitiBAR",
                                  "@FLPreferitiTavoli",
                                  "@FLPreferitiPalmari",
                                  "@IDHoReCaCentroPrep",
                                  "@IDHoReCaCentroPrep2",
                                  "@IDHoReCaReparto",
                                  "@CodTipoCalcoloPrezzoArtCombinazione",
                                  "@MaxGustiArtCombinazione",
                                  "@OriginalTimeStampCol",
                                  "@TimeStampCol"}

        SPDesc.ParamValues = {Item.ID,
                                   Item.IDPV,
                                   Item.IDArt,
                                   Item.Attivo,
                                   Item.AbilitaGestGiacenze,
                                   Item.TastoColoriPersonalizzati,
                                   Item.TastoColoreSfondo,
                                   Item.TastoColoreCarattere,
                                   Item.PreferitiBAR,
                                   Item.PreferitiTavoli,
                                   Item.PreferitiPalmari,
                                   Item.IDHoReCaCentroPrep,
                                   Item.IDHoReCaCentroPrep2,
                                   Item.IDHoReCaReparto,
                                   Item.CodTipoCalcoloPrezzoArtCombinazione,
                                   Item.MaxGustiArtCombinazione,
                                   Item.TimeStamp,
                                   Nothing}

        MSSQL = New MSSQLServer
        MSSQL.ExecStoredProcedure(SPDesc,
                                       _DBConn,
                                       MSSQLServer.ReturnValueType.NoReturnValue,
                                       MSSqlServer.TIMEOUT_SEC)


        ' Replaces the caller's timestamp, so a following UpdItem or DelItem sends the current
        ' version.
        Item.TimeStamp = SPDesc.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Deletes through uspDelArtPVHoReCa using only the key and the held timestamp. Nothing is read
    ''' back, and Item is left unchanged even though it is passed ByRef.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ArtHoReCa)
        Dim MSSQL As MSSQLServer
        Dim SPDesc As New MSSQLServer.SqlDBStoredProc("uspDelArtPVHoReCa", Nothing, Nothing)


        SPDesc.ParamNames = {"@IDArtPVHoReCa",
                             "@TimeStampCol"}

        SPDesc.ParamValues = {Item.ID,
                              Item.TimeStamp}

        MSSQL = New MSSQLServer
        MSSQL.ExecStoredProcedure(SPDesc, _DBConn, MSSQLServer.ReturnValueType.NoReturnValue, MSSqlServer.TIMEOUT_SEC)


    End Sub

    ''' <summary>
    ''' The target row must already have every column named here. TimeStamp is not copied, because
    ''' no column for it is written.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As ArtHoReCa, ByRef ItemRow As DataRow)
        ItemRow("IDArtPVHoReCa") = Item.ID
        ItemRow("IDPV") = Item.IDPV
        ItemRow("IDArt") = Item.IDArt
        ItemRow("FLAttivo") = Item.Attivo
        ItemRow("FLAbilitaGestGiacenze") = Item.AbilitaGestGiacenze
        ItemRow("FLTastoColoriPersonalizzati") = Item.TastoColoriPersonalizzati
        ItemRow("TastoColoreSfondo") = Item.TastoColoreSfondo
        ItemRow("TastoColoreCarattere") = Item.TastoColoreCarattere
        ItemRow("FLPreferitiBAR") = Item.PreferitiBAR
        ItemRow("FLPreferitiTavoli") = Item.PreferitiTavoli
        ItemRow("FLPreferitiPalmari") = Item.PreferitiPalmari
        ItemRow("IDHoReCaReparto") = Item.IDHoReCaReparto
        ItemRow("IDHoReCaCentroPrep") = Item.IDHoReCaCentroPrep
        ItemRow("IDHoReCaCentroPrep2") = Item.IDHoReCaCentroPrep2
        ' The "D" format writes the enum as its decimal code, for example PrezzoFisso becomes "4".
        ' DataRow2Item turns this back with CInt.
        ItemRow("CodTipoCalcoloPrezzoArtCombinazione") = Item.CodTipoCalcoloPrezzoArtCombinazione.ToString("D")
        ItemRow("MaxGustiArtCombinazione") = Item.MaxGustiArtCombinazione
        ItemRow("HoReCaCodReparto") = Item.HoReCaCodReparto
        ItemRow("HoReCaDescrReparto") = Item.HoReCaDescrReparto
        ItemRow("HoReCaCodCentroPrep") = Item.HoReCaCodCentroPrep
        ItemRow("HoReCaDescrCentroPrep") = Item.HoReCaDescrCentroPrep
        ItemRow("HoReCaCodCentroPrep2") = Item.HoReCaCodCentroPrep2
        ItemRow("HoReCaDescrCentroPrep2") = Item.HoReCaDescrCentroPrep2
        ItemRow("IDRepartoCassa") = Item.IDRepartoCassa
        ItemRow("CodStatoAssortimento") = Item.CodStatoAssortimento
    End Sub

    ''' <summary>
    ''' Rebuilds a structure from a row laid out as Item2DataRow writes it. TimeStamp is not read,
    ''' so it stays Nothing from SetDefault.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow) As ArtHoReCa
        Dim ItemHoReCa As ArtHoReCa

        ItemHoReCa = New ArtHoReCa
        ItemHoReCa.SetDefault()

        ItemHoReCa.ID = CLng(ItemRow("IDArtPVHoReCa"))
        ItemHoReCa.IDPV = CInt(ItemRow("IDPV"))
        ItemHoReCa.IDArt = CInt(ItemRow("IDArt"))
        ItemHoReCa.Attivo = CBool(ItemRow("FLAttivo"))
        ItemHoReCa.AbilitaGestGiacenze = CBool(ItemRow("FLAbilitaGestGiacenze"))
        ItemHoReCa.TastoColoriPersonalizzati = CBool(ItemRow("FLTastoColoriPersonalizzati"))
        ItemHoReCa.TastoColoreSfondo = CInt(ItemRow("TastoColoreSfondo"))
        ItemHoReCa.TastoColoreCarattere = CInt(ItemRow("TastoColoreCarattere"))
        ItemHoReCa.PreferitiBAR = CBool(ItemRow("FLPreferitiBAR"))
        ItemHoReCa.PreferitiTavoli = CBool(ItemRow("FLPreferitiTavoli"))
        ItemHoReCa.PreferitiPalmari = CBool(ItemRow("FLPreferitiPalmari"))
        ItemHoReCa.IDHoReCaReparto = CInt(ItemRow("IDHoReCaReparto"))
        ItemHoReCa.IDHoReCaCentroPrep = CInt(ItemRow("IDHoReCaCentroPrep"))
        ItemHoReCa.IDHoReCaCentroPrep2 = CInt(ItemRow("IDHoReCaCentroPrep2"))
        ' A string such as "4" written by Item2DataRow goes through CInt to 4 and then to
        ' PrezzoFisso.
        ItemHoReCa.CodTipoCalcoloPrezzoArtCombinazione = CInt(ItemRow("CodTipoCalcoloPrezzoArtCombinazione"))
        ItemHoReCa.MaxGustiArtCombinazione = CByte(ItemRow("MaxGustiArtCombinazione"))
        ItemHoReCa.HoReCaCodReparto = ItemRow("HoReCaCodReparto").ToString
        ItemHoReCa.HoReCaDescrReparto = ItemRow("HoReCaDescrReparto").ToString
        ItemHoReCa.HoReCaCodCentroPrep = ItemRow("HoReCaCodCentroPrep").ToString
        ItemHoReCa.HoReCaDescrCentroPrep = ItemRow("HoReCaDescrCentroPrep").ToString
        ItemHoReCa.HoReCaCodCentroPrep2 = ItemRow("HoReCaCodCentroPrep2").ToString
        ItemHoReCa.HoReCaDescrCentroPrep2 = ItemRow("HoReCaDescrCentroPrep2").ToString
        ItemHoReCa.IDRepartoCassa = CInt(ItemRow("IDRepartoCassa"))
        ItemHoReCa.CodStatoAssortimento = CShort(ItemRow("CodStatoAssortimento"))

        Return ItemHoReCa

    End Function

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Passes the base class the table name, the view name, the key column and the pair IDPV and
    ''' IDArt that GetItemID also uses to find a row.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSQLServer.DBParams)
        MyBase.New(DBParams, "Articolo_PuntoVendita_HoReCa", "viewArticolo_PuntoVendita_HoReCa", "IDArtPVHoReCa", {"IDPV", "IDArt"})
    End Sub

#End Region

#Region "Validation"
    ''' <summary>
    ''' Only one rule is checked: a reparto must be set. A structure fresh from SetDefault has
    ''' IDHoReCaReparto -1 and fails; any other value, including 0, returns OK. Item is not
    ''' modified.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ArtHoReCa) As CheckItemResult
        If Item.IDHoReCaReparto = -1 Then CheckItem = CheckItemResult.IDHoReCaRepartoObbligatorio : Exit Function
        CheckItem = CheckItemResult.OK
    End Function

#End Region

End Class
