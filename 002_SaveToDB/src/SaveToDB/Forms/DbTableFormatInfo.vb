Imports Microsoft.Office.Interop

Namespace SaveToDB.Forms
	''' <summary>
	''' Class containing information about the table format of a grid in a sheet.
	''' </summary>
	''' <remarks>
	''' 1. SavedInWorkbook
	''' 2A. In case of DB table, Connection and QueryObject properties
	''' 2B. In case of a QueryObject found only in the workbook names, Server and Database properties
	''' 3. SavedInDatabase
	''' </remarks>
	Friend Class DbTableFormatInfo
		''' <summary>
		''' Shared by all instances and keyed case-insensitively by ServerDatabaseKey.
		''' LoadConnections clears and rebuilds it on every Load, so it reflects only the last
		''' workbook loaded.
		''' </summary>
		Private Shared Connections As New Dictionary(Of String, Galtario.Data.DbObjectConnection)(StringComparer.OrdinalIgnoreCase)
		''' <summary>
		''' Fallback returned by Connection when the key has no entry. It is shared and replaced by
		''' every constructor, so it carries the path of the most recently passed workbook.
		''' </summary>
		Private Shared EmptyConnection As Galtario.Data.DbObjectConnection
		''' <summary>This sheet is selected by default in table format form</summary>
		Private Shared OnSheetsAppliedCount As Integer = 0
		''' <summary>Table format is saved in workbook names</summary>
		Private Shared InWBAppliedCount As Integer = 0
		''' <summary>Table format is saved in DB table format save query.</summary>
		Private Shared InDBAppliedCount As Integer = 0
		''' <summary>
		''' If this object is selected then the object is sent to DB by the table format save query and/or constant table format save script
		''' </summary>
		Private Shared ToDBAppliedCount As Integer = 0

		Private _sd As DbListObject
		Private _ListObject As Excel.ListObject
		Private _Workbook As Excel.Workbook
		''' <summary>
		''' If ListObject is not nothing then SaveKey must be the same as ListObject's SaveKnobj Key.
		''' In this case the SaveKey recieved in call is discarded and the ListObject's Save key are used in structures and variables.
		''' </summary>
		Private _ObjectSaveKey As String
		''' <summary>
		''' See ServerKey property
		''' </summary>
		Private _ServerDatabaseKey As String
		''' <summary> Table format is saved in workbook (in names sheet) </summary>
		Private _SaveInWB As Boolean
		''' <summary> Table format is saved in the DB object of the table format save query. This may be the same as the DB table of data but does not need to. </summary>
		Private _SaveInDB As Boolean
		''' <summary>
		''' The shared counters include an item only while Apply is True. The SavedInWB and
		''' SavedInDB setters adjust them only in that state.
		''' </summary>
		Private _Apply As Boolean

		''' <param name="wb">wb is needed for VBA function calls.</param>
		Public Sub New(wb As Excel.Workbook)
			_Workbook = wb
			EmptyConnection = New Galtario.Data.DbObjectConnection(_Workbook.Path)
		End Sub

		Friend ReadOnly Property sd As DbListObject
			Get
				Return _sd
			End Get
		End Property
		Public ReadOnly Property ListObject As Excel.ListObject
			Get
				Return _ListObject
			End Get
		End Property
		Public ReadOnly Property Workbook As Excel.Workbook
			Get
				Return _Workbook
			End Get
		End Property
		Public ReadOnly Property QueryObject As String
			Get
				' Entries backed by a grid take the query object from it. Otherwise a single
				' leading "." is dropped when the key is longer than one character, so ".Q" gives
				' "Q" while "." and "Q" are returned as they are.
				If _sd IsNot Nothing Then
					Return _sd.QueryObject
				ElseIf String.IsNullOrEmpty(ObjectSaveKey) OrElse ObjectSaveKey.Length <= 1 OrElse Not ObjectSaveKey.StartsWith(".", StringComparison.Ordinal) Then
					Return ObjectSaveKey
				Else
					Return ObjectSaveKey.Substring(1)
				End If
			End Get
		End Property
		Public Property ObjectSaveKey As String
			Get
				Return _ObjectSaveKey
			End Get
			Set(value As String)
				_ObjectSaveKey = value
			End Set
		End Property
		Private Property ServerDatabaseKey As String
			Get
				Return _ServerDatabaseKey
			End Get
			Set(value As String)
				_ServerDatabaseKey = value
			End Set
		End Property
		Friend ReadOnly Property Connection As Galtario.Data.DbObjectConnection
			Get
				Dim c As Galtario.Data.DbObjectConnection = Nothing
				' ServerDatabaseKey must not be Nothing here, because the dictionary lookup throws
				' on a null key. Load always sets it and uses String.Empty when no key is known.
				If Not Connections.TryGetValue(ServerDatabaseKey, c) Then
					Return EmptyConnection
				End If
				Return c
			End Get
		End Property
		Public ReadOnly Property SheetName As String
			Get
				' Entries without a grid (a table or pivot table) report an empty sheet name, which
				' keeps them out of OnSheetsAppliedCount.
				If _sd Is Nothing Then Return ""
				Return _sd.Worksheet.Name
			End Get
		End Property
		Public ReadOnly Property Server As String 'used for data grid view column
			Get
				Return Connection.ServerDisplayName
			End Get
		End Property
		Public ReadOnly Property Database As String
			Get
				' File-based providers show the file name in the Database column.
				If Connection.Provider.Server.IsDatabaseSupported Then
					Return Connection.Database
				ElseIf Connection.Provider.Server.IsFileNameSupported Then
					Return Connection.FileName
				Else
					Return Connection.Database
				End If
			End Get
		End Property
		''' <summary> Table format is saved in workbook (in names sheet) </summary>
		Public Property SavedInWB As Boolean
			Get
				Return _SaveInWB
			End Get
			Set(value As Boolean)
				' Counts move only on a real change, so setting the same value twice does not
				' count twice.
				If _SaveInWB <> value Then
					_SaveInWB = value
					If _Apply Then InWBAppliedCount += If(value, +1, -1)
				End If
			End Set
		End Property
		''' <summary> Table format is saved in the DB object of the table format save query. This may be the same as the DB table of data but does not need to. </summary>
		Public Property SavedInDB As Boolean
			Get
				Return _SaveInDB
			End Get
			Set(value As Boolean)
				If _SaveInDB <> value Then
					_SaveInDB = value
					If _Apply Then InDBAppliedCount += If(value, +1, -1)
				End If
			End Set
		End Property
		Public Property Apply As Boolean
			Get
				Return _Apply
			End Get
			Set(value As Boolean)
				' Setting and clearing Apply are symmetric. The counters stay balanced only if
				' SheetName and the save query do not change in between; SavedInWB and SavedInDB
				' track their own changes.
				If _Apply <> value Then
					_Apply = value
					Dim delta As Integer = If(value, +1, -1)
					OnSheetsAppliedCount += If(String.IsNullOrEmpty(SheetName), 0, delta)
					InWBAppliedCount += If(SavedInWB, delta, 0)
					InDBAppliedCount += If(SavedInDB, delta, 0)
					ToDBAppliedCount += If(String.IsNullOrEmpty(Connection.DbFormatSaveQuery), 0, delta)
				End If
			End Set
		End Property
		Public ReadOnly Property SavedInWBString As String 'used for data grid view column
			Get
				If SavedInWB Then
					Return Galtario.Core.LocalizationManager.GetString("Yes")
				Else
					Return ""
				End If
			End Get
		End Property
		Public ReadOnly Property SavedInDBString As String 'used for data grid view column
			Get
				If SavedInDB Then
					Return Galtario.Core.LocalizationManager.GetString("Yes")
				Else
					Return ""
				End If
			End Get
		End Property
		''' <summary>
		''' Static property.
		''' Table format is saved selected by default int table format form.
		''' </summary>
		Public Shared ReadOnly Property OnSheetsSelected As Boolean
			Get
				Return OnSheetsAppliedCount > 0
			End Get
		End Property
		''' <summary>
		''' Static property.
		''' Table format is saved selected by default int table format form.
		''' </summary>
		Public Shared ReadOnly Property InWBSelected As Boolean
			Get
				Return InWBAppliedCount > 0
			End Get
		End Property
		''' <summary>
		''' Static property.
		''' Table format is saved selected by default int table format form.
		''' </summary>
		Public Shared ReadOnly Property InDBSelected As Boolean
			Get
				Return InDBAppliedCount > 0
			End Get
		End Property
		''' <summary>
		''' Static property.
		''' Table format is saved selected by default int table format form.
		''' </summary>
		Public Shared ReadOnly Property ToDBSelected As Boolean
			Get
				Return ToDBAppliedCount > 0
			End Get
		End Property
		''' <summary>
		''' Loads info into connections list from the DB table format load and save queries.
		''' </summary>
		''' <param name="wb">Workbook to load tables from</param>
		Private Shared Sub LoadConnections(ByVal wb As Excel.Workbook)
			' Rebuilt from scratch for each Load; connections from a previously loaded workbook
			' are dropped.
			Connections.Clear()
			Dim connectionStringSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
			'Add connection keys to connectionStringSet
			'Add server keys to connections collection
			'Load missing load and save table format quries
			Dim wbObjects As IEnumerable(Of DbListObject) = DbListObjects.GetListObjects(wb)
			For Each Obj As DbListObject In wbObjects
				' Each distinct Excel connection string, compared case-insensitively, is processed
				' once.
				If Not connectionStringSet.Contains(Obj.Connection.ExcelConnectionString) Then
					connectionStringSet.Add(Obj.Connection.ExcelConnectionString)
					Dim sql As String = Obj.Connection.ServerDatabaseKey
					Dim conn As Galtario.Data.DbObjectConnection = Nothing
					' A connection equal to the one already registered under this key needs no
					' further work.
					If Connections.TryGetValue(sql, conn) AndAlso Galtario.Data.DbObjectConnection.ConnectionEquals(conn, Obj.Connection) Then
						Continue For
					End If
					If conn Is Nothing Then ' save does not work without a valid DB connection information
						conn = New Galtario.Data.DbObjectConnection(wb.Path) With {.ExcelConnectionString = Obj.Connection.ExcelConnectionString}
						Connections.Add(sql, conn)
					End If
					If String.IsNullOrEmpty(conn.DbFormatLoadQuery) Then
						' If the load query cannot be read, the save query is not tried for this
						' connection string either. The placeholder stays registered without
						' queries.
						If Not DbLoader.LoadTableFormatLoadQuery(Obj.Connection) Then
							Continue For
						Else
							' The connection string comes from the object that supplied the query,
							' so conn uses the same connection as that query.
							conn.ExcelConnectionString = Obj.Connection.ExcelConnectionString
							conn.DbFormatLoadQuery = Obj.Connection.DbFormatLoadQuery
						End If
					End If
					' The save query is read only while it is still missing, so the first one
					' found for a key is kept.
					If String.IsNullOrEmpty(conn.DbFormatSaveQuery) AndAlso DbLoader.LoadTableFormatSaveQuery(Obj.Connection) Then
						conn.ExcelConnectionString = Obj.Connection.ExcelConnectionString
						conn.DbFormatSaveQuery = Obj.Connection.DbFormatSaveQuery
					End If
				End If
			Next
		End Sub
		''' <summary>
		''' Adds object save key to list.
		''' </summary>
		''' <param name="wb">Workbook to load tables from</param>
		''' <param name="list">List to load to</param>
		Private Shared Sub LoadObjectSaveKeys(ByVal wb As Excel.Workbook, ByVal list As IList(Of String))
			' If the add-in is not enabled for the workbook, the list is left unchanged.
			If AddInGlobal.AddInEnabled(wb) Then
				Dim objects As List(Of String) = Galtario.ExcelStorage.WorkbookAsDB.GetListNameList(wb, "SaveToDB_Data", "Column Properties of object [")
				For i As Integer = 0 To objects.Count - 1
					' prefix for column name is "Column Properties of object ["
					' suffix for column name is "]:"
					' objects name start with '.' if the set is a query, else contains server and db key
					Dim objectSaveKey As String = objects(i).Substring(0, objects(i).Length - 1).Substring(objects(i).IndexOf("["c) + 1)
					If Not String.IsNullOrEmpty(objectSaveKey) Then list.Add(objectSaveKey)
				Next
			End If
		End Sub
		''' <summary>
		''' Loads info into tableFormatInfoList from all sources (wb object grids, names, db query objects, DB tables of data).
		''' </summary>
		''' <param name="wb">Workbook to load tables from</param>
		''' <param name="tableFormatInfoList">List to load to</param>
		Friend Shared Sub Load(ByVal wb As Excel.Workbook, ByVal tableFormatInfoList As IList)
			'clear counts
			OnSheetsAppliedCount = 0
			' All counters are reset before new instances are created, so the selections reflect
			' only this load.
			InWBAppliedCount = 0
			InDBAppliedCount = 0
			ToDBAppliedCount = 0
			LoadConnections(wb)
			'Find Server Database Key for every object in Connections
			Dim objectToServerDatabaseKey As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
			' Every lookup key in this method is ServerDatabaseKey + "." + ObjectSaveKey.
			Dim tableFormatDictionary As New Dictionary(Of String, DbTableFormatInfo)(StringComparer.OrdinalIgnoreCase) 'serverdatabaseKey + "." + objectSaveKey

			'Load objects from table grid content
			For Each ListObject As DbListObject In DbListObjects.GetListObjects(wb)
				'Use the 'save' key
				If Not ListObject.IsConnectedTable OrElse String.IsNullOrEmpty(ListObject.ObjectSaveKey) Then Continue For
				'Don't show table info if sheet is Very Hidden
				If ListObject.Worksheet.Visible = Excel.XlSheetVisibility.xlSheetVeryHidden Then Continue For
				Dim info As New DbTableFormatInfo(wb) With {._sd = ListObject, ._ListObject = ListObject.ListObject, .ObjectSaveKey = ListObject.ObjectSaveKey, .ServerDatabaseKey = ListObject.Connection.ServerDatabaseKey}
				tableFormatInfoList.Add(info)
				Dim infoKey As String = info.ServerDatabaseKey + "." + info.ObjectSaveKey
				' A second grid with the same key replaces this dictionary entry, but both entries
				' stay in tableFormatInfoList.
				tableFormatDictionary(infoKey) = info
				' When two grids share an ObjectSaveKey, the later grid's server key wins.
				objectToServerDatabaseKey(info.ObjectSaveKey) = info.ServerDatabaseKey
			Next
			'Objects downloaded from DB have SavedInDB=True
			Dim frmDBObjects As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) 'serverdatabaseKey + "." + objectSaveKey
			For Each conn As Galtario.Data.DbObjectConnection In Connections.Values
				If Not String.IsNullOrEmpty(conn.DbFormatLoadQuery) Then
					Dim objects As New List(Of String)
					'loads object list using query but not table format
					If Not DbLoader.LoadObjectsWithTableFormats(conn, objects) Then
						' After a failed load the message is shown and processing continues with
						' whatever objects were returned.
						DbLoader.ShowLastMessage()
					End If
					Dim sdKey As String = conn.ServerDatabaseKey
					For i As Integer = 0 To objects.Count - 1
						Dim tableFormatDictionaryKey As String = sdKey + "." + objects(i)
						frmDBObjects.Add(tableFormatDictionaryKey)
					Next
				End If
			Next

			'Add info keys to visible grids found in wb form to objectToServerDatabaseKey
			Dim gridList As New List(Of DbObjectGridInfo)
			FormWorkbookInfo.LoadObjects(wb, gridList)
			For i As Integer = 0 To gridList.Count - 1
				Dim gridInfo As DbObjectGridInfo = gridList(i)
				' Grids from the workbook form override server keys taken from the table grids.
				objectToServerDatabaseKey(gridInfo.ObjectSaveKey) = gridInfo.ServerDatabaseKey
				gridInfo = Nothing
			Next

			'Add info keys to name found in wb form to objectToServerDatabaseKey
			'Add info keys to name found in wb form to tabeFormatDictionary
			Dim objectsInWB As New List(Of String)
			LoadObjectSaveKeys(wb, objectsInWB)
			Dim frmWbObjects As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) 'serverdatabaseKey + "." + objectSaveKey
			'Read tableFormatDictionary again and add values.
			For Each objectSaveKeyName As String In objectsInWB
				Dim key As String = objectSaveKeyName
				' key serves only the emptiness test, so in effect a bare "." is skipped.
				If key.StartsWith(".", StringComparison.Ordinal) AndAlso key.LastIndexOf("."c) = 0 Then key = key.Substring(1)
				If String.IsNullOrEmpty(key) Then Continue For
				Dim sdKey As String = Nothing
				If Not objectToServerDatabaseKey.TryGetValue(objectSaveKeyName, sdKey) Then
					' Names with no known server key get an empty one, so ".Q" is looked up as
					' "..Q".
					sdKey = String.Empty
				End If
				Dim frmWbObjectsKey As String = sdKey + "." + objectSaveKeyName
				frmWbObjects.Add(frmWbObjectsKey)
				Dim info As DbTableFormatInfo = Nothing
				If Not tableFormatDictionary.TryGetValue(frmWbObjectsKey, info) Then
					' Created from names alone, these entries have no grid: the sheet name is
					' empty and SaveInWorkbook and LoadFromWorkbook do nothing for them.
					info = New DbTableFormatInfo(wb) With {.ObjectSaveKey = objectSaveKeyName, .ServerDatabaseKey = sdKey}
					tableFormatInfoList.Add(info)
					tableFormatDictionary(frmWbObjectsKey) = info
				End If
				With info
					' Apply is still False here, so these assignments leave the counters
					' unchanged.
					.SavedInWB = True
					.SavedInDB = frmDBObjects.Contains(frmWbObjectsKey)
				End With
			Next
			' Second pass for grid entries not matched by a name. Entries already marked SavedInWB
			' are left as they are.
			For Each info As DbTableFormatInfo In tableFormatInfoList
				If Not info.SavedInWB Then
					With info
						Dim key As String = .ServerDatabaseKey + "." + .ObjectSaveKey
						.SavedInWB = frmWbObjects.Contains(key)
						.SavedInDB = frmDBObjects.Contains(key)
					End With
				End If
			Next
		End Sub
		''' <summary>
		''' Save format in DB by executing DbFormatSaveQuery statement.
		''' </summary>
		''' <param name="skipPivotViews"></param>
		''' <returns>
		''' If <see cref="DbLoader.SaveTableFormat"/> fails returns false, else returns true.
		''' </returns>
		Friend Function SaveInDatabase(ByRef skipPivotViews As Boolean) As Boolean
			'save the format of objects in list to DB by executing DbFormatSaveQuery statement.
			Dim tableFormatXml As String = DbTableFormat.LoadFormatXML(Workbook, ObjectSaveKey, False, skipPivotViews)
			' Doubles each single quote, the SQL literal escape, so a'b becomes a''b.
			tableFormatXml = tableFormatXml.Replace("'", "''")
			If Not DbLoader.SaveTableFormat(Connection, QueryObject, tableFormatXml) Then
				Return False
			Else
				' SavedInDB changes only after a successful save.
				SavedInDB = True
			End If
			Return True
		End Function
		''' <summary>
		''' Load format from DB by executing DbFormatLoadQuery statement.
		''' </summary>
		''' <returns>
		''' If query is available returns the value returned by <see cref="DbLoader.LoadTableFormat"/>.
		'''	Else if query is unavailable returns true.</returns>
		Friend Function LoadFromDatabase() As Boolean
			'Load format form DB using the DbFormatLoadQuery
			If String.IsNullOrEmpty(Connection.DbFormatLoadQuery) Then Return True

			Dim fmt As String = Nothing
			If Not DbLoader.LoadTableFormat(Connection, QueryObject, fmt) Then
				Return False
			End If
			' An empty result leaves the workbook format and SavedInWB untouched.
			If Not String.IsNullOrEmpty(fmt) Then
				DbTableFormat.SaveFormatXML(Workbook, ObjectSaveKey, fmt)
				SavedInWB = True
			End If
			Return True
		End Function
		''' <summary>
		''' Clear format in DB by executing DbFormatSaveQuery statement.
		''' </summary>
		''' <returns>
		''' If query is available returns the value returned by <see cref="DbLoader.SaveTableFormat"/>, which may be true or false.
		'''	Else if query is unavailable returns true.
		''' </returns>
		Friend Function ClearInDatabase() As Boolean
			'Clear format in DB by executing the DbFormatSaveQuery statement with a null format
			If String.IsNullOrEmpty(Connection.DbFormatSaveQuery) Then Return True
			' A Nothing format clears the saved format in the database.
			If Not DbLoader.SaveTableFormat(Connection, QueryObject, Nothing) Then
				Return False
			Else
				SavedInDB = False
			End If
			Return True
		End Function
		''' <summary>
		''' Save format in workbook (names sheet).
		''' </summary>
		Friend Sub SaveInWorkbook()
			'save the format of the object with key objectSaveKey to names sheet of the workbook
			If sd Is Nothing Then Exit Sub
			Dim app As Excel.Application = sd.Worksheet.Application
			' Screen updating is switched off only if it was on, and Finally restores the previous
			' state.
			Dim screenUpdating As Boolean = app.ScreenUpdating
			If screenUpdating Then app.ScreenUpdatingLogged("DbTableFormatInfo.SaveInWorkbook", False)
			Try
				' A pivot table's layout, fields and hidden items are saved under the same key.
				If sd.PivotTable IsNot Nothing Then
					Galtario.ExcelFormats.ExcelTableFormat.SaveFormat(sd.PivotTable, sd.ObjectSaveKey, "SaveToDB_Data")
					Exit Try
				End If
				' Save and load both run with the column translation undone and then reapplied. If
				' SaveFormat throws, the columns stay untranslated, because only screen updating
				' is restored in Finally.
				DbColumnTranslation.RestoreTranslatedColumns(sd)
				Galtario.ExcelFormats.ExcelTableFormat.SaveFormat(sd.ListObject, sd.ObjectSaveKey, "SaveToDB_Data", False, True, sd.CanHasValidation)
				DbColumnTranslation.TranslateColumns(sd)
			Finally
				app.ScreenUpdatingLogged("DbTableFormatInfo.SaveInWorkbook", screenUpdating)
			End Try
			' Not reached when the save throws, so SavedInWB stays as it was.
			SavedInWB = True
		End Sub
		''' <summary>
		''' Load format from workbook (names sheet).
		''' </summary>
		Friend Sub LoadFromWorkbook()
			'load the format of the objects with key objectSaveKey from the workbook names
			If Not (SavedInWB And Not (sd Is Nothing)) Then Exit Sub
			Dim app As Excel.Application = sd.Worksheet.Application
			app.ScreenUpdatingLogged("DbTableFormatInfo.LoadFromWorkbook", False)
			Try
				If sd.PivotTable IsNot Nothing Then
					Galtario.ExcelFormats.ExcelTableFormat.LoadFormat(sd.PivotTable, sd.ObjectSaveKey, "SaveToDB_Data")
					Exit Try
				End If
				DbColumnTranslation.RestoreTranslatedColumns(sd)
				Galtario.ExcelFormats.ExcelTableFormat.LoadFormat(sd.ListObject, sd.ObjectSaveKey, "SaveToDB_Data", False, True, Nothing)
				DbColumnTranslation.TranslateColumns(sd)
			Finally
				' Screen updating is always switched on here, whatever it was before the call.
				app.ScreenUpdatingLogged("DbTableFormatInfo.LoadFromWorkbook", True)
			End Try
		End Sub
		''' <summary>
		''' Clear format in workbook (names sheet).
		''' </summary>
		Friend Sub ClearInWorkbook()
			'clear the format of the object with key objectSaveKey from the workbook names
			If Not SavedInWB Then Exit Sub
			' Works from Workbook and ObjectSaveKey alone, so entries without a grid can be
			' cleared too.
			Galtario.ExcelFormats.ExcelTableFormat.ClearFormat(Workbook, ObjectSaveKey, "SaveToDB_Data")
			SavedInWB = False
		End Sub
		''' <summary>
		''' Removes the applied table format from the table.
		''' </summary>
		Friend Sub ClearTableFormat()
			'Clear the default table format from sheet of table identified by ListObject
			If ListObject Is Nothing Then Exit Sub
			With ListObject.Application
				.ScreenUpdatingLogged("DbTableFormatInfo.ClearTableFormat", False)
				Try
					ListObject.Range.ClearFormats()
					With ListObject.Range.Validation
						.Delete()
						' Replaces any validation with an input-only rule, which accepts any
						' value.
						.Add(Excel.XlDVType.xlValidateInputOnly, Excel.XlDVAlertStyle.xlValidAlertStop, Excel.XlFormatConditionOperator.xlBetween)
						.IgnoreBlank = True
						.InCellDropdown = True
						.ShowInput = True
						.ShowError = True
					End With
				Finally
					.ScreenUpdatingLogged("DbTableFormatInfo.ClearTableFormat", True)
				End Try
			End With
		End Sub
		''' <summary>
		''' Applies the default table format to the table identified by ListObject.
		''' </summary>
		Friend Sub ApplyDefaultFormat()
			'Load the default table format to the sheet of table identified by ListObject
			If ListObject Is Nothing Then Exit Sub
			With ListObject.Application
				.ScreenUpdatingLogged("DbTableFormatInfo.ApplyDefaultFormat", False)
				Try
					DbTableFormat.LoadDefaultFormat(DbListObjects.GetDbListObject(ListObject))
				Finally
					.ScreenUpdatingLogged("DbTableFormatInfo.ApplyDefaultFormat", True)
				End Try
			End With
		End Sub
	End Class
End Namespace
