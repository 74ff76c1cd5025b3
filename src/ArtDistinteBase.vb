Imports System.Data.SqlClient

Imports Sydadex.DB.SqlServer
Imports Sydadex.Base

Public Class ArtDistinteBase
	Implements IDisposable

#Region "Private Variables e Property"
	Private _DBConn As SqlClient.SqlConnection = Nothing
#End Region

#Region "Datatypes"
	Public Structure ArtDistintaBase
		Dim ID As Integer                   'IDArtDistintaBase
		Dim IDArt As Integer
		Dim Codice As String
		Dim Descrizione As String
		Dim Quantita As Decimal
		Dim Tempo As Integer
		Dim Nota As String
		Dim TimeStamp As Object

		Dim CodArt As String
		Dim DescrArt As String
		Dim CodTipoVendArt As Enumerati.Articolo_TipoVend

		Sub SetDefault()
			ID = -1
			IDArt = -1
			Codice = String.Empty
			Descrizione = String.Empty
			Quantita = 1
			Tempo = 0
			Nota = String.Empty
			TimeStamp = Nothing

			CodArt = String.Empty
			DescrArt = String.Empty
			CodTipoVendArt = Enumerati.Articolo_TipoVend.ProdottoFinito
		End Sub
	End Structure
	Public Enum CheckItemResult
		OK = 0
		IDArtErrato = 1
		DescrizioneObbligatoria = 2
	End Enum
#End Region

#Region "Public Methods"
	Public Sub InitDBConn(ByVal DBParams As MSSqlServer.DBParams)
		Dim oDB As New MSSqlServer()
		_DBConn = oDB.OpenDBConn(DBParams, 400, 120)
	End Sub

	''' <summary>
	''' Determina il codice di una distinta base dell'articolo
	''' </summary>
	''' <param name="IDArtDistintaBase">ID della distinta base</param>
	''' <returns>Codice della distinta base</returns>
	Public Function GetItemCode(ByVal IDArtDistintaBase As Integer) As String
		''Querying
		Dim SQL As String = String.Format("SELECT TOP 1 Codice FROM Articolo_DistintaBase WHERE IDArtDistintaBase = {0}", IDArtDistintaBase)
		Dim CodRes As String = If((New MSSqlServer).ExecuteScalar(SQL, _DBConn), String.Empty).ToString.Trim()
		Return CodRes
	End Function
	''' <summary>
	''' Determina il TimeStamp di una distinta base dell'articolo
	''' </summary>
	''' <param name="IDArtDistintaBase">ID della distinta base</param>
	''' <returns>TimeStamp della distinta base</returns>
	Public Function GetItemTimeStamp(ByVal IDArtDistintaBase As Integer) As Object
		''Querying
		Dim SQL As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE IDArtDistintaBase = {2}", "TimeStampCol", "Articolo_DistintaBase", IDArtDistintaBase)
		Dim TSRes As Object = (New MSSqlServer).ExecuteScalar(SQL, _DBConn)

		Return TSRes
	End Function
	''' <summary>
	''' Restituisce i dettagli di una DISTINTA BASE dell'articolo
	''' </summary>
	''' <param name="IDArtDistintaBase">ID della DISTINTA BASE</param>
	''' <returns>DTArtDIBase</returns>
	Public Function GetItem(ByVal IDArtDistintaBase As Integer) As ArtDistintaBase
		Dim ADB As New ArtDistintaBase
		ADB.SetDefault()

		''Querying
		Dim SQL As String = String.Format("SELECT * FROM {0} WHERE IDArtDistintaBase = {1}", "viewArticolo_DistintaBase", IDArtDistintaBase)
		Dim SQLRdr As SqlClient.SqlDataReader = (New MSSqlServer).ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)
		If SQLRdr.Read Then
			With ADB
				.ID = SQLRdr("IDArtDistintaBase")
				.IDArt = SQLRdr("IDArt")
				.Codice = SQLRdr("Codice").ToString
				.Quantita = SQLRdr("Quantita")
				.Tempo = SQLRdr("Tempo")
				.Nota = SQLRdr("Nota").ToString
				.Descrizione = SQLRdr("Descrizione").ToString
				.TimeStamp = SQLRdr("TimeStampCol")
			End With
		End If
		SQLRdr.Close()

		Return ADB
	End Function
	''' <summary>
	''' Aggiunge una DISTINTA BASE relativa ad articoli
	''' </summary>
	''' <param name="Item">ArtDistintaBase da aggiungere (ID e TimeStamp restituiti)</param>
	Public Sub AddItem(ByRef Item As ArtDistintaBase)
		''Inserting
		Dim SProc As New MSSqlServer.SqlDBStoredProc("uspInsArtDistintaBase", "@TimeStampCol", "@IDArtDistintaBase")
		SProc.ParamNames = {"@IDArt", "@Codice", "@Descrizione", "@Quantita", "@Tempo", "@Nota",
			"@TimeStampCol", "@IDArtDistintaBase"}
		SProc.ParamValues = {Item.IDArt, Item.Codice, Item.Descrizione, Item.Quantita, Item.Tempo, Item.Nota,
			 Nothing, -1}

		Dim oDB As New MSSqlServer
		oDB.ExecStoredProcedure(SProc, _DBConn, MSSqlServer.ReturnValueType.none, MSSqlServer.TIMEOUT_SEC)

		'Storing new ID and TS
		Item.ID = SProc.IDFieldValue
		Item.TimeStamp = SProc.TimeStampFieldValue
	End Sub
	''' <summary>
	''' Aggiorna i dettagli di una DISTINTA BASE relativa ad articoli
	''' </summary>
	''' <param name="Item">DTArtDistintaBase da aggiornare</param>
	Public Sub UpdItem(ByRef Item As ArtDistintaBase)
		''Updating
		Dim SProc As New MSSqlServer.SqlDBStoredProc("uspUpdArtDistintaBase", "@TimeStampCol", Nothing)
		SProc.ParamNames = {"@IDArtDistintaBase", "@IDArt", "@Codice", "@Descrizione", "@Quantita", "@Tempo", "@Nota",
							"@OriginalTimeStampCol", "@TimeStampCol"}
		SProc.ParamValues = {Item.ID, Item.IDArt, Item.Codice, Item.Descrizione, Item.Quantita, Item.Tempo, Item.Nota,
					Item.TimeStamp, Nothing}
		Dim oDB As New MSSqlServer
		oDB.ExecStoredProcedure(SProc, _DBConn, MSSqlServer.ReturnValueType.none, MSSqlServer.TIMEOUT_SEC)

		'Storing new TS
		Item.TimeStamp = SProc.TimeStampFieldValue
	End Sub
	''' <summary>
	''' Elimina una DISTINTA BASE relativa ad articoli e le specifiche associate
	''' </summary>
	''' <param name="Item">ArtDistintaBase da eliminare</param>
	Public Sub DelItem(ByRef Item As ArtDistintaBase)
		''Deleting
		Dim SProc As New MSSqlServer.SqlDBStoredProc("uspDelArtDistintaBase", Nothing, Nothing)
		SProc.ParamNames = {"@IDArtDistintaBase", "@TimeStampCol"}
		SProc.ParamValues = {Item.ID, Item.TimeStamp}
		Call (New MSSqlServer).ExecStoredProcedure(SProc, _DBConn, MSSqlServer.ReturnValueType.none, MSSqlServer.TIMEOUT_SEC)
	End Sub
	''' <summary>
	''' Costruisce un DataTable con la lista delle DISTINTE BASE relative ad articoli
	''' </summary>
	''' <param name="Fields">Elenco dei campi da restituire</param>
	''' <param name="Filter">Filtro</param>
	''' <param name="Sort">Campo di ordinamento</param>
	''' <returns></returns>
	Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
		Dim SQL As String = "SELECT {0} FROM {1}"

		If Fields Is Nothing OrElse Fields.Length = 0 Then
			SQL = String.Format(SQL, "*", "viewArticolo_DistintaBase")
		Else
			SQL = String.Format(SQL, String.Join(",", Fields), "viewArticolo_DistintaBase")
		End If

		If Not String.IsNullOrEmpty(Filter) Then
			SQL &= " WHERE " & Filter
		End If
		If Not String.IsNullOrEmpty(Sort) Then
			SQL &= " ORDER BY " & Sort
		End If

		Dim oDB As New MSSqlServer
		Dim DTab As DataTable = oDB.GetDataTable(SQL, _DBConn, "IDArtDistintaBase", MSSqlServer.TIMEOUT_SEC, Nothing)

		Return DTab
	End Function
	''' <summary>
	''' Copia tutti i campi dati di una DISTINTA BASE relativa ad articoli all'interno di un DataRow di un DataTable
	''' </summary>
	''' <param name="Item">ArtDistintaBase sorgente</param>
	''' <param name="ItemRow">DataRow di destinazione</param>
	Public Sub Item2DataRow(ByVal Item As ArtDistintaBase, ByRef ItemRow As DataRow)
		ItemRow("IDArtDistintaBase") = Item.ID
		ItemRow("IDArt") = Item.IDArt
		ItemRow("Codice") = Item.Codice
		ItemRow("Descrizione") = Item.Descrizione
		ItemRow("Quantita") = Item.Quantita
		ItemRow("Tempo") = Item.Tempo
		ItemRow("Nota") = Item.Nota
	End Sub
	''' <summary>
	''' Copia tutti i campi dati di un DataRow del DataTable in un ArtDistintaBase
	''' </summary>
	''' <param name="ItemRow">DataRow sorgente</param>
	''' <returns>Un ArtDistintaBase con i campi compatibili del DataRow</returns>
	Public Function DataRow2Item(ByVal ItemRow As DataRow) As ArtDistintaBase
		Dim ADB As New ArtDistintaBase
		ADB.SetDefault()

		With ADB
			.ID = ItemRow("IDArtDistintaBase")
			.IDArt = ItemRow("IDArt")
			.Codice = ItemRow("Codice").ToString
			.Descrizione = ItemRow("Descrizione").ToString
			.Quantita = ItemRow("Quantita")
			.Tempo = ItemRow("Tempo")
			.Nota = ItemRow("Nota").ToString.Trim
		End With

		Return ADB
	End Function
	''' <summary>
	''' Controlla un ArtDistintaBase prima degli aggiornamenti in Database
	''' </summary>
	''' <param name="Item">ArtDistintaBase da controllare</param>
	''' <returns>ReturnValue</returns>
	Public Function CheckItem(ByRef Item As ArtDistintaBase) As CheckItemResult
		If Item.IDArt = -1 Then Return CheckItemResult.IDArtErrato
		If String.IsNullOrEmpty(Item.Descrizione) Then Return CheckItemResult.DescrizioneObbligatoria

		Return CheckItemResult.OK
	End Function
#End Region

#Region "CTors e DTor"
	Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
		Dim oDB As New MSSqlServer
		_DBConn = oDB.OpenDBConn(DBParams, 400, 120)
	End Sub
	Public Sub New()
		_DBConn = Nothing
	End Sub
#End Region

#Region "IDisposable Support"
	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				If _DBConn IsNot Nothing Then
					If _DBConn.State = ConnectionState.Open Then
						_DBConn.Close()
						_DBConn.Dispose()
						_DBConn = Nothing
					End If
				End If
			End If
		End If
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean).
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
