Imports System.Data.SqlClient
Imports TPCommon
Imports TPCommonDB

Public Class ArticoliForn
	Implements IDisposable

	Public Const TableName As String = "Fornitore_Articoli"
	Public Const ViewName As String = "viewFornitore_Articoli"

	Public Const TableField_ID As String = "IDArtForn"
	Public Const TableField_IDFornitore As String = "IDFornitore"
	Public Const TableField_IDArt As String = "IDArt"
	Public Const TableField_CodArtForn As String = "CodArtForn"
	Public Const TableField_Descrizione As String = "Descrizione"
	Public Const TableField_PezziCartone As String = "PezziCartone"
	Public Const TableField_PalletNumImballiStrato As String = "PalletNumImballiStrato"
	Public Const TableField_PalletNumImballi As String = "PalletNumImballi"
	Public Const TableField_PalletNumStrati As String = "PalletNumStrati"
	Public Const TableField_FLAttivo As String = "FLAttivo"
	Public Const TableField_TimeStampCol As String = "TimeStampCol"

	Public Const TableField_CodForn As String = "CodForn"
	Public Const TableField_DescrForn As String = "DescrForn"
	Public Const TableField_FLEsportato As String = "FLEsportato"
	Public Const TableField_Nota As String = "Nota"

	Public Const TableField_CodArt As String = "CodArt"
	Public Const TableField_DescrArt As String = "DescrArt"
	Public Const TableField_CodStatoArt As String = "CodStatoArt"

	Public Enum CheckItemResult As Integer

		OK = 0
		FornitoreObbligatorio = 1
		CodiceObbligatorio = 2
		CodiceAssociatoAltroArticolo = 3
		ArticoloGiaAssociato = 4

	End Enum

	Public Structure ArticoloForn
		Public ID As Long
		Public IDFornitore As Integer
		Public IDArt As Integer
		Public CodArtForn As String
		Public Descrizione As String
		Public NumRigaListino As Integer
		Public PezziCartone As Integer
		Public PalletNumImballiStrato As Short
		Public PalletNumImballi As Short
		Public PalletNumStrati As Short
		Public Attivo As Boolean
		Public Nota As String
		Public TimeStamp As Object

		Public CodForn As String
		Public DescrForn As String

		Public CodArt As String
		Public DescrArt As String

		Public Sub SetDefault()
			Me.ID = -1
			Me.IDFornitore = -1
			Me.IDArt = -1
			Me.CodArtForn = String.Empty
			Me.Descrizione = String.Empty
			Me.NumRigaListino = 0
			Me.PezziCartone = 1
			Me.PalletNumImballiStrato = 0
			Me.PalletNumImballi = 0
			Me.PalletNumStrati = 0
			Me.Attivo = True
			Me.Nota = String.Empty
			Me.TimeStamp = Nothing
			Me.CodForn = String.Empty
			Me.DescrForn = String.Empty
			Me.CodArt = String.Empty
			Me.DescrArt = String.Empty
		End Sub
	End Structure

	Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal IDFornitore As Integer, ByVal IDArt As Integer) As Boolean

		Dim SQL As String = String.Format("SELECT COUNT(*) FROM {0} WHERE IDFornitore = {1} AND IDArt <> {2} AND CodArtForn = '{3}'", TableName, IDFornitore, IDArt, Codice.Trim.Replace("'", "''"))
		Dim DBData As New MSSqlServer

		Return (CInt(DBData.ExecuteScalar(SQL, _DBConn)) = 0)
	End Function

	Private _DBConn As SqlConnection = Nothing
	Private _DBParams As MSSqlServer.DBParameters

	Public Sub InitDBConn(ByVal DBParams As MSSqlServer.DBParameters)
		Dim DBData As New MSSqlServer

		_DBConn = DBData.OpenDBConn(DBParams, 400, 120)
	End Sub

	''' <summary>
	''' Ottiene l'ID di un articolo del fornitore specificato.
	''' </summary>
	''' <param name="IDFornitore">ID fornitore.</param>
	''' <param name="CodArtForn">Codice articolo fornitore.</param>
	''' <returns>ID dell'articolo o -1 se non trovato.</returns>
	Public Function GetItemIDArt(ByVal IDFornitore As Integer, ByVal CodArtForn As String) As Integer

		Dim Res As Integer = -1
		If String.IsNullOrWhiteSpace(CodArtForn) Then Return Res

		Dim DBData As New MSSqlServer()
		Dim Objres As Object = DBData.ExecuteScalar(String.Format("SELECT IDArt FROM Fornitore_Articoli WHERE IDFornitore = {0} AND CodArtForn = '{1}'", IDFornitore, CodArtForn.Replace("'", "''")), _DBConn)

		If Objres IsNot Nothing AndAlso
		   Not IsDBNull(Objres) Then
			Res = CInt(Objres)
		End If

		Return Res
	End Function

	''' <summary>
	''' Ottiene l'ID di un articolo del fornitore specificato.
	''' </summary>
	''' <param name="IDArtForn">ID codice articolo fornitore.</param>
	''' <returns>ID dell'articolo o -1 se non trovato.</returns>
	Public Function GetItemIDArt(ByVal IDArtForn As Long) As Integer

		Dim Res As Integer = -1

		Dim DBData As New MSSqlServer()
		Dim Objres As Object = DBData.ExecuteScalar(String.Format("SELECT IDArt FROM Fornitore_Articoli WHERE IDArtForn = {0}", IDArtForn), _DBConn)

		If Objres IsNot Nothing AndAlso
		   Not IsDBNull(Objres) Then
			Res = CInt(Objres)
		End If

		Return Res
	End Function

	''' <summary>
	''' Ottiene l'ID del codice articolo del fornitore specificato.
	''' </summary>
	''' <param name="IDFornitore">ID fornitore.</param>
	''' <param name="CodArtForn">Codice articolo fornitore.</param>
	''' <returns>ID del codice articolo fornitore o -1 se non trovato.</returns>
	Public Function GetItemID(ByVal IDFornitore As Integer, ByVal CodArtForn As String) As Long

		Dim Res As Long = -1
		If String.IsNullOrWhiteSpace(CodArtForn) Then Return Res

		Dim DBData As New MSSqlServer
		Dim Objres As Object = DBData.ExecuteScalar(String.Format("SELECT IDArtForn FROM Fornitore_Articoli WHERE IDFornitore = {0} AND CodArtForn = '{1}'", IDFornitore, CodArtForn.Replace("'", "''")), _DBConn)

		If Objres IsNot Nothing AndAlso
		   Not IsDBNull(Objres) Then
			Res = CLng(Objres)
		End If

		Return Res
	End Function

	''' <summary>
	''' Ottiene la lista degli ID degli articoli in base al filtro specificato.
	''' </summary>
	''' <param name="Filter">Filtro specificato (opzionale).</param>
	''' <param name="Sort">Ordinamento specificato (opzionale).</param>
	''' <returns>Lista degli ID.</returns>
	Public Function GetItemIDs(Optional ByVal Filter As String = Nothing,
							   Optional ByVal Sort As String = Nothing) As Long()

		Dim SQL As String = String.Format("SELECT {0} FROM {1}", TableField_ID, TableName)
		If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter
		If Not String.IsNullOrWhiteSpace(Sort) Then SQL &= " ORDER BY " & Sort

		Dim R() As Long = {}
		Dim DBData As New MSSqlServer
		Dim DRItem As SqlDataReader = DBData.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)

		While DRItem.Read()
			ReDim Preserve R(R.GetUpperBound(0) + 1)
			R(R.GetUpperBound(0)) = CLng(DRItem(TableField_ID))
		End While
		DRItem.Close()

		Return R
	End Function

	''' <summary>
	''' Ottiene l'ultimo articolo inserito nel listino per il fornitore specificato.
	''' </summary>
	''' <param name="IDPV">Punto vendita.</param>
	''' <param name="IDFornitore">ID fornitore.</param>
	''' <param name="IDArt">ID articolo.</param>
	''' <returns>ID dell'articolo o -1 se non trovato.</returns>
	Public Function GetLastItemID(ByVal IDPV As Integer,
								  ByVal IDFornitore As Integer,
								  ByVal IDArt As Integer) As Long

		Dim SPProp As New MSSqlServer.StoredProcedureProperty("uspGetLastIDArtForn", Nothing, "@IDArtForn")
		SPProp.ParametersName = {"@IDPV", "@IDFornitore", "@IDArt", "@IDArtForn"}
		SPProp.ParametersValue = {IDPV, IDFornitore, IDArt, -1L}

		Dim DBData As New MSSqlServer
		DBData.ExecStoredProcedure(SPProp, _DBConn, MSSqlServer.ReturnValueType.SPReturnValue, 360)

		Return CInt(SPProp.IDFieldValue)
	End Function

	''' <summary>
	''' Ottiene l'ultimo codice fornitore inserito per l'articolo specificato.
	''' </summary>
	''' <returns>ID del codice articolo fornitore o -1 se non trovato.</returns>
	Public Function GetLastItemID(ByVal IDArt As Integer) As Long
		Dim Res As Long = -1

		Dim SQL As String = String.Format("SELECT TOP 1 IDArtForn " &
										  "FROM Fornitore_Articoli " &
										  "WHERE IDArt = {0} " &
										  "ORDER BY DataInserimento DESC",
										  IDArt)

		Dim DBData As New MSSqlServer
		Dim RetVal As Object = DBData.ExecuteScalar(SQL, _DBConn)
		If RetVal IsNot Nothing AndAlso
		   Not IsDBNull(RetVal) Then
			Res = CLng(RetVal)
		End If

		Return Res
	End Function

	''' <summary>
	''' Legge il codice di un Articolo del Fornitore dal database per un determinato ID.
	''' </summary>
	''' <param name="IDArtForn">ID del codice articolo fornitore da leggere.</param>
	''' <returns>Restituisce il codice articolo fornitore letto.</returns>
	Public Function GetItemCode(ByVal IDArtForn As Long) As String

		Dim SQL As String = String.Format("SELECT {0} FROM {1} WHERE IDartForn = {2}", TableField_CodArtForn, TableName, IDArtForn)
		Dim DBData As New MSSqlServer
		Dim ResCod As Object = DBData.ExecuteScalar(SQL, _DBConn)

		Return (Convert.ToString(ResCod))
	End Function

	''' <summary>
	''' Legge un Articolo del Fornitore dal database per un determinato ID.
	''' </summary>
	''' <param name="IDArtForn">ID del codice articolo fornitore da leggere.</param>
	''' <returns>Restituisce l'articolo fornitore letto.</returns>
	Public Function GetItem(ByVal IDArtForn As Long) As ArticoloForn

		Dim SQL As String = String.Format("SELECT * FROM {0} WHERE IDArtForn = {1}", ViewName, IDArtForn)
		Dim DBData As New MSSqlServer
		Dim DRItem As SqlDataReader = DBData.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)

		Dim Item As New ArticoloForn

		Item.SetDefault()

		Using DRItem
			If DRItem.Read() Then

				Item.ID = CLng(DRItem(TableField_ID))
				Item.IDFornitore = CInt(DRItem(TableField_IDFornitore))
				Item.IDArt = CInt(DRItem(TableField_IDArt))
				Item.CodArtForn = (DRItem(TableField_CodArtForn).ToString)
				Item.Descrizione = (DRItem(TableField_Descrizione).ToString)
				Item.PezziCartone = CInt(DRItem(TableField_PezziCartone))
				Item.PalletNumImballiStrato = CShort(DRItem(TableField_PalletNumImballiStrato))
				Item.PalletNumImballi = CShort(DRItem(TableField_PalletNumImballi))
				Item.PalletNumStrati = CShort(DRItem(TableField_PalletNumStrati))
				Item.Attivo = CBool(DRItem(TableField_FLAttivo))
				Item.Nota = (DRItem(TableField_Nota).ToString)
				Item.TimeStamp = DRItem(TableField_TimeStampCol)
				Item.CodForn = (DRItem(TableField_CodForn).ToString)
				Item.DescrForn = (DRItem(TableField_DescrForn).ToString)
				Item.CodArt = (DRItem(TableField_CodArt).ToString)
				Item.DescrArt = (DRItem(TableField_DescrArt).ToString)

			End If
			DRItem.Close()
		End Using

		Return Item
	End Function

	''' <summary>
	''' Aggiunge un articolo all'archivio del fornitore.
	''' </summary>
	''' <param name="Item">Item da aggiungere.</param>
	Public Sub AddItem(ByRef Item As ArticoloForn)

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.None, $"Insert Articolo Fornitore: '{Item.IDFornitore} - {Item.IDArt} - {Item.CodArtForn} - {Item.Descrizione}'", Nothing, Nothing)

		Dim SPProp As New MSSqlServer.StoredProcedureProperty("uspInsFornArt", "@TimeStampCol", "@IDArtForn")
		SPProp.ParametersName = {"@IDFornitore",
								 "@IDArt",
								 "@CodArtForn",
								 "@Descrizione",
								 "@NumRigaListino",
								 "@PezziCartone",
								 "@PalletNumImballiStrato",
								 "@PalletNumImballi",
								 "@PalletNumStrati",
								 "@FLAttivo",
								 "@Nota",
								 "@TimeStampCol",
								 "@IDArtForn"}

		SPProp.ParametersValue = {Item.IDFornitore,
								  Item.IDArt,
								  Item.CodArtForn,
								  Item.Descrizione,
								  Item.NumRigaListino,
								  Item.PezziCartone,
								  Item.PalletNumImballiStrato,
								  Item.PalletNumImballi,
								  Item.PalletNumStrati,
								  Item.Attivo,
								  Item.Nota,
								  Nothing,
								  -1}

		Dim DBData As New MSSqlServer
		DBData.ExecStoredProcedure(SPProp, _DBConn, MSSqlServer.ReturnValueType.SPReturnValue, 360)

		Item.ID = CInt(SPProp.IDFieldValue)
		Item.TimeStamp = SPProp.TimeStampFieldValue
	End Sub

	''' <summary>
	''' Aggiorna un articolo del fornitore specificato.
	''' </summary>
	''' <param name="Item">Item da aggiornare.</param>
	Public Sub UpdItem(ByRef Item As ArticoloForn)

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.None, $"Update Articolo Fornitore: '{Item.IDFornitore} - {Item.IDArt} - {Item.CodArtForn} - {Item.Descrizione}'", Nothing, Nothing)

		Dim SPProp As New MSSqlServer.StoredProcedureProperty("uspUpdFornArt", "@TimeStampCol", Nothing)
		SPProp.ParametersName = {"@IDArtForn",
								 "@IDFornitore",
								 "@IDArt",
								 "@CodArtForn",
								 "@Descrizione",
								 "@NumRigaListino",
								 "@PezziCartone",
								 "@PalletNumImballiStrato",
								 "@PalletNumImballi",
								 "@PalletNumStrati",
								 "@FLAttivo",
								 "@Nota",
								 "@OriginalTimeStampCol",
								 "@TimeStampCol"}

		SPProp.ParametersValue = {Item.ID,
								  Item.IDFornitore,
								  Item.IDArt,
								  Item.CodArtForn,
								  Item.Descrizione,
								  Item.NumRigaListino,
								  Item.PezziCartone,
								  Item.PalletNumImballiStrato,
								  Item.PalletNumImballi,
								  Item.PalletNumStrati,
								  Item.Attivo,
								  Item.Nota,
								  Item.TimeStamp,
								  Nothing}

		Dim DBData As New MSSqlServer
		DBData.ExecStoredProcedure(SPProp, _DBConn, MSSqlServer.ReturnValueType.SPReturnValue, 360)

		Item.TimeStamp = SPProp.TimeStampFieldValue
	End Sub

	''' <summary>
	''' Cancella un articolo dell'archivio fornitore.
	''' </summary>
	''' <param name="Item">Item da cancellare.</param>
	Public Sub DelItem(ByRef Item As ArticoloForn)

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.None, $"Delete Articolo Fornitore: '{Item.IDFornitore} - {Item.IDArt} - {Item.CodArtForn} - {Item.Descrizione}'", Nothing, Nothing)

		Dim SPProp As New MSSqlServer.StoredProcedureProperty("uspDelFornArt", Nothing, Nothing)
		SPProp.ParametersName = {"@IDArtForn",
								 "@TimeStampCol"}

		SPProp.ParametersValue = {Item.ID,
								  Item.TimeStamp}

		Dim DBData As New MSSqlServer
		DBData.ExecStoredProcedure(SPProp, _DBConn, MSSqlServer.ReturnValueType.SPReturnValue, 360)

	End Sub

	''' <summary>
	''' Verifica che esista un articolo/fornitore 
	''' </summary>
	''' <param name="CodArt">Codice articolo.</param>
	''' <param name="CodForn">Codice fornitore.</param>
	''' <param name="CodArtForn">Codice articolo fornitore.</param>
	Public Function ItemExist(CodArt As String, CodForn As String, CodArtForn As String) As Boolean

		Dim SQLIns As String = String.Format("SELECT COUNT(*) FROM {0} WHERE CodArt = '{1}' AND CodForn = '{2}' AND CodArtForn = '{3}'", ViewName, Replace(CodArt, "'", "''"), Replace(CodForn, "'", "''"), Replace(CodArtForn, "'", "''"))
		Dim DBData As New MSSqlServer

		Dim Qta As Integer = DBData.ExecuteScalar(SQLIns, _DBConn)
		Return (Qta > 0)

	End Function

	''' <summary>
	''' Ottiene un datatable di ArticoliForn.
	''' </summary>
	''' <param name="Fields">Campi richiesti.</param>
	''' <param name="Filter">Filtro (opzionale).</param>
	''' <param name="Sort">Ordinamento richiesto (opzionale).</param>
	''' <returns>Datatable richiesto.</returns>
	Public Function ItemList(Optional ByVal Fields() As String = Nothing,
							 Optional ByVal Filter As String = Nothing,
							 Optional ByVal Sort As String = Nothing) As DataTable

		Dim SQL As String = "SELECT {0} FROM {1}"

		If Fields Is Nothing OrElse
		   (Fields.Length.Equals(0)) Then
			SQL = String.Format(SQL, "*", ViewName)
		Else
			SQL = String.Format(SQL, String.Join(",", Fields), ViewName)
		End If
		If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter
		If Not String.IsNullOrWhiteSpace(Sort) Then SQL &= " ORDER BY " & Sort

		Dim DBData As New MSSqlServer
		Return DBData.GetDataTable(SQL, _DBConn, TableField_ID, 360)
	End Function

	''' <summary>
	''' Restituisce lo schema della tabella degli articoli.
	''' </summary>
	Public Function ItemListSchema() As DataTable

		Dim DBData As New MSSqlServer
		Return DBData.GetTableSchema(ViewName, _DBConn, Nothing)

	End Function

	''' <summary>
	''' Resetta il numero riga degli articoli.
	''' </summary>
	''' <param name="IDFornitore">Fornitore.</param>
	Sub ResetNumeroRigaListino(ByVal IDFornitore As Integer)
		Dim SQL As String = String.Format("UPDATE {0} SET NumRigaListino = 0 WHERE IDFornitore = {1}", TableName, IDFornitore)
		Dim DBData As New MSSqlServer

		DBData.ExecuteNonQuery(SQL, _DBConn, 30)

	End Sub

	''' <summary>
	''' Controlla le informazioni dell'articolo prima dell'inserimento o aggiornamento.
	''' </summary>
	''' <param name="Item">Item da controllare.</param>
	''' <returns>Esito controlli.</returns>
	Public Function CheckItem(ByRef Item As ArticoloForn) As CheckItemResult

		If Item.IDFornitore = -1 Then Return CheckItemResult.FornitoreObbligatorio
		If String.IsNullOrWhiteSpace(Item.CodArtForn) Then Return CheckItemResult.CodiceObbligatorio
		If Not (CheckUniqueItemCod(Item.CodArtForn, Item.IDFornitore, Item.IDArt)) Then Return CheckItemResult.CodiceAssociatoAltroArticolo

		Return CheckItemResult.OK
	End Function

	''' <summary>
	''' Ottiene il numero totale di record in base al filtro indicato.
	''' </summary>
	''' <param name="Filter">Filtro specificato.</param>
	''' <returns>Totale dei record.</returns>
	Public Function Count(Optional ByVal Filter As String = Nothing) As Integer

		Dim SQL As String = String.Format("SELECT COUNT(*) " &
										  "FROM {0}",
										  TableName)

		If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter

		Dim DBData As New MSSqlServer
		Return DBData.ExecuteScalar(SQL, _DBConn)
	End Function

	''' <summary>
	''' Setta il flag Esportato.
	''' </summary>
	''' <param name="IDArtForn">ID del codice articolo fornitore da aggiornare.</param>
	Public Sub SetExportFlag(ByVal IDArtForn As Long)

		Dim SQLUpd As String = String.Format("UPDATE {0} SET FLEsportato = 1 WHERE IDArtForn = {1}",
											 TableName,
											 IDArtForn)
		Dim DBData As New MSSqlServer

		DBData.ExecuteNonQuery(SQLUpd, _DBConn, 30)
	End Sub


	''' <summary>
	''' Copia un articolo fornitore in un datarow dell'anagrafica.
	''' </summary>
	''' <param name="Item">Item iniziale.</param>
	''' <param name="ItemRow">Datarow di destinazione.</param>
	Public Sub Item2DataRow(ByVal Item As ArticoloForn,
							ByRef ItemRow As DataRow)
		ItemRow(TableField_ID) = Item.ID
		ItemRow(TableField_IDFornitore) = Item.IDFornitore
		ItemRow(TableField_IDArt) = Item.IDArt
		ItemRow(TableField_CodArtForn) = Item.CodArtForn
		ItemRow(TableField_Descrizione) = Item.Descrizione
		ItemRow(TableField_PezziCartone) = Item.PezziCartone
		ItemRow(TableField_PalletNumImballiStrato) = Item.PalletNumImballiStrato
		ItemRow(TableField_PalletNumImballi) = Item.PalletNumImballi
		ItemRow(TableField_PalletNumStrati) = Item.PalletNumStrati
		ItemRow(TableField_FLAttivo) = Item.Attivo
		ItemRow(TableField_FLEsportato) = False
		ItemRow(TableField_Nota) = Item.Nota
		ItemRow(TableField_TimeStampCol) = DBNull.Value
		ItemRow(TableField_CodForn) = Item.CodForn
		ItemRow(TableField_DescrForn) = Item.DescrForn
		ItemRow(TableField_CodArt) = Item.CodArt
		ItemRow(TableField_DescrArt) = Item.DescrArt
		ItemRow(TableField_CodStatoArt) = Articoli.CodStato.Nessuno.ToString("D")
	End Sub

	''' <summary>
	''' Copia un dataRow in un nuovo articolo fornitore.
	''' </summary>
	''' <param name="ItemRow">DataRow da convertire.</param>
	''' <param name="IDArtForn">ID dell'artForn da assegnare o -1 per prenderla dal DataRow.</param>
	''' <returns>Nuovo Item.</returns>
	Public Function DataRow2Item(ByVal ItemRow As DataRow,
								 ByVal IDArtForn As Long) As ArticoloForn

		Dim Item As New ArticoloForn

		Item.SetDefault()

		If IDArtForn.Equals(-1L) Then
			Item.ID = CLng(ItemRow(TableField_ID))
		Else
			Item.ID = IDArtForn
		End If

		Item.IDFornitore = CInt(ItemRow(TableField_IDFornitore))
		Item.IDArt = CInt(ItemRow(TableField_IDArt))
		Item.CodArtForn = (ItemRow(TableField_CodArtForn).ToString.Trim)
		Item.Descrizione = (ItemRow(TableField_Descrizione).ToString.Trim)
		Item.PezziCartone = CInt(ItemRow(TableField_PezziCartone))
		Item.PalletNumImballiStrato = CShort(ItemRow(TableField_PalletNumImballiStrato))
		Item.PalletNumImballi = CShort(ItemRow(TableField_PalletNumImballi))
		Item.PalletNumStrati = CShort(ItemRow(TableField_PalletNumStrati))
		Item.Attivo = CBool(ItemRow(TableField_FLAttivo))
		Item.Nota = (ItemRow(TableField_Nota).ToString.Trim)
		Item.CodForn = (ItemRow(TableField_CodForn).ToString)
		Item.DescrForn = (ItemRow(TableField_DescrForn).ToString)
		Return Item

	End Function

	Public Sub New(ByVal DBParams As MSSqlServer.DBParameters)
		Dim DBData As New MSSqlServer

		_DBParams = DBParams
		_DBConn = DBData.OpenDBConn(_DBParams, 400, 120)
	End Sub

	Public Sub New()
		_DBConn = Nothing
	End Sub

	Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				If _DBConn IsNot Nothing Then
					_DBConn.Close()
					_DBConn.Dispose()
					_DBConn = Nothing
				End If
			End If

		End If
		Me.disposedValue = True
	End Sub

	' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello di Dispose. Modificarlo solo in questo punto.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

End Class
