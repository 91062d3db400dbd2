Imports System.Globalization
Imports Galtario.Data
Imports Excel = Microsoft.Office.Interop.Excel
Imports Galtario.ExcelCore
Imports Galtario.ExcelStorage

Namespace SaveToDB
    ''' <summary>
    ''' Methods for Data List Objects.
    ''' </summary>
    Friend NotInheritable Class DbListObjects

        Private Sub New()
        End Sub

#Region "Fill Translation From QueryList"
        ''' <summary>
        ''' Fill translation fields from query list item.
        ''' </summary>
        Friend Shared Sub UpdateTranslationFromQueryList(connectionInfo As DbConnectedObjectInfo)
            Dim dbInfo = DbQueryList.GetObjectInfo(connectionInfo.Workbook, connectionInfo.Connection, connectionInfo.QueryList, connectionInfo.QueryObject)
            ' When the query list has no item, the existing translated fields are kept.
            If dbInfo IsNot Nothing Then
                ' Update translation only if item has been found
                connectionInfo.TranslatedName = dbInfo.TranslatedName
                connectionInfo.TranslatedDescription = dbInfo.TranslatedDescription
                connectionInfo.TranslatedComment = dbInfo.TranslatedComment
            End If
        End Sub
#End Region

#Region "Get ListObject"
        ''' <summary>
        ''' Get DbListObject for the specified PivotTable.
        ''' </summary>
        Friend Shared Function GetDbListObject(pt As Excel.PivotTable) As DbListObject
            Dim context = New WorksheetContext(CType(pt.Parent, Excel.Worksheet))
            Dim indexName = DbListObject.GetIndexName(pt, context.WorksheetName)
            Dim dbListObjects = LoadWorkbook(context.Workbook)

            Dim lObj As DbListObject = Nothing
            ' A miss, or an entry last seen on another sheet, means the cache is stale. A full
            ' rescan runs and the lookup is retried, and the result can still be Nothing.
            If Not dbListObjects.TryGetValue(indexName, lObj) OrElse
                    Not String.Equals(lObj.LastSheetName, context.WorksheetName, StringComparison.Ordinal) Then

                CheckListObjectListChanges(context, True)
                dbListObjects.TryGetValue(indexName, lObj)
            Else
                ' The cached entry is current apart from possibly its position, so only the
                ' address is refreshed.
                lObj.UpdateAddress(pt)
            End If

            Return lObj
        End Function

        ''' <summary>
        ''' Get DbListObject for the specified ListObject.
        ''' </summary>
        Friend Shared Function GetDbListObject(lo As Excel.ListObject) As DbListObject
            If lo Is Nothing Then
                Return Nothing
            End If

            Dim context = New WorksheetContext(CType(lo.Parent, Excel.Worksheet))
            Dim name = lo.Name
            Dim dbListObjects = LoadWorkbook(context.Workbook)

            Dim lObj As DbListObject = Nothing
            If Not dbListObjects.TryGetValue(name, lObj) OrElse
                    Not String.Equals(lObj.LastSheetName, context.WorksheetName, StringComparison.Ordinal) Then

                CheckListObjectListChanges(context, True)
                dbListObjects.TryGetValue(name, lObj)
            Else
                lObj.UpdateAddress(lo)
            End If

            Return lObj
        End Function

        ''' <summary>
        ''' Get DbListObject with the specified name.
        ''' </summary>
        Friend Shared Function GetDbListObjectByName(wb As Excel.Workbook, name As String) As DbListObject
            Dim dbListObjects = LoadWorkbook(wb)

            Dim lObj As DbListObject = Nothing
            If dbListObjects.TryGetValue(name, lObj) Then
                Return lObj
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Get free list object name based on the specified base name.
        ''' </summary>
        Friend Shared Function GetFreeListObjectName(wb As Excel.Workbook, baseName As String) As String
            Dim dbListObjects = LoadWorkbook(wb)

            ' The first unused suffix is returned. For example, with "T_1" and "T_2" taken, base
            ' "T" gives "T_3".
            For i As Integer = 1 To 10000
                Dim indexName = baseName & "_" & i.ToString("G", CultureInfo.InvariantCulture)
                If Not dbListObjects.ContainsKey(indexName) Then
                    Return indexName
                End If
            Next

            ' When all 10000 suffixes are taken, baseName is returned unchanged.
            Return baseName
        End Function

        ''' <summary>
        ''' Get list of all DbListObjects in the specified list.
        ''' </summary>
        Friend Shared Function GetListObjects(wb As Excel.Workbook) As IList(Of DbListObject)
            ' Only objects flagged IsSaveToDbTable are returned; GetAllListObjects returns every
            ' object on a sheet.
            Dim result As IList(Of DbListObject) = New List(Of DbListObject)()
            For Each lo In LoadWorkbook(wb).Values
                If lo.IsSaveToDbTable Then
                    result.Add(lo)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Get list of valid DbListObjects in the specified sheet.
        ''' </summary>
        Friend Shared Function GetListObjects(ws As Excel.Worksheet) As IList(Of DbListObject)
            Dim wb = CType(ws.Parent, Excel.Workbook)
            Dim sheetName = ws.Name

            Dim result As IList(Of DbListObject) = New List(Of DbListObject)()
            For Each lo In LoadWorkbook(wb).Values
                If lo.LastSheetName = sheetName AndAlso lo.IsSaveToDbTable Then
                    result.Add(lo)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Get all DbListObjects in the specified sheet.
        ''' </summary>
        Friend Shared Function GetAllListObjects(ws As Excel.Worksheet) As IList(Of DbListObject)
            Dim wb = CType(ws.Parent, Excel.Workbook)
            Dim sheetName = ws.Name

            Dim result As IList(Of DbListObject) = New List(Of DbListObject)()
            For Each lo In LoadWorkbook(wb).Values
                ' This compares the live sheet of the object, while GetListObjects compares
                ' LastSheetName.
                If lo.Worksheet.Name = sheetName Then
                    result.Add(lo)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Get name for the default list object in the worksheet - if any.
        ''' </summary>
        Friend Shared Function GetDefaultListObjectName(wc As WorksheetContext) As String
            ' Check default value from registry
            Dim wb = wc.Workbook
            Dim sheetName = wc.WorksheetName

            Dim indexName As String = Nothing
            Dim dbWorkbook = wc.DbWorkbook
            ' When the workbook was not loaded yet, the default cache is not read. Loading fills
            ' the objects and the value is then detected below.
            If Not dbWorkbook.DbListObjectsLoaded Then
                LoadWorkbook(wb)
            ElseIf dbWorkbook.DefaultListObjects.TryGetValue(sheetName, indexName) Then
                ' If value not loaded, then try detect default value
                If indexName = "_NO" Then
                    Return Nothing
                End If

                Return indexName
            End If

            ' If there are no listobjects, then returns nothing - no default
            If (wc.ListObjectsCount = 0) AndAlso (wc.PivotTablesCount = 0) Then
                Return Nothing
            End If

            ' Check if there is only one listobject valid for the actual sheet
            Dim lastListObject As DbListObject = Nothing
            Dim count = 0
            For Each lo In dbWorkbook.DbListObjects.Values
                If lo.LastSheetName = sheetName AndAlso lo.IsSaveToDbTable Then
                    lastListObject = lo
                    count = count + 1
                    ' The loop only needs to tell zero, one and more than one apart, so it stops
                    ' at the second match.
                    If count > 1 Then
                        Exit For
                    End If
                End If
            Next

            ' If there is only one listobject, set it as default and return with the indexname
            If count = 1 Then
                dbWorkbook.DefaultListObjects.Add(sheetName, lastListObject.IndexName)
                Return lastListObject.IndexName
            End If

            ' There is more than one listobject, there is no default value, mark default value cache, return nothing
            dbWorkbook.DefaultListObjects.Add(sheetName, "_NO")
            Return Nothing
        End Function

        ''' <summary>
        ''' Get any DbListObject.
        ''' </summary>
        ''' <remarks>Gets the listobject for the same worksheet and if that is not there then for the same workbook.</remarks>
        Friend Shared Function GetAnyListObject(ws As Excel.Worksheet) As DbListObject
            ' Lookup order is the active table on the sheet, then any valid table on the sheet,
            ' then any valid table in the workbook.
            Dim lObj As DbListObject = GetActiveDbListObject(ws)
            If lObj IsNot Nothing Then
                Return lObj
            End If

            For Each lo In GetListObjects(ws)
                Return lo
            Next

            Dim wb = CType(ws.Parent, Excel.Workbook)
            For Each lo In GetListObjects(wb)
                Return lo
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Get active DbListObject - if any - in the specified sheet.
        ''' </summary>
        ''' <remarks>There is at most one active DbListObject.</remarks>
        Friend Shared Function GetActiveDbListObject(ws As Excel.Worksheet) As DbListObject
            Return GetActiveDbListObject(New WorksheetContext(ws))
        End Function

        ''' <summary>
        ''' Get active DbListObject - if any - in the specified sheet.
        ''' </summary>
        ''' <param name="wc">Current worksheet context.</param>
        ''' <remarks>There is at most one active DbListObject.</remarks>
        Friend Shared Function GetActiveDbListObject(wc As WorksheetContext) As DbListObject
            Dim loCount = wc.ListObjectsCount
            Dim ptCount = wc.PivotTablesCount

            ' === Only one listobject - this is in 99% cases, return it
            If (loCount = 1) AndAlso (ptCount = 0) Then
                Dim lObj = GetDbListObject(wc.Worksheet.ListObjects(1))
                If Not lObj.IsSaveToDbTable Then
                    ' Cannot detect valid listobject, do default search
                Else
                    Return lObj
                End If
            End If

            ' Only one pivottable
            If (loCount = 0) AndAlso (ptCount = 1) Then
                Dim lObj = GetDbListObject(CType(wc.Worksheet.PivotTables(1), Excel.PivotTable))
                If lObj.IsSaveToDbTable Then
                    Return lObj
                End If
            End If

            ' === Listobject's range contains active cell
            Dim activeRange = wc.Application.ActiveCell
            If loCount > 0 Then
                Dim lo = activeRange.ListObject
                If lo IsNot Nothing Then
                    Dim lObj = GetDbListObject(lo)
                    If lObj.IsSaveToDbTable Then
                        Return lObj
                    End If
                End If
            End If

            ' PivotTable's range contains active cell
            If ptCount > 0 Then
                Dim pt = wc.GetPivotTable(activeRange)
                If pt IsNot Nothing Then
                    Dim lObj = GetDbListObject(pt)
                    If lObj.IsSaveToDbTable Then
                        Return lObj
                    End If
                End If
            End If

            ' === Default value defined by registry
            Dim defaultListName = DbListObjects.GetDefaultListObjectName(wc)
            If String.IsNullOrEmpty(defaultListName) Then
                Return Nothing
            End If

            ' ListObject: find listobject with this name in the worksheet
            If loCount > 0 Then
                For Each lo As Excel.ListObject In wc.Worksheet.ListObjects
                    If lo.Name = defaultListName Then
                        Dim lObj As DbListObject = Nothing
                        ' The name matched a table on the sheet but has no stored entry, so the
                        ' search stops and the stale-default handling below takes over.
                        If Not wc.DbWorkbook.DbListObjects.TryGetValue(defaultListName, lObj) Then
                            Exit For
                        Else
                            Return lObj
                        End If
                    End If
                Next
            End If

            ' PivotTable: find pivottable with this name in the worksheet
            If (ptCount > 0) AndAlso (defaultListName.IndexOf(":"c) > 0) Then
                Dim realPivotTableName = defaultListName.Substring(defaultListName.IndexOf(":"c) + 1)
                For Each pt As Excel.PivotTable In CType(wc.Worksheet.PivotTables(), Excel.PivotTables)
                    If (pt.Name = realPivotTableName) Then
                        Dim lObj As DbListObject = Nothing
                        If Not wc.DbWorkbook.DbListObjects.TryGetValue(defaultListName, lObj) Then
                            Exit For
                        Else
                            Return lObj
                        End If
                    End If
                Next
            End If

            ' No find based on name - no active listobject
            ' Reset default listobject name
            wc.DbWorkbook.DefaultListObjects.Remove(wc.WorksheetName)
            DbListObjects.CheckListObjectListChanges(wc, True)
            Return DbListObjects.GetActiveDbListObject(wc)
        End Function

        ''' <summary>
        ''' Try find ListObject based on object reference parameters.
        ''' </summary>
        Friend Shared Function FindDbListObject(connection As DbObjectConnection, objectInfo As DbObjectInfo, ws As Excel.Worksheet) As DbListObject
            ' === Find an actual (not unloaded) listobject
            For Each lo In DbListObjects.GetListObjects(ws)

                ' Check database
                ' Check schema/name and type
                If DbObjectConnection.DatabaseEquals(connection, lo.Connection) AndAlso
                        DbObjectInfo.EqualSchemaNameType(objectInfo, lo) Then
                    Return lo
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Try find ListObject based on object reference parameters.
        ''' </summary>
        Friend Shared Function FindDbListObject(connection As DbObjectConnection, objectInfo As DbObjectInfo, wb As Excel.Workbook) As DbListObject
            ' === Find an actual (not unloaded) listobject
            For Each lo In DbListObjects.GetListObjects(wb)

                ' Check database
                ' Check schema/name and type
                If DbObjectConnection.DatabaseEquals(connection, lo.Connection) AndAlso
                        DbObjectInfo.EqualSchemaNameType(objectInfo, lo) Then
                    Return lo
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Find the last valid ListObject with the specified connection.
        ''' </summary>
        ''' <remarks>Needed for reuse connection.</remarks>
        Friend Shared Function FindLastDbListObject(connection As DbObjectConnection, ws As Excel.Worksheet) As DbListObject
            ' The last match in dictionary enumeration order wins.
            Dim result As DbListObject = Nothing

            For Each lo In DbListObjects.GetListObjects(ws)

                ' Check database
                If DbObjectConnection.DatabaseEquals(connection, lo.Connection) Then
                    result = lo
                End If
            Next

            Return result
        End Function
#End Region

#Region "Live objects update"
        ''' <summary>
        ''' Check if listobject list changed in sheet and update cache if needed.
        ''' </summary>
        ''' <returns>True if changes found.</returns>
        Friend Shared Function CheckListObjectListChanges(ws As Excel.Worksheet) As Boolean
            Return CheckListObjectListChanges(New WorksheetContext(ws), False)
        End Function

        ''' <summary>
        ''' Check if listobject list changed in sheet and update cache if needed.
        ''' </summary>
        ''' <returns>True if changes found.</returns>
        Friend Shared Function CheckListObjectListChanges(wc As WorksheetContext) As Boolean
            Return CheckListObjectListChanges(wc, False)
        End Function

        ''' <summary>
        ''' Check if listobject list changed in sheet and update cache if needed.
        ''' </summary>
        ''' <returns>True if changes found.</returns>
        Private Shared Function CheckListObjectListChanges(wc As WorksheetContext, fullCheck As Boolean) As Boolean
            Dim listObjectCount As Integer
            ' Only the cached count for this sheet is compared, so a rename that keeps the number
            ' of tables the same is not seen here. Callers whose name lookup misses pass fullCheck
            ' as True to force the full scan.
            If Not fullCheck AndAlso wc.DbWorkbook.ListObjectCounts.TryGetValue(wc.WorksheetName, listObjectCount) AndAlso (listObjectCount = wc.DbListObjectCount) Then
                ' If there are no changes, do not make modifications
                Return False
            End If

            ' Loads workbook: ensures initial values
            Dim dbWb = wc.DbWorkbook
            Dim storedDataObjects = dbWb.DbListObjects
            ' Live names are compared case-insensitively.
            Dim liveListObjects = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim addedListObjects = New List(Of Excel.ListObject)()
            Dim addedPivotTables = New List(Of Excel.PivotTable)()
            Dim removedListObjects = New List(Of DbListObject)()

            Dim changed As Boolean = False
            For Each ws As Excel.Worksheet In wc.Workbook.Worksheets
                ' The per-sheet call sits on the left of OrElse so it runs for every worksheet.
                ' With changed on the left, the scan would stop after the first changed sheet,
                ' liveListObjects would be incomplete, and tables on later sheets would be treated
                ' as removed.
                changed = CheckListObjectListChanges(ws, dbWb, liveListObjects, addedListObjects, addedPivotTables) OrElse changed
            Next

            ' Check if object was removed
            ' If the object still exists (perhaps on another sheet) then ignore - it will be processed during the checks on the other sheet
            For Each lObj In storedDataObjects.Values.ToList()
                ' Live names come from every sheet, so a table that moved to another sheet is
                ' still found here and is not removed.
                If Not liveListObjects.Contains(lObj.LastIndexName) Then
                    removedListObjects.Add(lObj)
                    changed = True
                End If
            Next

            ' Search added listobject that is already exists in removed object and it can be reused
            ' Because index name does not change, it is needed only to check table ranges 
            For i = addedListObjects.Count - 1 To 0 Step -1
                Dim xLo = addedListObjects(i)
                Dim xAddress = xLo.Range().Address()
                For j = removedListObjects.Count - 1 To 0 Step -1
                    Dim lObj = removedListObjects(j)
                    ' The match is by range address only, so a renamed table that still covers the
                    ' same cells keeps its stored settings instead of getting a new object.
                    If lObj.LastAddress = xAddress Then
                        ' Reuse old object for live listobject
                        storedDataObjects.Remove(lObj.LastIndexName)
                        lObj.UpdateListObjectData(xLo)
                        storedDataObjects.Add(lObj.IndexName, lObj)
                        ' The table's name changed, so any cached default for its sheet may point
                        ' to the old name.
                        dbWb.DefaultListObjects.Remove(lObj.Worksheet.Name)
                        removedListObjects.RemoveAt(j)
                        addedListObjects.RemoveAt(i)
                        Exit For
                    End If
                Next
            Next

            ' Search added pivottable that is already exists in removed object and it can be reused
            ' Because index name does not change, it is needed only to check table ranges 
            For i = addedPivotTables.Count - 1 To 0 Step -1
                Dim xPt = addedPivotTables(i)
                Dim xAddress As String = Nothing
                ' TableRange1 is preferred when it can be read, and TableRange2 is the fallback.
                ' If a COMException is thrown, the pivot table is still matched with whatever
                ' address was read before the failure.
                Try
                    xAddress = xPt.TableRange2().Address()
                    Dim tableRange = xPt.TableRange1
                    If tableRange IsNot Nothing Then
                        xAddress = tableRange.Address()
                    End If
                Catch ex As Runtime.InteropServices.COMException
                End Try
                For j = removedListObjects.Count - 1 To 0 Step -1
                    Dim lObj = removedListObjects(j)
                    If lObj.LastAddress = xAddress Then
                        ' Reuse old object for live pivottable
                        storedDataObjects.Remove(lObj.LastIndexName)
                        lObj.UpdateListObjectData(xPt)
                        storedDataObjects.Add(lObj.IndexName, lObj)
                        dbWb.DefaultListObjects.Remove(lObj.Worksheet.Name)
                        removedListObjects.RemoveAt(j)
                        addedPivotTables.RemoveAt(i)
                        Exit For
                    End If
                Next

            Next

            ' Remove not existing listobjects
            For Each lObj In removedListObjects
                lObj.ListObjectRemove()

                ' Remove from dictionary
                storedDataObjects.Remove(lObj.LastIndexName)
                dbWb.DefaultListObjects.Remove(lObj.LastSheetName)
            Next

            ' Create new listobjects
            For Each lo In addedListObjects
                Dim lObj = New DbListObject(lo, dbWb)
                storedDataObjects.Add(lObj.IndexName, lObj)
                UpdateTranslationFromQueryList(lObj)
            Next
            For Each pt In addedPivotTables
                Dim lObj = New DbListObject(pt, dbWb)
                storedDataObjects.Add(lObj.IndexName, lObj)
                UpdateTranslationFromQueryList(lObj)
            Next

            ' Fix workbook data
            If changed Then
                For Each lo In storedDataObjects.Values
                    lo.ResetConnectedObject()
                Next
                DbSaver.SaveDbListObjects(wc.Workbook, storedDataObjects)
            End If
            ' Every caller gets this result, but only the callers that take a worksheet or context
            ' receive it; the internal fullCheck callers ignore it.
            Return changed
        End Function

        ''' <summary>
        ''' Check if listobject list changed in sheet and update cache if needed.
        ''' </summary>
        ''' <returns>True if changes found.</returns>
        Private Shared Function CheckListObjectListChanges(ws As Excel.Worksheet, dbWorkbook As DbWorkbook,
                liveListObjects As ISet(Of String),
                addedLo As IList(Of Excel.ListObject),
                addedPt As IList(Of Excel.PivotTable)) As Boolean
            ' liveListObjects and the added lists are shared across all sheets of one check and
            ' are only appended to here. Removal is decided by the caller once every sheet has
            ' been scanned.
            Dim storedListObjects = dbWorkbook.DbListObjects
            Dim sheetName = ws.Name
            Dim los = ws.ListObjects()
            Dim loCount = los.Count
            Dim ptCount = 0
            Dim changed As Boolean = False

            For loIndex = 1 To los.Count
                Dim lo = los(loIndex)
                ' List object names are used as index names directly. Pivot tables use
                ' GetIndexName with the sheet name, because their names are unique only within a
                ' worksheet.
                Dim indexName = lo.Name
                liveListObjects.Add(indexName)
                Dim lObj As DbListObject = Nothing
                If Not storedListObjects.TryGetValue(indexName, lObj) Then
                    ' Listobject not found: if the address or sheetname is different then it is a new table
                    addedLo.Add(lo)
                    changed = True

                ElseIf lObj.LastSheetName <> sheetName Then
                    ' Changed sheet, remove default cache
                    dbWorkbook.DefaultListObjects.Remove(lObj.LastSheetName)

                    lObj.UpdateListObjectData(lo)
                    dbWorkbook.DefaultListObjects.Remove(sheetName)
                    changed = True
                Else
                    lObj.UpdateAddress(lo)
                End If
            Next

            Dim pts = CType(ws.PivotTables(), Excel.PivotTables)
            ptCount = pts.Count
            For ptIndex = 1 To ptCount
                Dim pt = pts.Item(ptIndex)
                Dim indexName = DbListObject.GetIndexName(pt, sheetName)
                liveListObjects.Add(indexName)
                Dim lObj As DbListObject = Nothing
                If Not storedListObjects.TryGetValue(indexName, lObj) Then
                    ' Listobject not found: if the address or sheetname is different then it is a new table
                    addedPt.Add(pt)
                    changed = True

                ElseIf lObj.LastSheetName <> sheetName Then
                    ' Changed sheet, remove default cache
                    dbWorkbook.DefaultListObjects.Remove(lObj.LastSheetName)

                    lObj.UpdateListObjectData(pt)
                    dbWorkbook.DefaultListObjects.Remove(sheetName)
                    changed = True
                Else
                    lObj.UpdateAddress(pt)
                End If
            Next

            ' This count is what the fast path in the context overload compares against on the
            ' next check.
            dbWorkbook.ListObjectCounts(sheetName) = loCount + ptCount
            Return changed
        End Function

        ''' <summary>
        ''' Load SaveToDB listobjects.
        ''' </summary>
        ''' <returns>The list of listobjects.</returns>
        Private Shared Function LoadWorkbook(wb As Excel.Workbook) As IDictionary(Of String, DbListObject)
            ' With no workbook, an empty dictionary is returned. It is not attached to any
            ' DbWorkbook, so anything added to it is lost.
            If wb Is Nothing Then
                Return New Dictionary(Of String, DbListObject)(StringComparer.OrdinalIgnoreCase)
            End If

            Dim dbWorkbook = DbApplication.GetDbWorkbook(wb)
            Dim result = dbWorkbook.DbListObjects

            ' Loading runs once per workbook. Later structural changes are picked up by
            ' CheckListObjectListChanges, not by reloading.
            If dbWorkbook.DbListObjectsLoaded Then
                Return result
            End If

            ' Collects listobject autoload info
            For Each ws As Excel.Worksheet In wb.Worksheets
                Dim los = ws.ListObjects
                Dim loCount = los.Count

                ' Load listobjects in the sheet: do not load SaveToDB if it is loaded already
                Dim ptCount = 0
                For loIndex = 1 To loCount
                    Dim lo = los.Item(loIndex)
                    Dim cInfo = New DbListObject(lo, dbWorkbook)
                    cInfo.AutoLoad = True
                    ' The indexer is used instead of Add, so a repeated index name overwrites the
                    ' earlier entry instead of throwing.
                    result(cInfo.IndexName) = cInfo
                Next

                ' Load pivottables in the sheet
                Dim pts As Excel.PivotTables = Nothing
                ' Reading pivot tables can fail with a COMException. The sheet is then counted as
                ' having no pivot tables, even if some were already added to result.
                Try
                    pts = CType(ws.PivotTables(), Excel.PivotTables)
                    ptCount = pts.Count
                    For ptIndex = 1 To ptCount
                        Dim pt = pts.Item(ptIndex)
                        Dim cInfo = New DbListObject(pt, dbWorkbook)
                        cInfo.AutoLoad = True
                        result(cInfo.IndexName) = cInfo
                    Next
                Catch ex As Runtime.InteropServices.COMException
                    ptCount = 0
                End Try

                ' Save listobject count for the sheets
                dbWorkbook.ListObjectCounts(ws.Name) = loCount + ptCount
            Next

            If result.Count > 0 Then
                ' Stored settings are applied only when there is at least one table. Translations
                ' are filled afterwards, since they read Connection, QueryList and QueryObject.
                DbSaver.LoadDbListObjects(wb, result)

                For Each lo In result.Values
                    UpdateTranslationFromQueryList(lo)
                Next
            End If
            ' The flag is set even when the workbook has no tables, so the sheet scan is not
            ' repeated.
            dbWorkbook.DbListObjectsLoaded = True

            Return result
        End Function
#End Region

#Region "PivotTable Removing"
        ''' <summary>
        ''' Remove PivotTable - if it exists.
        ''' </summary>
        Friend Shared Sub RemovePivotTable(pt As Excel.PivotTable, saveData As Boolean)
            Dim wc = New WorksheetContext(CType(pt.Parent, Excel.Worksheet))
            RemoveListObject(wc, DbListObject.GetIndexName(pt, wc.WorksheetName), saveData)
        End Sub
#End Region

#Region "ListObject Removing"
        ''' <summary>
        ''' Remove ListObject - if it exists.
        ''' </summary>
        ''' <remarks>After removing this listobject will be no longer an active listobject in the worksheet.</remarks>
        Friend Shared Sub RemoveListObject(lo As Excel.ListObject, saveData As Boolean)
            Dim wc = New WorksheetContext(CType(lo.Parent, Excel.Worksheet))
            ' The remaining objects are reset so the connected object is worked out again without
            ' the removed one.
            RemoveListObject(wc, lo.Name, saveData)

            ' Reset active listobject for all other listobjects
            For Each lObj In wc.DbWorkbook.DbListObjects.Values
                lObj.ResetConnectedObject()
            Next
        End Sub

        ''' <summary>
        ''' Remove ListObject - if it exists.
        ''' </summary>
        Private Shared Sub RemoveListObject(wc As WorksheetContext, indexName As String, saveData As Boolean)
            Dim dbWorkbook = wc.DbWorkbook

            ' Only an entry that exists is saved back. The count and default cache are refreshed
            ' in every case.
            If dbWorkbook.DbListObjects.ContainsKey(indexName) Then
                dbWorkbook.DbListObjects.Remove(indexName)
                If saveData Then
                    DbSaver.SaveDbListObjects(wc.Workbook, dbWorkbook.DbListObjects)
                End If
            End If

            ' The count is refreshed so the next change check does not treat this removal as a new
            ' change.
            dbWorkbook.ListObjectCounts(wc.WorksheetName) = wc.DbListObjectCount

            dbWorkbook.DefaultListObjects.Remove(wc.WorksheetName)
        End Sub
#End Region

#Region "Add listobject"
        ''' <summary>
        ''' Set the flag indicating that the new defined data object will not saved into worksheet.
        ''' </summary>
        Friend Shared Property IsDelayedSave() As Boolean
            Get
                Return _IsDelayedSave
            End Get
            Set(value As Boolean)
                ' If unset and delayed workbook save is defined, then do it
                If _IsDelayedSave AndAlso Not value AndAlso DelayedSaveWorkbook IsNot Nothing Then
                    SaveInWorkbook(DelayedSaveWorkbook)
                    DelayedSaveWorkbook = Nothing
                End If
                _IsDelayedSave = value
            End Set
        End Property
        Private Shared _IsDelayedSave As Boolean

        ''' <summary>
        ''' Store for the delayed save (after avoiding too many contexts in dialog).
        ''' </summary>
        Private Shared DelayedSaveWorkbook As Excel.Workbook

        ''' <summary>
        ''' Add new DbListObject for already existing listobject.
        ''' </summary>
        Friend Shared Sub AddListObject(sd As DbListObject)
            ' Worksheet has changed
            Dim wc = New WorksheetContext(sd.Worksheet)

            Dim dbWorkbook = wc.DbWorkbook
            Dim dbListObjects = dbWorkbook.DbListObjects
            ' An existing entry with the same index name is replaced. Dictionary.Add below would
            ' throw on a duplicate key.
            If dbListObjects.ContainsKey(sd.IndexName) Then
                dbListObjects.Remove(sd.IndexName)
            End If
            dbWorkbook.DefaultListObjects.Remove(wc.WorksheetName)
            ' The count is refreshed so the next change check does not see this table as added.
            dbWorkbook.ListObjectCounts(wc.WorksheetName) = wc.DbListObjectCount

            dbListObjects.Add(sd.IndexName, sd)

            ' If DbObjectListEditor is active, do not save too many
            If IsDelayedSave Then
                DelayedSaveWorkbook = wc.Workbook
            Else
                DbSaver.SaveDbListObjects(wc.Workbook, dbListObjects)
            End If
        End Sub
#End Region

#Region "Save without event - loading, part"
        ''' <summary>
        ''' Saves in the workbook if there were no events.
        ''' </summary>
        ''' <remarks>Calls the method version that has the WorkbookDbData as argument.</remarks>
        Friend Shared Sub SaveInWorkbook(wb As Excel.Workbook)
            SaveInWorkbook(DbApplication.GetDbWorkbook(wb))
        End Sub

        ''' <summary>
        ''' Saves in the workbook if there were no events.
        ''' </summary>
        Friend Shared Sub SaveInWorkbook(dbWorkbook As DbWorkbook)
            Dim lists = dbWorkbook.DbListObjects
            DbSaver.SaveDbListObjects(dbWorkbook.Workbook, lists)
        End Sub

        ''' <summary>
        ''' Save the list object data.
        ''' </summary>
        Friend Shared Sub Save(wb As Excel.Workbook)
            Dim dbWorkbook = DbApplication.GetDbWorkbook(wb)
            Dim encryptPassword = dbWorkbook.EncryptPasswords
            Dim hasRemovedObject As Boolean = False
            Dim hasConnectedObject As Boolean = False

            ' A snapshot is iterated because dead entries are removed from the dictionary inside
            ' the loop.
            For Each lo In dbWorkbook.DbListObjects.Values.ToList()
                If Not lo.IsAlive Then
                    ' Item list recreation is needed
                    If lo.IsConnectedTable Then
                        hasConnectedObject = True
                    End If
                    hasRemovedObject = True
                    lo.ListObjectRemove()
                    dbWorkbook.DbListObjects.Remove(lo.LastIndexName)
                End If

                ' Encrypt if needed
                If encryptPassword AndAlso lo.ListObject IsNot Nothing AndAlso
                    Not String.IsNullOrEmpty(lo.Connection.Password) Then

                    Dim queryTable = lo.ListObject.QueryTable
                    If queryTable IsNot Nothing Then
                        Dim originalConnectionString = DbConnectionStrings.Password(queryTable.Connection.ToString())
                        ' A connection string that is already protected is left as is, so it is
                        ' not protected twice.
                        If Not String.IsNullOrEmpty(originalConnectionString) AndAlso
                            Not PasswordProtection.IsPasswordProtected(originalConnectionString) Then

                            Dim encryptedConnectionString = PasswordProtection.ProtectConnectionString(lo.Connection.ExcelConnectionString)
                            lo.ListObject.QueryTable.Connection = ExcelFunctions.StringToArray(encryptedConnectionString)
                        End If
                    End If
                End If
            Next

            ' If there are objects with removed link, refresh all connected object's status
            If hasRemovedObject Then
                For Each lo In dbWorkbook.DbListObjects.Values
                    lo.ResetConnectedObject()
                Next
            End If

            ' Possibly lost cursor cell was recreated
            If hasConnectedObject Then
                DbSaver.SaveDbListObjects(wb, dbWorkbook.DbListObjects)

                For Each sheet As Excel.Worksheet In wb.Worksheets
                    Dim wc As New WorksheetContext(sheet)
                    ' Counts are refreshed for all sheets so the next change check starts from the
                    ' saved state.
                    dbWorkbook.ListObjectCounts(wc.WorksheetName) = wc.DbListObjectCount
                Next
            End If
        End Sub

        ''' <summary>
        ''' Add in removed items into removed items list
        ''' </summary>
        Friend Shared Sub AddInRemoved(wb As Excel.Workbook)
            Dim dbLists = DbApplication.GetDbWorkbook(wb).DbListObjects

            For Each lo In dbLists.Values
                lo.AddInRemoved()
            Next
        End Sub

        ''' <summary>
        ''' Deletes list objects pointing to the worksheet which are going to be deleted.
        ''' </summary>
        Friend Shared Sub SheetDelete(wb As Excel.Workbook, names() As String)
            Dim changed As Boolean = False
            Dim dbWorkbook = DbApplication.GetDbWorkbook(wb)
            Dim dbListObjects = dbWorkbook.DbListObjects
            ' A snapshot is iterated because entries are removed inside the loop.
            For Each lObj In dbListObjects.Values.ToArray()
                For Each sheetName In names
                    If lObj.LastSheetName = sheetName Then
                        changed = True
                        lObj.ListObjectRemove()
                        dbListObjects.Remove(lObj.LastIndexName)
                        dbWorkbook.DefaultListObjects.Remove(sheetName)
                    End If
                Next
            Next

            ' Remove also QL elements pointing to existing sheets - they are considered to be just deleted
            If AddInGlobal.AddInEnabled(wb) Then
                For Each sheetName In names
                    ' Query list entries are found by the "] on sheet [name]" suffix one at a
                    ' time. The lookup repeats until none is left.
                    Dim qlName = WorkbookAsDB.FindFirstListName(wb, "SaveToDB_Data", String.Format(CultureInfo.InvariantCulture, "] on sheet [{0}]", sheetName))
                    While qlName IsNot Nothing
                        changed = True
                        WorkbookAsDB.ClearData(wb, "SaveToDB_Data", qlName)
                        qlName = WorkbookAsDB.FindFirstListName(wb, "SaveToDB_Data", String.Format(CultureInfo.InvariantCulture, "] on sheet [{0}]", sheetName))
                    End While
                Next
            End If

            ' Save the workbook data: before this reset connected listobject settings to ensure
            ' that the first valid listobject will be the connected one
            If changed Then
                For Each lo In dbWorkbook.DbListObjects.Values
                    lo.ResetConnectedObject()
                Next
                ' The reset before saving, as the comment above says, makes the first valid table
                ' the connected one.
                DbSaver.SaveDbListObjects(wb, dbListObjects)
            End If
        End Sub

        ''' <summary>
        ''' Fix index names for listobjects in the renamed sheet.
        ''' </summary>
        Friend Shared Sub SheetRename(dbWorkbook As DbWorkbook, oldName As String, newName As String)
            Dim dbListObjects = dbWorkbook.DbListObjects
            Dim hasChanged = False
            For Each lObj In dbListObjects.Values.ToArray()
                If lObj.LastSheetName = oldName Then
                    ' Pivot table index names include the sheet name, so they must be re-keyed.
                    ' List object names do not depend on the sheet.
                    If lObj.IsPivotTable Then
                        dbListObjects.Remove(lObj.LastIndexName)
                        lObj.UpdateSheetName()
                        dbListObjects.Add(lObj.IndexName, lObj)
                    Else
                        lObj.UpdateSheetName()
                    End If
                    hasChanged = True
                End If
            Next
            ' Or is used instead of OrElse, so the default cache entry for the old name is always
            ' removed, even when a table was already renamed.
            hasChanged = hasChanged Or dbWorkbook.DefaultListObjects.Remove(oldName)

            ' Update QL change
            If hasChanged Then
                Dim wb = dbWorkbook.Workbook

                If AddInGlobal.AddInEnabled(wb) Then
                    ' Query list names that carry the sheet suffix are renamed so they match the
                    ' new sheet name.
                    WorkbookAsDB.ChangeListName(wb, "SaveToDB_Data", String.Format(CultureInfo.InvariantCulture, "] on sheet [{0}]", oldName), String.Format(CultureInfo.InvariantCulture, "] on sheet [{0}]", newName))
                End If

                DbSaver.SaveDbListObjects(wb, dbListObjects)
            End If
        End Sub

        ''' <summary>
        ''' Fix listobject indexname where listobject was moved from other sheet.
        ''' </summary>
        Friend Shared Sub SheetCrossMove(wb As Excel.Workbook, newSheets() As String, sourceWorkbookName As String, sourceSheets() As String)
            ' Only a single worksheet that contains tables is handled.
            If Not IsTableCopied(wb, newSheets) Then
                Return
            End If

            Dim sourceWorkbook = ExcelFunctions.FindWorkbook(wb.Application, sourceWorkbookName)
            ' Only the first source sheet name is used to find source objects.
            Dim sourceSheetName = sourceSheets(0)
            If sourceWorkbook Is Nothing Then
                Return
            End If

            Dim ws = CType(wb.Worksheets(newSheets(0)), Excel.Worksheet)
            Dim dbWorkbook = DbApplication.GetDbWorkbook(wb)
            Dim sourceDbListObjects = DbApplication.GetDbWorkbook(sourceWorkbook).DbListObjects
            Dim dbListObjects = dbWorkbook.DbListObjects

            Dim isTableMoved As Boolean = False

            For Each lo As Excel.ListObject In ws.ListObjects
                ' Search DbListObject of the original sheet
                Dim sourcedObject As DbListObject = Nothing
                Dim sourceAddress = lo.Range().Address()
                For Each sourceObject In sourceDbListObjects.Values
                    ' A source object matches when it was last on the source sheet at the same
                    ' range address.
                    If sourceObject.LastSheetName = sourceSheetName AndAlso sourceObject.LastAddress = sourceAddress Then
                        sourcedObject = sourceObject
                        Exit For
                    End If
                Next

                ' Copy original values to the new object if variables
                If sourcedObject IsNot Nothing Then

                    ' Create DbListObject on the basis of listobject ListObject 
                    ' If the corresponding DbListObject is already there, then change the name in dictionary
                    Dim copiedObject As DbListObject = Nothing
                    Dim copiedName = lo.Name
                    If Not dbListObjects.TryGetValue(copiedName, copiedObject) Then
                        copiedObject = New DbListObject(lo, dbWorkbook)
                        dbListObjects(copiedObject.IndexName) = copiedObject
                    End If
                    If sourcedObject.IsConnectedTable Then
                        copiedObject.CopyFromConnectedObject(sourcedObject, True)
                        isTableMoved = True
                    End If

                    ' Copy filter info
                    DbTableFormat.CopyTableViews(copiedObject, sourcedObject)

                    ' Set cursor
                    copiedObject.CursorRow = sourcedObject.CursorRow
                    DbCursor.UpdateTableCursor(copiedObject.ListObject, copiedObject.CursorRow)
                    copiedObject.FindCursorCell()

                    DbNamedCells.RenameTableNames(copiedObject.ListObject, sourcedObject.LastListObjectName, True)
                End If
            Next

            ' === Original tables should be deleted.
            SheetDelete(sourceWorkbook, sourceSheets)

            ' If the source table is saved into QL, then QL should be added also in the target workbook
            If isTableMoved AndAlso Not AddInGlobal.AddInEnabled(wb) Then
                DbSheets.Insert(wb)
            End If

            ' Save into workbook
            DbSaver.SaveDbListObjects(wb, dbListObjects)
        End Sub

        ''' <summary>
        ''' Modify index names in the copied sheet.
        ''' </summary>
        ''' <param name="ws">The worksheet where the table has been copied.</param>
        ''' <param name="sourceWorkbook">The workbook where the original tables are located.</param>
        Friend Shared Sub SheetCopyEx(ws As Excel.Worksheet, sourceWorkbook As Excel.Workbook)
            Dim wb = CType(ws.Parent, Excel.Workbook)
            ' The workbook names are compared. The result is passed to CopyFromConnectedObject and
            ' decides whether table views are copied.
            Dim sameWorkbookCopy = wb.Name <> sourceWorkbook.Name
            Dim dbWorkbook = DbApplication.GetDbWorkbook(wb)
            Dim sourceDbListObjects = DbApplication.GetDbWorkbook(sourceWorkbook).DbListObjects
            Dim dbListObjects = dbWorkbook.DbListObjects
            Dim hasTableCopied = False

            If ws.ListObjects.Count > 0 Then
                ' Try to find the original sheet.
                Dim sourceSheet = FindSourceSheet(sourceWorkbook, sourceDbListObjects, ws.ListObjects(1))

                ' Find corresponding source listobject
                For Each lo As Excel.ListObject In ws.ListObjects
                    Dim sourcedObject As DbListObject = Nothing
                    If sourceSheet IsNot Nothing Then
                        ' === Find sourced listobject
                        ' Search DbListObject of the original sheet 
                        Dim firstCell = CType(lo.Range.Cells(1, 1), Excel.Range).Address()
                        Dim sourceObject = sourceSheet.Range(firstCell).ListObject
                        sourcedObject = sourceDbListObjects(sourceObject.Name)
                    End If

                    ' Copy original values to the new object if variables
                    If sourcedObject IsNot Nothing Then

                        ' Create DbListObject on the basis of listobject ListObject 
                        ' If the corresponding DbListObject is already there, then change the name in dictionary
                        Dim copiedObject As DbListObject = Nothing
                        Dim copiedName = lo.Name
                        If Not dbListObjects.TryGetValue(copiedName, copiedObject) Then
                            copiedObject = New DbListObject(lo, dbWorkbook)
                            dbListObjects(copiedObject.IndexName) = copiedObject
                        End If
                        If sourcedObject.IsConnectedTable Then
                            copiedObject.CopyFromConnectedObject(sourcedObject, sameWorkbookCopy)
                            hasTableCopied = True
                        End If


                        ' Copy filter info
                        If sameWorkbookCopy Then
                            DbTableFormat.CopyTableViews(copiedObject, sourcedObject)
                        End If

                        ' Set cursor
                        copiedObject.CursorRow = sourcedObject.CursorRow
                        DbCursor.UpdateTableCursor(copiedObject.ListObject, copiedObject.CursorRow)
                        copiedObject.FindCursorCell()

                        ' Named cells are renamed from the source table name to the copied table's
                        ' names.
                        DbNamedCells.RenameTableNames(copiedObject.ListObject, sourcedObject.ListObject.Name, True)
                    End If
                Next
            End If

            ' Save into workbook
            If hasTableCopied Then
                ' If the source table is saved into QL, then QL should be added also in the target workbook
                If AddInGlobal.AddInEnabled(sourceWorkbook) AndAlso Not AddInGlobal.AddInEnabled(wb) Then
                    DbSheets.Insert(wb)
                End If
                DbSaver.SaveDbListObjects(wb, dbListObjects)
            End If
        End Sub

        ''' <summary>
        ''' Modify index names in the copied sheet.
        ''' </summary>
        ''' <param name="wb">The workbook where the table has been copied.</param>
        ''' <param name="newSheets">The name of the new sheet.</param>
        ''' <param name="sourceWorkbook">The workbook where the original sheet is located.</param>
        Friend Shared Sub SheetCrossCopy(wb As Excel.Workbook, newSheets() As String, sourceWorkbook As Excel.Workbook)
            ' === Copy PivotTables: independently whether we copy in another workbook or not
            ' It is always need to save sheetname in the indexname of pivottables
            ' because pivottables names are unique only in a worksheet
            SheetCopyExPivot(wb, newSheets, sourceWorkbook)

            ' === Copy ListObjects
            ' The copy possible only in the same workbook.
            If Not IsTableCopied(wb, newSheets) Then
                Return
            End If
            SheetCopyEx(CType(wb.Worksheets(newSheets(0)), Excel.Worksheet), sourceWorkbook)
        End Sub

        ''' <summary>
        ''' Modify index names in the copied sheet.
        ''' </summary>
        ''' <param name="wb">The workbook where the sheet has been copied.</param>
        ''' <param name="newSheets">The name of the new sheets.</param>
        Friend Shared Sub SheetCopy(wb As Excel.Workbook, newSheets() As String)
            SheetCrossCopy(wb, newSheets, wb)
        End Sub

        ''' <summary>
        ''' Determine whether the table (or pivottable) is copied to a new sheet.
        ''' </summary>
        Private Shared Function IsTableCopied(wb As Excel.Workbook, newSheets() As String) As Boolean
            ' It is not possible to copy ListObject in a list copy module and vice versa
            If newSheets.Length > 1 Then
                Return False
            End If

            ' The copied sheet 
            Dim copySheet = wb.Sheets(newSheets(0))

            ' Chart sheets and other non-worksheet sheets have no list objects.
            If ExcelFunctions.GetSheetType(copySheet) <> Excel.XlSheetType.xlWorksheet Then
                Return False
            End If

            With CType(copySheet, Excel.Worksheet)
                If .ListObjects.Count = 0 Then
                    Return False
                End If
            End With

            Return True
        End Function

        ''' <summary>
        ''' Try to find source sheet - if any - which contains the same table as the specified listobject.
        ''' </summary>
        ''' <param name="sourceWorkbook">The workbook to find table.</param>
        ''' <param name="sourceList">The list of listobjects.</param>
        Private Shared Function FindSourceSheet(sourceWorkbook As Excel.Workbook, sourceList As IDictionary(Of String, DbListObject), lo As Excel.ListObject) As Excel.Worksheet
            Dim ws = CType(lo.Parent, Excel.Worksheet)
            Dim firstCell = CType(lo.Range.Cells(1, 1), Excel.Range).Address()
            Dim listObjectsCount = ws.ListObjects.Count
            Dim result As New List(Of Excel.Worksheet)()

            For Each sourceSheet As Excel.Worksheet In sourceWorkbook.Worksheets
                ' A candidate must have the same table count and a stored table at the same first
                ' cell with the same source type and range. For query tables, the command text and
                ' connection must also match.
                If sourceSheet.ListObjects.Count = listObjectsCount Then
                    Dim sLo = sourceSheet.Range(firstCell).ListObject()
                    If sLo IsNot Nothing AndAlso
                            sourceList.ContainsKey(sLo.Name) AndAlso sLo.SourceType = lo.SourceType AndAlso
                            sLo.Range.Address() = lo.Range.Address() Then

                        If sLo.SourceType <> Excel.XlListObjectSourceType.xlSrcQuery OrElse
                                (sLo.QueryTable.CommandText.ToString() = lo.QueryTable.CommandText.ToString() AndAlso
                                 sLo.QueryTable.Connection.ToString() = lo.QueryTable.Connection.ToString()) Then
                            result.Add(sourceSheet)
                        End If
                    End If
                End If
            Next

            ' If only one candidate exists, then it should be returned - it is typical when the source sheet has been renamed meanwhile
            If result.Count = 1 Then
                Return result(0)
            End If

            ' No table with this name
            If result.Count = 0 Then
                Return Nothing
            End If

            ' If more than one candidate exists, then chech if the source sheet has the same name
            For Each ss In result
                If ss.Name = ws.Name Then
                    Return ss
                End If
            Next

            ' If the name is not the same (for example the sheet has been renamed and the name has been generated as sheetname_2) then
            ' find if any source name matches to the part of the new name
            For Each ss In result
                ' A copy can get a name built from the source name, so a source name contained in
                ' the new name is taken as a match.
                If ws.Name.Contains(ss.Name) Then
                    Return ss
                End If
            Next

            ' Sheet has been renamed and there is more than one candidate - do not know what to choose...
            Return result(0)
        End Function

        ''' <summary>
        ''' Modify index names in the copied sheet to the source sheet.
        ''' </summary>
        Friend Shared Sub SheetCopyExPivot(wb As Excel.Workbook, newSheets() As String, sourceWorkbook As Excel.Workbook)
            Dim dbWorkbook = DbApplication.GetDbWorkbook(wb)
            Dim dbListObjects = dbWorkbook.DbListObjects
            Dim hasCreated As Boolean = False

            For Each newSheet In newSheets
                Dim ws = CType(wb.Worksheets(newSheet), Excel.Worksheet)
                Dim pts As Excel.PivotTables = Nothing
                Try
                    pts = CType(ws.PivotTables(), Excel.PivotTables)
                    Dim ptCount = pts.Count()
                    For index As Integer = 1 To ptCount
                        Dim pt = pts.Item(index)
                        Dim lObj As DbListObject = Nothing
                        ' The index name is built with the new sheet name, because pivot table
                        ' names are unique only within a worksheet.
                        Dim indexName = DbListObject.GetIndexName(pt, newSheet)
                        If Not dbListObjects.TryGetValue(indexName, lObj) Then
                            lObj = New DbListObject(pt, dbWorkbook)
                            dbListObjects(lObj.IndexName) = lObj
                        End If

                        If Not lObj.IsConnectedTable Then
                            ' === Not good design here: the same cache is loaded again when the new connection is linked to the listobject
                            ' If the first database connection information is linked to the first listobject
                            ' and the second database connection information is linked to the last listobject
                            ' then the last operation will restore the active listobject link to the first listobject.
                            ' It is avoided by preloading first all entries
                            Dim cacheIndex = lObj.PivotTable.PivotCache().Index
                            For Each lo2 In dbListObjects.Values
                                If (Not Object.ReferenceEquals(lo2, lObj)) AndAlso lo2.IsPivotTable AndAlso
                                        lo2.PivotTable.PivotCache().Index = cacheIndex Then
                                    ' Accidentally the connection of a copy of it is found - and the same connection will be 
                                    ' copies
                                    lObj.CopyFromConnectedObject(lo2, False)
                                    hasCreated = True
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                Catch ex As Runtime.InteropServices.COMException
                    ' No pivottables
                Finally
                    pts = Nothing
                End Try
            Next

            ' Save into workbook
            If hasCreated Then
                ' If the source table is saved into QL, then QL should be added also in the target workbook
                If AddInGlobal.AddInEnabled(sourceWorkbook) AndAlso Not AddInGlobal.AddInEnabled(wb) Then
                    DbSheets.Insert(wb)
                End If
                DbSaver.SaveDbListObjects(wb, dbListObjects)
            End If
        End Sub
#End Region

#Region "User Credentials, Password encryption"
        ''' <summary>
        ''' Change the connection used by a listobject.
        ''' </summary>
        Friend Shared Sub ChangeQueryTableUserCredentials(oldConnectionString As String, baseListObject As DbListObject)
            ' Get new connection string and it's encrypted state
            Dim newConnectionString = baseListObject.Connection.ExcelConnectionString
            ' The protected or plain form is computed once from the workbook setting and written
            ' to every matching query table.
            Dim setEncrypted = PasswordProtection.ProtectConnectionString(newConnectionString, baseListObject.DbWorkbook.EncryptPasswords)

            ' Do change and set encryption state based on the base listobject
            For Each lo In baseListObject.DbWorkbook.DbListObjects.Values
                If lo.ListObject IsNot Nothing AndAlso
                        String.Equals(lo.Connection.ExcelConnectionString, oldConnectionString, StringComparison.Ordinal) Then

                    Dim qt = lo.ListObject.QueryTable
                    If qt IsNot Nothing Then
                        ' The unprotected string is kept in the connection object, and the query
                        ' table gets the form from setEncrypted.
                        lo.Connection.ExcelConnectionString = newConnectionString
                        qt.Connection = ExcelFunctions.StringToArray(setEncrypted)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Change the connection used by a listobject.
        ''' </summary>
        Friend Shared Sub ChangeQueryTablePasswordEncryption(dbWorkbook As DbWorkbook)
            Dim setEncrypted = dbWorkbook.EncryptPasswords

            ' Do change and set encryption state based on the workbook setting
            For Each lo In dbWorkbook.DbListObjects.Values
                If lo.ListObject IsNot Nothing AndAlso
                        Not String.IsNullOrEmpty(lo.Connection.Password) Then

                    Dim qt = lo.ListObject.QueryTable
                    If qt IsNot Nothing Then
                        Dim unprotectedConnectionString As String = Nothing
                        ' A table is changed only when its connection string can be unprotected.
                        ' The plain string is stored and the query table gets the form for the
                        ' current setting.
                        If PasswordProtection.TryUnprotectConnectionString(lo.Connection.ExcelConnectionString, unprotectedConnectionString) Then
                            lo.Connection.ExcelConnectionString = unprotectedConnectionString
                            Dim protectedConnectionString = PasswordProtection.ProtectConnectionString(unprotectedConnectionString, setEncrypted)
                            qt.Connection = ExcelFunctions.StringToArray(protectedConnectionString)
                        End If
                    End If
                End If
            Next

            ' Save database
            DbSaver.SaveDbListObjects(dbWorkbook.Workbook, dbWorkbook.DbListObjects)
        End Sub
#End Region

#Region "Proxy methods for the DbListObject interface methods"
        Friend Shared Function GetDoNotChangeColumns(lo As Excel.ListObject) As List(Of Integer)
            Return GetDbListObject(lo).GetDoNotChangeColumns()
        End Function
#End Region

    End Class

End Namespace
