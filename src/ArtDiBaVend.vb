Imports System.Data.SqlClient

Imports Sydadex.DB.SqlServer

Public Class ArtDiBaVend
	Implements IDisposable

#Region "Private Variables and Property"
	Private _DBConn As SqlClient.SqlConnection = Nothing
#End Region

#Region "Datatypes"
	Public Structure Componente
		Dim ID As Long                  'IDArtDistintaBaseVend
		Dim IDArt As Integer
		Dim IDArtComponente As Integer
		Dim NumRiga As Integer
		Dim IDUnitaMisura As Integer
		Dim Quantita As Decimal
		Dim Nota As String
		Dim TimeStamp As Object

		Dim Codice As String
		Dim Descrizione As String
		Dim SiglaUM As String
		Sub SetDefault()
			ID = -1
			IDArt = -1
			IDArtComponente = -1
			NumRiga = -1
			IDUnitaMisura = -1
			Quantita = 0
			Nota = String.Empty
			TimeStamp = Nothing

			Codice = String.Empty
			Descrizione = String.Empty
			SiglaUM = String.Empty
		End Sub
	End Structure
#End Region

#Region "Public Methods"
	''' <summary>
	''' Restituisce il campo "IDArtDistintaBaseVend" del primo componente della distinta base per l'articolo
	''' </summary>
	''' <param name="IDArt">ID dell'articolo</param>
	''' <param name="NumRiga">Numero di Riga della DB</param>
	''' <returns>IDArtDistintaBaseVend</returns>
	Public Function GetItemID(ByVal IDArt As Integer, ByVal NumRiga As Integer) As Long
		''Querying
		Dim oDB As New MSSqlServer
		Dim SQL As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3} AND {4} = {5}", "IDArtDistintaBaseVend", "Articolo_DistintaBaseVend", "IDArt", IDArt, "NumRiga", NumRiga)
		Dim IDRes As Object = oDB.ExecuteScalar(SQL, _DBConn)

		If Not IDRes Is Nothing AndAlso Not IsDBNull(IDRes) Then
			Return IDRes
		End If

		Return CLng(-1)
	End Function
	''' <summary>
	''' Restituisce i dettagli di un Componente della DISTINTA BASE
	''' </summary>
	''' <param name="IDArtDistintaBase">ID della DISTINTA BASE</param>
	''' <returns>DTArtDiBaVend</returns>
	Public Function GetItem(ByVal IDArtDistintaBase As Long) As Componente
		Dim ADBV As New Componente
		ADBV.SetDefault()

		'Querying
		Dim oDB As New MSSqlServer
		Dim Stm As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "viewArticolo_DistintaBaseVend", "IDArtDistintaBaseVend", IDArtDistintaBase)
		Dim SQLRdr As SqlClient.SqlDataReader = oDB.ExecuteReader(Stm, _DBConn, CommandBehavior.SingleResult, MSSqlServer.TIMEOUT_SEC)
		If SQLRdr.Read Then
			With ADBV
				.ID = SQLRdr("IDArtDistintaBaseVend")
				.IDArt = SQLRdr("IDArt")
				.IDArtComponente = SQLRdr("IDArtComponente")
				.NumRiga = SQLRdr("NumRiga")
				.IDUnitaMisura = SQLRdr("IDUnitaMisura")
				.Quantita = SQLRdr("Quantita")
				.Nota = SQLRdr("Nota").ToString.Trim
				.TimeStamp = SQLRdr("TimeStampCol")
			End With
		End If
		SQLRdr.Close()

		Return ADBV
	End Function
	''' <summary>
	''' Aggiunge un Componente di una DISTINTA BASE
	''' </summary>
	''' <param name="Item">DTArtDIBAsigola da aggiungere (ID e TimeStamp restituiti)</param>
	Public Sub AddItem(ByRef Item As Componente)
		''Inserting
		Dim SProc As New MSSqlServer.SqlDBStoredProc("uspInsDiBaVend", "@TimeStampCol", "@IDArtDistintaBaseVend")

		SProc.ParamNames = {"@IDArt", "@IDArtComponente",
							"@NumRiga", "@IDUnitaMisura",
							"@Quantita",
							"@Nota",
							"@TimeStampCol", "@IDArtDistintaBaseVend"}

		SProc.ParamValues = {Item.IDArt, Item.IDArtComponente, Item.NumRiga, Item.IDUnitaMisura,
							 Item.Quantita,
							 Item.Nota,
							 Nothing, -1L}
		Dim oDB As New MSSqlServer
		oDB.ExecStoredProcedure(SProc, _DBConn, MSSqlServer.ReturnValueType.none, MSSqlServer.TIMEOUT_SEC)

		'Storing new ID and TS
		Item.ID = SProc.IDFieldValue
		Item.TimeStamp = SProc.TimeStampFieldValue
	End Sub
	''' <summary>
	''' Aggiorna i dettagli di un Componente della DISTINTA BASE
	''' </summary>
	''' <param name="Item">DTArtDistintaBase da aggiornare</param>
	Public Sub UpdItem(ByRef Item As Componente)
		''Updating
		Dim SProc As New MSSqlServer.SqlDBStoredProc("uspUpdDiBaVend", "@TimeStampCol", Nothing)

		SProc.ParamNames = {"@IDArtDistintaBaseVend", "@IDArt", "@IDArtComponente",
							"@NumRiga", "@IDUnitaMisura",
							"@Quantita",
							"@Nota",
							"@OriginalTimeStampCol", "@TimeStampCol"}

		SProc.ParamValues = {Item.ID, Item.IDArt, Item.IDArtComponente, Item.NumRiga, Item.IDUnitaMisura,
							 Item.Quantita,
							 Item.Nota,
							Item.TimeStamp, Nothing}
		Dim oDB As New MSSqlServer
		oDB.ExecStoredProcedure(SProc, _DBConn, MSSqlServer.ReturnValueType.none, MSSqlServer.TIMEOUT_SEC)

		'Storing new TS
		Item.TimeStamp = SProc.TimeStampFieldValue
	End Sub
	''' <summary>
	''' Elimina un Componente della DISTINTA BASE e le specifiche associate
	''' </summary>
	''' <param name="Item">DTArtDistintaBase da eliminare</param>
	Public Sub DelItem(ByRef Item As Componente)
		''Deleting
		Dim SProc As New MSSqlServer.SqlDBStoredProc("uspDelDiBaVend", Nothing, Nothing)
		SProc.ParamNames = {"@IDArtDistintaBaseVend", "@TimeStampCol"}
		SProc.ParamValues = {Item.ID, Item.TimeStamp}
		Dim oDB As New MSSqlServer
		oDB.ExecStoredProcedure(SProc, _DBConn, MSSqlServer.ReturnValueType.none, MSSqlServer.TIMEOUT_SEC)
	End Sub
	''' <summary>
	''' Costruisce un DataTable con la lista dei Componenti
	''' </summary>
	''' <param name="Fields">Elenco dei campi da restituire</param>
	''' <param name="Filter">Filtro</param>
	''' <param name="Sort">Campo di ordinamento</param>
	''' <returns></returns>
	Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
		Dim SQL As String = "SELECT {0} FROM {1}"

		If Fields Is Nothing OrElse Fields.Length = 0 Then
			SQL = String.Format(SQL, "*", "viewArticolo_DistintaBaseVend")
		Else
			SQL = String.Format(SQL, String.Join(",", Fields), "viewArticolo_DistintaBaseVend")
		End If

		If Not String.IsNullOrEmpty(Filter) Then
			SQL &= " WHERE " & Filter
		End If
		If Not String.IsNullOrEmpty(Sort) Then
			SQL &= " ORDER BY " & Sort
		End If

		Dim oDB As New MSSqlServer
		Dim DTab As DataTable = oDB.GetDataTable(SQL, _DBConn, "IDArtDistintaBaseVend", MSSqlServer.TIMEOUT_SEC, Nothing)

		Return DTab
	End Function
	''' <summary>
	''' Copia tutti i campi dati della distinta base all'interno di un DataRow di un DataTable
	''' </summary>
	''' <param name="Item">Componente sorgente</param>
	''' <param name="ItemRow">DataRow di destinazione</param>
	Public Shared Sub Item2DataRow(ByVal Item As Componente, ByRef ItemRow As DataRow)
		ItemRow("IDArtDistintaBaseVend") = Item.ID
		ItemRow("IDArt") = Item.IDArt
		ItemRow("IDArtComponente") = Item.IDArtComponente
		ItemRow("NumRiga") = Item.NumRiga
		ItemRow("IDUnitaMisura") = Item.IDUnitaMisura
		ItemRow("Quantita") = Item.Quantita
		ItemRow("Nota") = Item.Nota
		ItemRow("TimeStampCol") = Nothing

		ItemRow("Codice") = Item.Codice
		ItemRow("Descrizione") = Item.Descrizione
		ItemRow("SiglaUM") = Item.SiglaUM
	End Sub
	''' <summary>
	''' Copia tutti i campi dati di un DataRow del DataTable in un Componente
	''' </summary>
	''' <param name="ItemRow">DataRow sorgente</param>
	''' <returns>Un Componente con i campi compatibili del DataRow</returns>
	Public Shared Function DataRow2Item(ByVal ItemRow As DataRow) As Componente
		Dim ADBV As New Componente
		ADBV.SetDefault()

		With ADBV
			.ID = ItemRow("IDArtDistintaBaseVend")
			.IDArt = ItemRow("IDArt")
			.IDArtComponente = ItemRow("IDArtComponente")
			.NumRiga = ItemRow("NumRiga")
			.IDUnitaMisura = ItemRow("IDUnitaMisura")
			.Quantita = ItemRow("Quantita")
			.Nota = ItemRow("Nota").ToString.Trim

			.Codice = ItemRow("Codice").ToString.Trim
			.Descrizione = ItemRow("Descrizione").ToString.Trim
			.SiglaUM = ItemRow("SiglaUM").ToString.Trim
		End With

		Return ADBV
	End Function
#End Region

#Region "CTors e DTor"
	Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
		Dim oDB As New MSSqlServer
		_DBConn = oDB.OpenDBConn(DBParams, 400, 120)
	End Sub
#End Region

#Region "IDisposable Support"
	Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				If _DBConn.State = ConnectionState.Open Then
					_DBConn.Close()
					_DBConn.Dispose()
					_DBConn = Nothing
				End If
			End If
		End If
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
