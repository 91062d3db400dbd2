' Keeps named views, meaning saved layouts of the tables and pivot tables in one Excel workbook,
' as named lists on a single data sheet through WorkbookAsDB and ExcelTableFormat. GetListName
' gives each table or pivot table a list key such as "query:dbo.Orders", "sheet:Data",
' "table:Sales" or "pivottable:Data:PivotTable1". The view names for a key sit under "Views of
' [<key>]", and each view's layout sits under the header "<key> - <view>". GetViews caches the
' view lists in memory. SaveView and LoadView write and apply layouts and record the last view per
' sheet and key. The rename and delete handlers keep the stored lists and both caches in step when
' tables or sheets change, and Reload drops the caches so the next read goes back to the sheet.
Imports Excel = Microsoft.Office.Interop.Excel

Namespace TableViews
    ''' <summary>
    ''' One instance serves one workbook; apart from the workbook and its window layout manager, its
    ''' state is the two in-memory caches, which start empty and fill on demand.
    ''' </summary>
    Class DvWorkbook

        ''' <summary>
        ''' Every stored list (view names, view layouts and the "Queries" list) lives on this one
        ''' sheet; SetListNames deletes the sheet when it is given no list names.
        ''' </summary>
        Friend Const DataSheetName As String = "TableViews_Data"

        Friend Property Workbook As Excel.Workbook

        ''' <summary>
        ''' View names per list key, filled lazily by GetViews. GetViews hands out these same list
        ''' objects, so SaveView's Add changes the cached copy directly. Keys compare
        ''' case-insensitively.
        ''' </summary>
        Private ViewsList As New Dictionary(Of String, IList(Of String))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Last view applied or saved, keyed "&lt;worksheet name&gt; &lt;list key&gt;", e.g. "Data
        ''' sheet:Data". The code here keeps it only in memory; the rename and delete handlers match
        ''' keys with ordinal StartsWith/EndsWith although lookups ignore case.
        ''' </summary>
        Private LastViews As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private _WindowLayoutManager As New DvWindowLayoutManager

        Friend Sub New(wb As Excel.Workbook)
            Workbook = wb
        End Sub

        ''' <summary>
        ''' Drops both caches so the next GetViews rereads the data sheet; the last-view memory is
        ''' lost as well.
        ''' </summary>
        Friend Sub Reload()
            ViewsList.Clear()
            LastViews.Clear()
        End Sub

        ''' <summary>
        ''' Returns Nothing when no view has been recorded for this sheet and list key.
        ''' </summary>
        Friend Function GetLastView(lo As DvListObject) As String
            Dim lastView As String = Nothing
            Dim ln As String = GetListName(lo)
            If Not LastViews.TryGetValue(lo.WorksheetName & " " & ln, lastView) Then
                lastView = Nothing
            End If
            Return lastView
        End Function

        ''' <summary>
        ''' Overwrites any earlier entry; passing Nothing stores Nothing as the value rather than
        ''' removing the key.
        ''' </summary>
        Friend Sub SetLastView(lo As DvListObject, lastView As String)
            Dim ln As String = GetListName(lo)
            LastViews(lo.WorksheetName & " " & ln) = lastView
        End Sub

        ''' <summary>
        ''' The wrapper must hold a table or a pivot table; otherwise GetListName returns Nothing,
        ''' and a Nothing key makes the dictionary lookup throw ArgumentNullException.
        ''' </summary>
        Friend Function GetViews(lo As DvListObject) As IList(Of String)
            Dim ln As String = GetListName(lo)
            Return GetViews(ln)
        End Function

        Friend Function GetViews(listName As String) As IList(Of String)
            Dim views As IList(Of String) = Nothing
            ' The empty list is cached before it is filled, so a key with nothing stored stays
            ' cached as an empty list until Reload, and later saves append to it.
            If Not ViewsList.TryGetValue(listName, views) Then
                views = New List(Of String)
                ViewsList.Add(listName, views)
                LoadViewList(listName, views)
            End If
            Return views
        End Function

        ''' <summary>
        ''' Reads the "Views of [&lt;key&gt;]" list from the data sheet into the given list, taking
        ''' column 1 of each row as a view name; does nothing when the data sheet is missing.
        ''' </summary>
        Private Sub LoadViewList(listName As String, list As IList(Of String))
            If SheetExists(Workbook, DataSheetName) Then
                Dim rg = Galtario.ExcelStorage.WorkbookAsDB.LoadRange(Workbook, DataSheetName, String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [{0}]", listName), 2)
                ' Nothing is stored under the current key, so it retries once under the alternate
                ' key from GetBugQueryListName; for example, "table:Sales" is retried as
                ' "query:Sales".
                If rg Is Nothing Then
                    Dim bugListName = GetBugQueryListName(listName)
                    If (Not String.Equals(listName, bugListName)) Then
                        rg = Galtario.ExcelStorage.WorkbookAsDB.LoadRange(Workbook, DataSheetName, String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [{0}]", bugListName), 2)
                    End If

                End If
                If rg IsNot Nothing Then
                    Dim arr = DirectCast(rg.Value(), Object(,))
                    For i = 1 To arr.GetUpperBound(0)
                        list.Add(CStr(arr(i, 1)))
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' Maps a list key to the alternate key tried when nothing is found under it. "table:"
        ''' becomes "query:", and Replace swaps every occurrence of "table:", not only the prefix.
        ''' "sheet:Data" becomes "query:" plus the name of the first table on worksheet Data, when
        ''' that worksheet exists and has a table. Any other key, or a sheet key with no such table,
        ''' comes back unchanged, which callers test to skip the retry.
        ''' </summary>
        Private Function GetBugQueryListName(listName As String) As String
            If listName.StartsWith("table:", StringComparison.Ordinal) Then
                Return listName.Replace("table:", "query:")
            ElseIf listName.StartsWith("sheet:", StringComparison.Ordinal) AndAlso listName.Length > "sheet:".Length Then
                Dim shName = listName.Substring("sheet:".Length)
                If (WorksheetExists(Workbook, shName)) Then
                    Dim sh = DirectCast(Workbook.Worksheets(shName), Excel.Worksheet)
                    If sh.ListObjects.Count = 0 Then
                        Return listName
                    Else
                        Dim lo As Excel.ListObject = sh.ListObjects(1)
                        Return "query:" & lo.Name
                    End If
                Else
                    Return listName

                End If
            Else
                Return listName
            End If
        End Function

        ''' <summary>
        ''' Saves the current layout under "&lt;key&gt; - &lt;name&gt;", adds a new name to the
        ''' stored view list, records it as the last view, and for "query:" keys adds the query
        ''' object to the "Queries" list. It sets showMessage to True when the ten-view limit
        ''' refuses the save.
        ''' </summary>
        Friend Sub SaveView(lo As DvListObject, name As String, ByRef showMessage As Boolean)
            Dim ln As String = GetListName(lo)
            Dim views As IList(Of String) = GetViews(ln)
            Dim xe = SaveToDB.DbConnectedObjectInfo.isXE
            ' Saving an existing name overwrites that view's layout and leaves the list unchanged;
            ' IndexOf compares case-sensitively, unlike the dictionary keys.
            Dim isNewview As Boolean = views.IndexOf(name) < 0
            ' The limit is hit when adding an eleventh view, or on any save once more than ten
            ' exist. With ten views, saving an existing name passes and a new name hits the limit.
            ' Only wrappers without a table are refused here, and only when
            ' DbConnectedObjectInfo.isXE is True.
            If (isNewview AndAlso views.Count = 10) OrElse views.Count > 10 Then
                If lo.ListObject Is Nothing Then
                    If xe Then
                        showMessage = True
                        Exit Sub
                    End If
                Else
                    ' OK - ListObject
                End If
            End If

            ' Runs on every save, new view or not, before any format or array is written to the
            ' data sheet.
            Galtario.ExcelStorage.WorkbookAsDB.InsertSheet(Workbook, DataSheetName)

            ' Layout header, e.g. "query:dbo.Orders - Monthly"; LoadView and DeleteView build the
            ' same string.
            Dim hName As String = ln & " - " & name
            If lo.ListObject IsNot Nothing Then
                Galtario.ExcelFormats.ExcelTableFormat.SaveFormat(lo.ListObject, hName, DataSheetName, True, True, False)
            ElseIf lo.PivotTable IsNot Nothing Then
                If (isNewview AndAlso views.Count = 10) OrElse views.Count > 10 Then
                    If xe Then
                        ' XE Version saving more than 10 views not supported for Pivot Table
                        Exit Sub
                    End If
                End If
                Galtario.ExcelFormats.ExcelTableFormat.SaveFormat(lo.PivotTable, hName, DataSheetName)
                ' When the caller passes showMessage as True, the pivot layout is written but the
                ' view list, the Queries list and the last view are left untouched.
                If showMessage Then
                    ' Not an error. XE Version saving more than 10 views not supported for Pivot Table
                    Exit Sub
                End If
            End If

            ' Only a new name changes the stored view list, and then the whole list is rewritten
            ' from the cached copy.
            If isNewview Then
                views.Add(name)
                Galtario.ExcelStorage.WorkbookAsDB.SaveArray(Workbook, DataSheetName, String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [{0}]", ln), views.ToArray())
                'Storing Queries
                If ln.StartsWith("query:", StringComparison.Ordinal) Then


                    ' The "Queries" list gets one entry per query object that has views; an entry
                    ' is added only if no row's column 1 matches exactly (case-sensitive).
                    Dim qu = Galtario.ExcelStorage.WorkbookAsDB.LoadRange(Workbook, DataSheetName, "Queries", 2)
                    If qu IsNot Nothing Then
                        Dim arr = DirectCast(qu.Value(), Object(,))
                        Dim HasQuery = False
                        ' Mid is 1-based, so starting at 7 skips the six characters of "query:";
                        ' "query:dbo.Orders" gives "dbo.Orders".
                        Dim QueryFromLn As String = Mid(ln, 7)
                        For i = 1 To arr.GetUpperBound(0)

                            If CStr(arr(i, 1)) = QueryFromLn Then
                                HasQuery = True
                                Exit For
                            End If
                        Next
                        If Not HasQuery Then
                            ' VB array bounds are upper bounds, so this array has GetLength(0) + 1
                            ' rows and two columns; the loaded values are copied across with
                            ' Array.Copy, and the new name goes into the first column of the last
                            ' row.
                            Dim arr1(arr.GetLength(0), 1) As Object
                            Array.Copy(arr, arr1, arr.Length)
                            arr1(arr1.GetLength(0) - 1, 0) = QueryFromLn
                            Galtario.ExcelStorage.WorkbookAsDB.SaveArray(Workbook, DataSheetName, "Queries", arr1)
                        End If

                    Else

                        ' No "Queries" list exists yet, so one is started with a single row
                        ' holding the new name.
                        Dim arr1(0, 1) As Object
                        arr1(0, 0) = Mid(ln, 7)
                        Galtario.ExcelStorage.WorkbookAsDB.SaveArray(Workbook, DataSheetName, "Queries", arr1)
                    End If

                End If
            End If

            ' Recorded even when the view already existed.
            LastViews(lo.WorksheetName & " " & ln) = name
        End Sub

        ''' <summary>
        ''' Applies the stored layout "&lt;key&gt; - &lt;name&gt;" and records it as the last view.
        ''' For a table, when LoadFormat returns False it retries once under the alternate key from
        ''' GetBugQueryListName; pivot tables get no retry. The last view is recorded whether or not
        ''' a layout was found.
        ''' </summary>
        Friend Sub LoadView(lo As DvListObject, name As String)
            Dim ln As String = GetListName(lo)
            Dim hName As String = ln & " - " & name
            If lo.ListObject IsNot Nothing Then
                If Not Galtario.ExcelFormats.ExcelTableFormat.LoadFormat(lo.ListObject, hName, DataSheetName, True, True, Nothing) Then
                    Dim bugQueryListName = GetBugQueryListName(ln)
                    If (Not String.Equals(ln, bugQueryListName)) Then
                        hName = bugQueryListName & " - " & name
                        Galtario.ExcelFormats.ExcelTableFormat.LoadFormat(lo.ListObject, hName, DataSheetName, True, True, Nothing)
                    End If
                End If
            ElseIf lo.PivotTable IsNot Nothing Then
                Galtario.ExcelFormats.ExcelTableFormat.LoadFormat(lo.PivotTable, hName, DataSheetName)
            End If
            LastViews(lo.WorksheetName & " " & ln) = name
        End Sub

        ''' <summary>
        ''' Returns the key of every stored "Views of [...]" list, cut out by GetHeaderListName; the
        ''' result is empty when the data sheet is missing.
        ''' </summary>
        Friend Function GetListNames() As IList(Of String)
            Dim listNames As New List(Of String)
            If Not SheetExists(Workbook, DataSheetName) Then
                Return listNames
            End If

            For Each name In Galtario.ExcelStorage.WorkbookAsDB.GetListNameList(Workbook, DataSheetName, "Views of [")
                listNames.Add(GetHeaderListName(name))
            Next
            Return listNames
        End Function

        ''' <summary>
        ''' An empty list deletes the whole data sheet, views and layouts included. Otherwise only
        ''' the "Queries" list is rebuilt from the keys that start with "query:", with that prefix
        ''' removed; the view lists themselves are not touched here.
        ''' </summary>
        Friend Sub SetListNames(list As IList(Of String))
            If list.Count = 0 Then
                Galtario.ExcelStorage.WorkbookAsDB.DeleteSheet(Workbook, DataSheetName)
                Return
            End If

            ' Setting Queries
            Dim qList(list.Count) As String
            ' qList has list.Count + 1 slots, and i counts the query keys found and is passed to
            ' SaveArray as the count to write. For "query:A", "sheet:B", "query:C", qList starts
            ' "A", "C" and i = 2.
            Dim i = 0
            For Each name In list
                If (name.StartsWith("query:", StringComparison.Ordinal)) Then
                    qList(i) = name.Substring("query:".Length)
                    i += 1
                End If
            Next
            If (i = 0) Then
                Galtario.ExcelStorage.WorkbookAsDB.ClearData(Workbook, DataSheetName, "Queries")
            Else
                Galtario.ExcelStorage.WorkbookAsDB.SaveArray(Workbook, DataSheetName, "Queries", qList, i)
            End If

        End Sub

        ''' <summary>
        ''' Writes the whole view list for a key, or clears it when the list is empty; the ViewsList
        ''' cache is not changed here.
        ''' </summary>
        Friend Sub SetViews(listName As String, list As IList(Of String))
            If list.Count = 0 Then
                Galtario.ExcelStorage.WorkbookAsDB.ClearData(Workbook, DataSheetName, String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [{0}]", listName))
            Else
                Galtario.ExcelStorage.WorkbookAsDB.SaveArray(Workbook, DataSheetName, String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [{0}]", listName), list.ToArray())
            End If
        End Sub

        ''' <summary>
        ''' Removes one view's layout and forgets it as the last view on any sheet showing that
        ''' list; the name stays in ViewsList and in the stored view list.
        ''' </summary>
        Friend Sub DeleteView(listName As String, name As String)
            Dim hName = listName & " - " & name
            Galtario.ExcelFormats.ExcelTableFormat.ClearFormat(Workbook, hName, DataSheetName)
            Dim deleteList As New List(Of String)

            For Each kv In LastViews
                ' The leading space lets key "Data table:Sales" match listName "table:Sales" on
                ' any sheet; the match is ordinal and case-sensitive.
                If kv.Key.EndsWith(" " & listName, StringComparison.Ordinal) AndAlso kv.Value = name Then
                    deleteList.Add(kv.Key)
                End If
            Next
            For Each key In deleteList
                LastViews.Remove(key)
            Next
        End Sub

        ''' <summary>
        ''' Renames the layout list of one view and moves last-view entries to the new name; the
        ''' view name lists are not changed here, and SetViews is what writes them.
        ''' </summary>
        Friend Sub RenameView(listName As String, oldName As String, newName As String)
            Dim oldHName = listName & " - " & oldName
            Dim newHName = listName & " - " & newName
            Galtario.ExcelStorage.WorkbookAsDB.ChangeListName(Workbook, DataSheetName, String.Format(System.Globalization.CultureInfo.InvariantCulture, "Column Properties of object [{0}]", oldHName), String.Format(System.Globalization.CultureInfo.InvariantCulture, "Column Properties of object [{0}]", newHName))

            Dim changedLasttViews As New List(Of String)

            For Each kv In LastViews
                If kv.Key.EndsWith(" " & listName, StringComparison.Ordinal) AndAlso kv.Value = oldName Then
                    changedLasttViews.Add(kv.Key)
                End If
            Next
            For Each key In changedLasttViews
                LastViews(key) = newName
            Next
        End Sub

        ''' <summary>
        ''' Follows a table rename through the stored layout and view lists of its "table:" and
        ''' "pivottable:" keys, then re-keys ViewsList and LastViews for the renamed view lists.
        ''' Keys of the form "sheet:" or "query:" are not covered.
        ''' </summary>
        Friend Sub ListObjectRename(oldName As String, newName As String)
            If Not SheetExists(Workbook, DataSheetName) Then
                Exit Sub
            End If

            ' Each pair is an old and a new prefix of a stored list name. Layout prefixes end in "
            ' - ", so "table:Sales" does not match "table:Sales2"; view prefixes include the
            ' closing bracket and so match exactly one key.
            For Each n In New String()() {
                New String() {String.Format(System.Globalization.CultureInfo.InvariantCulture, "Column Properties of object [table:{0} - ", oldName), String.Format(System.Globalization.CultureInfo.InvariantCulture, "Column Properties of object [table:{0} - ", newName)},
                New String() {String.Format(System.Globalization.CultureInfo.InvariantCulture, "Column Properties of object [pivottable:{0} - ", oldName), String.Format(System.Globalization.CultureInfo.InvariantCulture, "Column Properties of object [pivottable:{0} - ", newName)},
                New String() {String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [table:{0}]", oldName), String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [table:{0}]", newName)},
                New String() {String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [pivottable:{0}]", oldName), String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [pivottable:{0}]", newName)}}

                ' ChangeListName is passed the two prefixes, not the name that was found, and only
                ' view prefixes lead to cache updates.
                For Each listName In Galtario.ExcelStorage.WorkbookAsDB.GetListNameList(Workbook, DataSheetName, n(0))
                    Galtario.ExcelStorage.WorkbookAsDB.ChangeListName(Workbook, DataSheetName, n(0), n(1))
                    If n(0).StartsWith("Views", StringComparison.Ordinal) Then
                        Dim list As IList(Of String) = Nothing
                        Dim toChange As String = GetHeaderListName(listName)
                        If ViewsList.TryGetValue(toChange, list) Then
                            ' The new key is the new prefix plus whatever followed the old prefix;
                            ' for these bracket-closed prefixes the tail is empty, so "Views of
                            ' [table:New]" gives "table:New".
                            Dim changed As String = GetHeaderListName(n(1) & If(listName.Length = n(0).Length, "", listName.Substring(n(0).Length)))
                            ViewsList(changed) = list
                            ViewsList.Remove(toChange)
                            ' The keys are copied to an array first because the dictionary changes
                            ' inside the loop; "Data table:Old" keeps its "Data " part and becomes
                            ' "Data table:New".
                            For Each oldCombList In LastViews.Keys.ToArray()
                                If oldCombList.EndsWith(" " & toChange, StringComparison.Ordinal) Then
                                    Dim newCombList = oldCombList.Substring(0, oldCombList.Length - toChange.Length) & changed
                                    LastViews(newCombList) = LastViews(oldCombList)
                                    LastViews.Remove(oldCombList)
                                End If
                            Next
                        End If
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Drops the stored layouts and view list of a removed table's "table:" key, with its cache
        ''' and last-view entries; the table's "sheet:", "query:" or "pivottable:" keys are not
        ''' touched.
        ''' </summary>
        Friend Sub ListObjectRemove(name As String)
            If Not SheetExists(Workbook, DataSheetName) Then
                Exit Sub
            End If

            For Each n In New String() {String.Format(System.Globalization.CultureInfo.InvariantCulture, "Column Properties of object [table:{0} - ", name),
                 String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [table:{0}]", name)}

                For Each listName In Galtario.ExcelStorage.WorkbookAsDB.GetListNameList(Workbook, DataSheetName, n)
                    Galtario.ExcelStorage.WorkbookAsDB.ClearData(Workbook, DataSheetName, listName)
                    If n.StartsWith("Views", StringComparison.Ordinal) Then
                        Dim toDel As String = GetHeaderListName(listName)
                        ViewsList.Remove(toDel)
                        For Each oldCombList In LastViews.Keys.ToArray()
                            If oldCombList.EndsWith(" " & toDel, StringComparison.Ordinal) Then
                                LastViews.Remove(oldCombList)
                            End If
                        Next
                    End If
                Next
            Next

        End Sub

        ''' <summary>
        ''' Same pattern as ListObjectRename, applied to a sheet rename: it covers
        ''' "sheet:&lt;name&gt;" keys and pivot keys built from the sheet name. The open
        ''' "pivottable:Data:" prefix matches every such pivot on the sheet and keeps its tail, so
        ''' "Views of [pivottable:Data:PT1]" gives "pivottable:New:PT1".
        ''' </summary>
        Friend Sub SheetRename(oldName As String, newName As String)
            If Not SheetExists(Workbook, DataSheetName) Then
                Exit Sub
            End If

            For Each n In New String()() {
                New String() {String.Format(System.Globalization.CultureInfo.InvariantCulture, "Column Properties of object [sheet:{0} - ", oldName), String.Format(System.Globalization.CultureInfo.InvariantCulture, "Column Properties of object [sheet:{0} - ", newName)},
                New String() {String.Format(System.Globalization.CultureInfo.InvariantCulture, "Column Properties of object [pivottable:{0}:", oldName), String.Format(System.Globalization.CultureInfo.InvariantCulture, "Column Properties of object [pivottable:{0}:", newName)},
                New String() {String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [sheet:{0}]", oldName), String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [sheet:{0}]", newName)},
                New String() {String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [pivottable:{0}:", oldName), String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [pivottable:{0}:", newName)}}

                For Each listName In Galtario.ExcelStorage.WorkbookAsDB.GetListNameList(Workbook, DataSheetName, n(0))
                    Galtario.ExcelStorage.WorkbookAsDB.ChangeListName(Workbook, DataSheetName, n(0), n(1))
                    If n(0).StartsWith("Views", StringComparison.Ordinal) Then
                        Dim list As IList(Of String) = Nothing
                        Dim toChange As String = GetHeaderListName(listName)
                        If ViewsList.TryGetValue(toChange, list) Then
                            Dim changed As String = GetHeaderListName(n(1) & If(listName.Length = n(0).Length, "", listName.Substring(n(0).Length)))
                            ViewsList(changed) = list
                            ViewsList.Remove(toChange)
                        End If
                    End If
                Next
            Next

            ' Last-view keys are "<sheet> <list name>", so a renamed sheet shows up as the key
            ' prefix. When the list name is the sheet's own "sheet:" name, both parts change. With
            ' oldName "Data", "Data sheet:Data" is cut at 4 * 2 + 7 = 15 characters and becomes
            ' "New sheet:New". Keys of "pivottable:<sheet>:" lists change both parts as well.
            ' Other keys only get the leading sheet name replaced.
            For Each oldCombList In LastViews.Keys.ToArray()
                If oldCombList.StartsWith(oldName & " ", StringComparison.Ordinal) Then
                    Dim newCombList As String
                    If oldCombList.StartsWith(oldName & " sheet:" & oldName, StringComparison.Ordinal) Then
                        newCombList = newName & " sheet:" & newName & oldCombList.Substring(oldName.Length * 2 + "sheet:".Length + 1)
                    ElseIf oldCombList.StartsWith(oldName & " pivottable:" & oldName & ":", StringComparison.Ordinal) Then
                        ' The substring keeps the colon after the old sheet name: "Data
                        ' pivottable:Data:PT1" is cut at 4 * 2 + 12 = 20 characters, leaving
                        ' ":PT1", and becomes "New pivottable:New:PT1".
                        newCombList = newName & " pivottable:" & newName & oldCombList.Substring(oldName.Length * 2 + " pivottable:".Length)
                    Else
                        newCombList = newName & oldCombList.Substring(oldName.Length)
                    End If

                    LastViews(newCombList) = LastViews(oldCombList)
                    LastViews.Remove(oldCombList)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Clears every stored list for the deleted sheet's "sheet:" and
        ''' "pivottable:&lt;sheet&gt;:" keys and drops their cache entries. It then forgets every
        ''' last view recorded on that sheet, whatever its list key.
        ''' </summary>
        Friend Sub SheetDelete(name As String)
            If Not SheetExists(Workbook, DataSheetName) Then
                Exit Sub
            End If

            For Each n In New String() {String.Format(System.Globalization.CultureInfo.InvariantCulture, "Column Properties of object [sheet:{0} - ", name),
                 String.Format(System.Globalization.CultureInfo.InvariantCulture, "Column Properties of object [pivottable:{0}:", name),
                 String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [sheet:{0}]", name),
                 String.Format(System.Globalization.CultureInfo.InvariantCulture, "Views of [pivottable:{0}:", name)}

                For Each listName In Galtario.ExcelStorage.WorkbookAsDB.GetListNameList(Workbook, DataSheetName, n)
                    Galtario.ExcelStorage.WorkbookAsDB.ClearData(Workbook, DataSheetName, listName)
                    If n.StartsWith("Views", StringComparison.Ordinal) Then
                        ViewsList.Remove(GetHeaderListName(listName))
                    End If
                Next
            Next

            For Each combList In LastViews.Keys.ToArray()
                If combList.StartsWith(name & " ", StringComparison.Ordinal) Then
                    LastViews.Remove(combList)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Takes the text after the first "[" up to the first "]", so "Views of [table:Sales]"
        ''' gives "table:Sales"; a name lacking either bracket makes Substring throw.
        ''' </summary>
        Private Shared Function GetHeaderListName(header As String) As String
            Return header.Substring(0, header.IndexOf("]", StringComparison.Ordinal)).Substring(header.IndexOf("[", StringComparison.Ordinal) + 1)
        End Function

        ''' <summary>
        ''' The list key comes from the wrapper's table when it has one, else from its pivot table,
        ''' else it is Nothing.
        ''' </summary>
        Friend Shared Function GetListName(lo As DvListObject) As String
            If lo.ListObject IsNot Nothing Then
                Return GetListName(lo.ListObject)
            ElseIf lo.PivotTable IsNot Nothing Then
                Return GetListName(lo.PivotTable)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' For a table, a save key cached by AddInGlobal gives "query:&lt;key&gt;". An ODBC or OLE
        ''' DB query table gives "query:" plus GetQueryObject's result, which is just "query:" when
        ''' that is Nothing, since &amp; treats Nothing as empty. The first table on its sheet gives
        ''' "sheet:&lt;sheet name&gt;", and any other table gives "table:&lt;table name&gt;".
        ''' </summary>
        Private Shared Function GetListName(lo As Excel.ListObject) As String
            Dim tableViewKey = SaveToDB.AddInGlobal.GetTableViewSaveKey(lo) ' Using the cache from the Connectedobject
            If Not String.IsNullOrEmpty(tableViewKey) Then
                Return "query:" & tableViewKey
            Else
                'Table as key
                If lo.SourceType = Excel.XlListObjectSourceType.xlSrcQuery Then
                    Select Case lo.QueryTable.QueryType
                        Case Excel.XlQueryType.xlODBCQuery, Excel.XlQueryType.xlOLEDBQuery
                            Dim commandText = CStr(lo.QueryTable.CommandText)

                            Return "query:" & GetQueryObject(commandText)
                    End Select
                End If

                Dim sh As Excel.Worksheet = lo.Parent
                If sh.ListObjects(1).Name = lo.Name Then
                    Return "sheet:" & sh.Name
                End If
                Return "table:" & lo.Name
            End If
        End Function

        ''' <summary>
        ''' For a pivot table, a cached save key gives "pivotquery:&lt;key&gt;". A database source
        ''' naming a bare range is resolved: an unresolvable name gives "pivottable:&lt;name&gt;", a
        ''' range in an ODBC/OLE DB query table gives "pivotquery:...", and a range in another table
        ''' gives "pivottable:&lt;table&gt;". External ODBC/OLE DB caches give "pivotquery:...", and
        ''' everything else ends as "pivottable:&lt;sheet&gt;:&lt;pivot&gt;".
        ''' </summary>
        Private Shared Function GetListName(pt As Excel.PivotTable) As String
            Dim tableViewKey = SaveToDB.AddInGlobal.GetTableViewSaveKey(pt) ' Using the cache from the connectedobject
            If Not String.IsNullOrEmpty(tableViewKey) Then

                Return "pivotquery:" & tableViewKey
            End If
            Dim pc = pt.PivotCache
            Select Case pc.SourceType
                Case Excel.XlPivotTableSourceType.xlConsolidation
                Case Excel.XlPivotTableSourceType.xlDatabase
                    Dim sourceData = CStr(pc.SourceData)
                    ' A source such as "Sheet1!R1C1:R10C3" contains "!" or ":" and falls through
                    ' to the sheet-and-name key; only a bare name is looked up.
                    If sourceData.IndexOfAny(New Char() {"!"c, ":"c}) < 0 Then
                        ' A named range
                        Dim rg As Excel.Range = Nothing
                        Try
                            rg = pt.Application.Range(sourceData)
                        Catch ex As System.Runtime.InteropServices.COMException
                            Return "pivottable:" & sourceData
                        End Try
                        Dim lo = rg.ListObject
                        If lo IsNot Nothing Then
                            If lo.SourceType = Excel.XlListObjectSourceType.xlSrcQuery Then
                                Select Case lo.QueryTable.QueryType
                                    Case Excel.XlQueryType.xlODBCQuery, Excel.XlQueryType.xlOLEDBQuery
                                        Return "pivotquery:" & GetQueryObject(CStr(lo.QueryTable.CommandText))
                                End Select
                            End If
                            Return "pivottable:" & lo.Name
                        End If
                    End If
                Case Excel.XlPivotTableSourceType.xlScenario
                Case Excel.XlPivotTableSourceType.xlExternal
                    Select Case pc.QueryType
                        Case Excel.XlQueryType.xlODBCQuery, Excel.XlQueryType.xlOLEDBQuery
                            Dim commandText = CStr(pc.CommandText)
                            Dim queryObject = GetQueryObject(commandText)
                            Return "pivotquery:" & queryObject
                    End Select
            End Select
            Dim sh As Excel.Worksheet = pt.Parent
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "pivottable:{0}:{1}", sh.Name, pt.Name)

        End Function

        ''' <summary>
        ''' Checked before Workbook.Worksheets(name) is cast to a Worksheet; chart sheets are not
        ''' considered.
        ''' </summary>
        Friend Shared Function WorksheetExists(wb As Excel.Workbook, sheetName As String) As Boolean
            For Each sh As Excel.Worksheet In wb.Worksheets
                If sh.Name = sheetName Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Unlike WorksheetExists, this also matches chart sheets, so a chart sheet with the data
        ''' sheet's name counts as present.
        ''' </summary>
        Friend Shared Function SheetExists(wb As Excel.Workbook, sheetName As String) As Boolean
            For Each sh As Excel.Worksheet In wb.Worksheets
                If sh.Name = sheetName Then
                    Return True
                End If
            Next
            For Each sh As Excel.Chart In wb.Charts
                If sh.Name = sheetName Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Pulls a database object name out of a query's command text, or returns Nothing when
        ''' there is none to take. Text without a space is cut before a "/" past position 0, so
        ''' "dbo.Orders/List" gives "dbo.Orders", and it returns before the period and bracket steps
        ''' below. Spaced text is parsed by its leading keyword, and text starting with any other
        ''' keyword goes straight to those final steps.
        ''' </summary>
        Friend Shared Function GetQueryObject(commandText As String) As String
            If String.IsNullOrEmpty(commandText) Then
                Return Nothing
            End If
            Dim cmdText = Trim(commandText)
            If cmdText.IndexOf(" ", StringComparison.Ordinal) < 0 Then
                If cmdText.IndexOf("/", StringComparison.Ordinal) > 0 Then
                    Return cmdText.Substring(0, cmdText.IndexOf("/", StringComparison.Ordinal))
                Else
                    Return cmdText
                End If

            End If
            ' Line breaks become spaces so that the space-delimited keywords below also match
            ' across lines.
            cmdText = cmdText.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
            ' GROUP BY, or any "JOIN" text in any case, gives Nothing. Otherwise the text after "
            ' FROM " (six characters, hence + 6) is cut before " WHERE " and " ORDER BY ", so
            ' "SELECT * FROM [dbo].[Orders] WHERE Id = 1" leaves "[dbo].[Orders]". A SELECT with
            ' no " FROM " gives Nothing.
            If cmdText.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) Then
                If InStr(cmdText, " GROUP BY ", CompareMethod.Text) > 0 Then
                    Return Nothing ' "group from"

                ElseIf InStr(cmdText, "JOIN", CompareMethod.Text) > 0 Then
                    Return Nothing ' "joined"

                ElseIf InStr(cmdText, " FROM ", CompareMethod.Text) > 0 Then
                    cmdText = Trim(Mid(cmdText, InStr(cmdText, " FROM ", CompareMethod.Text) + 6))

                    If InStr(cmdText, " WHERE ", CompareMethod.Text) > 0 Then
                        cmdText = Trim(Left(cmdText, InStr(cmdText, " WHERE ", Compare:=CompareMethod.Text) - 1))
                    End If

                    If InStr(cmdText, " ORDER BY ", CompareMethod.Text) > 0 Then
                        cmdText = Trim(Left(cmdText, InStr(cmdText, " ORDER BY ", Compare:=CompareMethod.Text) - 1))
                    End If
                Else
                    Return Nothing ' "nofrom"
                End If

            ElseIf cmdText.StartsWith("EXEC", StringComparison.OrdinalIgnoreCase) Then
                ' The text up to the first space is dropped and the rest is cut before the first
                ' "@", so "EXEC dbo.usp_Report @Id = 1" gives "dbo.usp_Report". The prefix test
                ' has no space, so "EXECUTE ..." takes this branch too.
                cmdText = Trim(Mid(cmdText, InStr(cmdText, " ", CompareMethod.Text) + 1))
                If InStr(cmdText, "@", CompareMethod.Text) > 0 Then
                    cmdText = Trim(Left(cmdText, InStr(cmdText, "@", CompareMethod.Text) - 1))

                End If
            ElseIf cmdText.StartsWith("BEGIN ", StringComparison.OrdinalIgnoreCase) Then
                ' The text is cut before "(" when present, else before the last "END": "BEGIN
                ' dbo.usp_Load END" gives "dbo.usp_Load".
                cmdText = Trim(Mid(cmdText, InStr(cmdText, " ", CompareMethod.Text) + 1))
                If InStr(cmdText, "(", CompareMethod.Text) > 0 Then
                    cmdText = Trim(Left(cmdText, InStr(cmdText, "(", CompareMethod.Text) - 1))
                Else
                    cmdText = Trim(Left(cmdText, InStrRev(cmdText, "END", -1, CompareMethod.Text) - 1))
                End If
            ElseIf cmdText.StartsWith("CALL", StringComparison.OrdinalIgnoreCase) Then
                ' The text is cut before "(" or, failing that, before ";": "CALL dbo.usp_Load(1)"
                ' gives "dbo.usp_Load".
                cmdText = Trim(Mid(cmdText, InStr(cmdText, " ", CompareMethod.Text) + 1))
                If InStr(cmdText, "(", CompareMethod.Text) > 0 Then
                    cmdText = Trim(Left(cmdText, InStr(cmdText, "(", CompareMethod.Text) - 1))
                ElseIf InStr(cmdText, ";", CompareMethod.Text) > 0 Then
                    cmdText = Trim(Left(cmdText, InStr(cmdText, ";", CompareMethod.Text) - 1))
                End If
            ElseIf cmdText.StartsWith("{CALL", StringComparison.OrdinalIgnoreCase) Then
                ' This is the ODBC escape form: "{CALL dbo.usp_Load(?)}" gives "dbo.usp_Load", and
                ' without parentheses the cut is before "}".
                cmdText = Trim(Mid(cmdText, InStr(cmdText, " ", CompareMethod.Text) + 1))
                If InStr(cmdText, "(", CompareMethod.Text) > 0 Then
                    cmdText = Trim(Left(cmdText, InStr(cmdText, "(", CompareMethod.Text) - 1))
                ElseIf InStr(cmdText, "}", CompareMethod.Text) > 0 Then
                    cmdText = Trim(Left(cmdText, InStr(cmdText, "}", CompareMethod.Text) - 1))
                End If
            End If

            ' With three or more parts only the first is dropped, so "a.b.c.d" gives "b.c.d"; a
            ' single period is kept.
            If cmdText.IndexOf("."c) <> cmdText.LastIndexOf("."c) Then
                ' Multiple periods // { "dbo.Schema", "DB.dbo.Object" }
                cmdText = cmdText.Substring(cmdText.IndexOf("."c) + 1)
            End If

            ' Brackets and double quotes are removed last, so "[dbo].[Orders]" ends as
            ' "dbo.Orders", and the period check above saw the bracketed form.
            Return cmdText.Replace("[", "").Replace("]", "").Replace(ControlChars.Quote, "")
        End Function


        ''' <summary>
        ''' Created with the instance and never replaced.
        ''' </summary>
        Friend ReadOnly Property WindowLayoutManager As DvWindowLayoutManager
            Get
                Return _WindowLayoutManager
            End Get
        End Property
    End Class

End Namespace
