Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel

Imports SaveToDB.WorkbookExtension

Namespace SaveToDB

''' <summary>
''' Keeps, per workbook, an index of names that refer to exactly one cell. It is used to read
''' context values and to rename or delete table field names.
''' </summary>
Friend NotInheritable Class DbNamedCells

    Private Shared _Version As Integer
    ''' <summary>
    ''' Cached once per process; GetContextValues reads them again if they are empty.
    ''' </summary>
    Private Shared UserName As String = Environment.UserName
    Private Shared SaveToDB_Version As String = System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString()
    Private Sub New()
    End Sub

#Region " Helpers for working with Named Cells "

    Friend Shared Sub UpdateNamedCell(ByVal ws As Worksheet, ByVal name As String, ByVal value As Object)
        If DbNamedCells.HasNamedCell(ws, name) Then
            Dim app As Application = ws.Application
            ' Events are switched off so writing the value does not raise Excel change events, and
            ' are turned back on in Finally only if they were on before.
            Dim enabled As Boolean = app.EnableEvents
            If enabled Then
                app.EnableEvents = False
            End If
            Try
                ' A failed write is ignored; the cell keeps its old value.
                ws.Range(name).Value = value
            Catch ex As COMException
            Finally
                If enabled Then
                    app.EnableEvents = enabled
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' All predefined names are written with events off; each one is skipped when the sheet has no
    ''' such single-cell name.
    ''' </summary>
    Friend Shared Sub UpdatePredefinedNames(ByVal ws As Worksheet, ByVal queryName As String, ByVal translatedName As String, ByVal translatedDesc As String, ByVal translatedComment As String, ByVal commandText As String, ByVal connectionString As String, ByVal fileName As String, ByVal fullFileName As String)
        Dim app As Application = ws.Application
        Dim enabled As Boolean = app.EnableEvents
        If enabled Then
            app.EnableEvents = False
        End If
        Try

            ' update predefined names
            DbNamedCells.UpdatePredefinedName(ws, "SaveToDB_Object", queryName)
            DbNamedCells.UpdatePredefinedName(ws, "SaveToDB_Name", translatedName)
            DbNamedCells.UpdatePredefinedName(ws, "SaveToDB_Desc", translatedDesc)
            DbNamedCells.UpdatePredefinedName(ws, "SaveToDB_Comment", translatedComment)
            DbNamedCells.UpdatePredefinedName(ws, "SaveToDB_CommandText", commandText)
            DbNamedCells.UpdatePredefinedName(ws, "SaveToDB_ConnectionString", connectionString)
            DbNamedCells.UpdatePredefinedName(ws, "SaveToDB_FileName", fileName)
            DbNamedCells.UpdatePredefinedName(ws, "SaveToDB_FullFileName", fullFileName)

        Finally
            If enabled Then
                app.EnableEvents = enabled
            End If
        End Try
    End Sub

    Friend Shared Sub UpdatePredefinedNames(ByVal ws As Worksheet, ByVal commandText As String, ByVal connectionString As String)

        Dim app As Application = ws.Application
        Dim enabled As Boolean = app.EnableEvents
        If enabled Then
            app.EnableEvents = False
        End If
        Try

            ' update predefined names
            DbNamedCells.UpdatePredefinedName(ws, "SaveToDB_CommandText", commandText)
            DbNamedCells.UpdatePredefinedName(ws, "SaveToDB_ConnectionString", connectionString)

        Finally
            If enabled Then
                app.EnableEvents = enabled
            End If
        End Try
    End Sub

    Private Shared Sub UpdatePredefinedName(ByVal ws As Worksheet, ByVal name As String, ByVal value As String)
        Try

            ' if no cell named name found return
            If DbNamedCells.HasNamedCell(ws, name) = False Then
                Return
            End If

            Dim cell As Range = ws.Range(name)
            ' Line counts start at 1 so the row-height division below never divides by zero.
            Dim newValueNumOfLines As Integer = 1
            Dim currentValueNumOfLines As Integer = 1

            ' get current value
            Dim currentValue As Object = cell.Value

            ' if same as current return
            If currentValue Is Nothing And String.IsNullOrEmpty(value) Then
                Return
            End If

            ' check if need to change row height
            If currentValue Is Nothing Then
                ' need to expand only 
                newValueNumOfLines = Len(value) - Len(value.Replace(vbLf, "")) + 1
            ElseIf String.IsNullOrEmpty(value) Then
                ' check if need to shrink
                If TypeOf currentValue Is String Then
                    ' Clearing the cell leaves newValueNumOfLines at 1, so the row shrinks back to
                    ' one line.
                    currentValueNumOfLines = Len(currentValue) - Len(CType(currentValue, String).Replace(vbLf, "")) + 1
                End If
            Else
                ' check if same as current 
                If currentValue.ToString = value Then
                    Return
                End If

                ' check if need to change row height
                newValueNumOfLines = Len(value) - Len(value.Replace(vbLf, "")) + 1
                If TypeOf currentValue Is String Then
                    currentValueNumOfLines = Len(currentValue) - Len(CType(currentValue, String).Replace(vbLf, "")) + 1
                End If

            End If

            ' set value
            cell.Value = value

            ' adjust column width for hidden named ranges
            '    When Parameter 1 is available and Parameter 2 is empty 
            '    then the field Parameter 2 is filled with Parameter 1 using formula =Parameter 1
            '    In this case if Parameter 2 is in hidden column set its width to 0.08
            '    This value exactly fits the letter in cell formula (formula does not have cell insed without extra space)
            '    so if you type the content of cell with formula and then load with SaveToDB it will not change column width
            '    with colum width 0.08 you can put a hidden column with lookup values near a filter cell and you will not notice it is hidden
            If CBool(cell.EntireColumn.Hidden) AndAlso CDbl(cell.ColumnWidth) <> 0.08 Then
                cell.ColumnWidth = 0.08
            End If

            ' change row height
            If currentValueNumOfLines = newValueNumOfLines Then
                Return
            End If
            ' Hidden rows keep their height.
            If CBool(cell.EntireRow.Hidden) Then
                Return
            End If

            ' Scales height by line count: a 15-point row going from 1 to 3 lines becomes 45
            ' points.
            cell.RowHeight = CDbl(cell.RowHeight) / currentValueNumOfLines * newValueNumOfLines

        Catch ex As COMException

        End Try
    End Sub

    Friend Shared Sub ClearWorkbookData(ByVal wb As Workbook)

        If wb IsNot Nothing Then
            Dim dbWorkbook As DbWorkbook = DbApplication.GetDbWorkbook(wb)
            If dbWorkbook IsNot Nothing Then
                ' A count of 0 makes the next LoadWorkbook rebuild unless the workbook really has
                ' no names.
                dbWorkbook.NamedCellsCount = 0
                dbWorkbook.NamedRanges.Clear()
                dbWorkbook.NamedCells.Clear()
            End If
        End If

    End Sub

    Friend Shared Sub SheetDelete(ByVal wb As Workbook, ByVal names As String())
        Dim dbWorkbook As DbWorkbook = DbApplication.GetDbWorkbook(wb)
        For Each name As String In names
            ' Named cells and address lists are removed for each deleted sheet.
            dbWorkbook.NamedCells.Remove(name)
            dbWorkbook.NamedRanges.Remove(name)
        Next
    End Sub

    Friend Shared Sub SheetRename(ByVal dbWorkbook As DbWorkbook, ByVal oldName As String, ByVal newName As String)
        If dbWorkbook.NamedCells.ContainsKey(oldName) Then
            ' Entries move to the new sheet name, overwriting any entry already stored under it.
            dbWorkbook.NamedCells(newName) = dbWorkbook.NamedCells(oldName)
            dbWorkbook.NamedCells.Remove(oldName)
        End If
        If dbWorkbook.NamedRanges.ContainsKey(oldName) Then
            dbWorkbook.NamedRanges(newName) = dbWorkbook.NamedRanges(oldName)
            dbWorkbook.NamedRanges.Remove(oldName)
        End If
    End Sub

    Friend Shared Function GetCursorCell(ByVal lo As ListObject) As Range
        Dim ws As Worksheet = CType(lo.Parent, Worksheet)
        Dim wb As Workbook = CType(ws.Parent, Workbook)
        Dim dbWorkbook As DbWorkbook = DbNamedCells.LoadWorkbook(wb)
        ' The cursor cell name is "CursorRow_" followed by the table name.
        Dim cursorName As String = "CursorRow_" & lo.Name
        Dim names As ISet(Of String) = Nothing

        ' try workbook scope name first in case Excel finds the workbook scope name first
        If dbWorkbook.NamedCells.TryGetValue("", names) AndAlso names.Contains(cursorName) Then
            Try
                Return wb.Names.Item(cursorName).RefersToRange
            Catch ex As COMException
            End Try
        End If

        ' try worksheet name
        If dbWorkbook.NamedCells.TryGetValue(ws.Name, names) AndAlso names.Contains(cursorName) Then
            Try
                Return ws.Range(cursorName)
            Catch ex As COMException
            End Try
        End If

        ' not found
        Return Nothing

    End Function

    Friend Shared Function GetListObjectFieldCellNames(ByVal lo As ListObject) As IList(Of String)
        Dim ws As Worksheet = CType(lo.Parent, Worksheet)
        Dim wb As Workbook = CType(ws.Parent, Workbook)

        Dim dbWorkbook As DbWorkbook = DbNamedCells.LoadWorkbook(wb)
        Dim result As New List(Of String)
        Dim loName As String = lo.Name

        ' Workbook-scope names come first, then sheet-scope names; a name present in both scopes
        ' appears twice.
        DbNamedCells.GetListObjectFieldCellNames(dbWorkbook, "", loName, result)
        DbNamedCells.GetListObjectFieldCellNames(dbWorkbook, ws.Name, loName, result)

        Return result

    End Function

    ' empty sheetName means global scope
    Private Shared Sub GetListObjectFieldCellNames(ByVal dbWorkbook As DbWorkbook, ByVal sheetName As String, ByVal loName As String, ByVal list As IList(Of String))
        Dim fieldCellStart As String = "field_" & loName & "_"
        Dim names As ISet(Of String) = Nothing

        If dbWorkbook.NamedCells.TryGetValue(sheetName, names) = False Then
            Return
        End If

        For Each name As String In names
            ' The length check requires a field part after the prefix; the match ignores case.
            If name.Length > fieldCellStart.Length AndAlso name.StartsWith(fieldCellStart, StringComparison.OrdinalIgnoreCase) Then
                list.Add(name)
            End If
        Next

    End Sub

    Friend Shared Sub RenameTableNames(ByVal lo As ListObject, ByVal oldName As String, ByVal onSheetOnly As Boolean)
        Dim ws As Worksheet = CType(lo.Parent, Worksheet)
        Dim wb As Workbook = CType(ws.Parent, Workbook)
        Dim dbWorkbook As DbWorkbook = DbNamedCells.LoadWorkbook(wb)

        ' Example: table "Orders" renamed to "Sales" turns "field_Orders_Id" into
        ' "field_Sales_Id". The index is searched with oldName because lo.Name already holds the
        ' new name.
        Dim oldText As String = "_" & oldName
        Dim newText As String = "_" & lo.Name

        Dim list As New List(Of String)

        If onSheetOnly = False Then
            DbNamedCells.GetListObjectFieldCellNames(dbWorkbook, "", oldName, list)
            For Each name As String In list
                Try
                    wb.Names.Item(name).Name = name.Replace(oldText, newText)
                Catch ex As COMException
                End Try
            Next
            ' Cleared so the sheet-scope pass below does not rename workbook-scope names again.
            list.Clear()
        End If

        DbNamedCells.GetListObjectFieldCellNames(dbWorkbook, ws.Name, oldName, list)
        For Each name As String In list
            Try
                ws.Names.Item(name).Name = name.Replace(oldText, newText)
            Catch ex As COMException
            End Try
        Next

        ' Renaming keeps the names count unchanged, so without this LoadWorkbook would keep
        ' returning the old names.
        DbNamedCells.ClearWorkbookData(wb)
    End Sub

    Friend Shared Sub DeleteTableFields(ByVal lo As ListObject)
        Dim ws As Worksheet = CType(lo.Parent, Worksheet)
        Dim wb As Workbook = CType(ws.Parent, Workbook)
        Dim dbWorkbook As DbWorkbook = DbNamedCells.LoadWorkbook(wb)
        Dim fieldCellStart As String = "field_" & lo.Name & "_"

        Dim names As ISet(Of String) = Nothing

        ' global names
        If dbWorkbook.NamedCells.TryGetValue("", names) Then
            For Each name As String In names
                If name.Length > fieldCellStart.Length AndAlso name.StartsWith(fieldCellStart, StringComparison.OrdinalIgnoreCase) Then
                    Try
                        wb.Names.Item(name).Delete()
                    Catch ex As COMException
                    End Try
                End If
            Next
        End If

        ' local names
        If dbWorkbook.NamedCells.TryGetValue(ws.Name, names) Then
            For Each name As String In names
                If name.Length > fieldCellStart.Length AndAlso name.StartsWith(fieldCellStart, StringComparison.OrdinalIgnoreCase) Then
                    Try
                        ws.Names.Item(name).Delete()
                    Catch ex As COMException
                    End Try
                End If
            Next
        End If

        ' Drops the index so the next LoadWorkbook rebuilds it without the deleted names.
        DbNamedCells.ClearWorkbookData(wb)

    End Sub

    ' deletes each broken name
    Friend Shared Function CleanNamedCells(ByVal wb As Workbook) As Boolean
        Dim result As Boolean = False
        Dim namesToDelete As New List(Of Microsoft.Office.Interop.Excel.Name)

        ' Broken names are collected first and deleted afterwards so wb.Names is not changed while
        ' it is enumerated.
        For Each nm As Microsoft.Office.Interop.Excel.Name In wb.Names
            Dim ok As Boolean = False
            Try
                ' Names that do not refer to a range throw; they count as broken only when their
                ' reference contains #REF!.
                If Not IsError(nm.RefersToRange) Then
                    ok = True
                End If
            Catch ex As ExternalException
                Try
                    ok = CStr(nm.RefersTo).IndexOf("#REF!", StringComparison.OrdinalIgnoreCase) < 0
                Catch ex2 As ExternalException
                End Try
            End Try
            If ok Then
                Continue For
            End If
            ' True means at least one broken name was found, even if deleting it failed.
            result = True
            namesToDelete.Add(nm)
        Next

        If result Then
            For Each nm As Microsoft.Office.Interop.Excel.Name In namesToDelete
                Try
                    nm.Delete()
                Catch ex As COMException
                End Try
            Next

            DbNamedCells.ClearWorkbookData(wb)
            ' Rebuilds the index at once, after the deletions.
            DbNamedCells.LoadWorkbook(wb)
        End If

        Return result
    End Function

    ' cells(name) = address
    Friend Shared Function GetNamedCellAddresses(ByVal ws As Worksheet) As IDictionary(Of String, String)
        Dim wb As Workbook = CType(ws.Parent, Workbook)
        Dim dbWorkbook As DbWorkbook = DbNamedCells.LoadWorkbook(wb)
        Dim local As IDictionary(Of String, IList(Of String)) = Nothing
        Dim result As Dictionary(Of String, String) = New Dictionary(Of String, String)

        If dbWorkbook.NamedRanges.TryGetValue(ws.Name, local) Then
            For Each kvp As KeyValuePair(Of String, IList(Of String)) In local
                For Each name As String In kvp.Value
                    ' If one name is indexed at several addresses, the last address wins.
                    result(name) = kvp.Key
                Next
            Next
        End If

        Return result

    End Function

    Friend Shared Function GetCellNames(ByVal r As Range) As IList(Of String)
        Dim ws As Worksheet = r.Worksheet
        Dim wb As Workbook = CType(ws.Parent, Workbook)
        Dim dbWorkbook As DbWorkbook = DbNamedCells.LoadWorkbook(wb)

        Dim local As IList(Of String) = Nothing
        Dim localNames As IDictionary(Of String, IList(Of String)) = Nothing
        Dim result As List(Of String) = New List(Of String)

        If dbWorkbook.NamedRanges.TryGetValue(ws.Name, localNames) Then
            ' Every cell of r is looked up one by one, so the cost grows with the size of the
            ' range.
            For Each singleCell As Range In r.Cells
                If localNames.TryGetValue(singleCell.Address(), local) Then
                    For Each name As String In local
                        result.Add(name)
                    Next
                End If
            Next
        End If

        Return result

    End Function


    ''' <summary>
    '''  Indicates if Worksheet has a cell with the given named cell (range with one cell)
    ''' </summary>
    ''' <param name="ws">The given worksheet.</param>
    ''' <param name="name">The given name.</param>
    ''' <returns>
    '''   Returns true if the given worksheet has a cell with the given name.
    ''' </returns>
    ''' <remarks>
    '''   If the Worksheet has an name without sheet name, e.g. Global or Workbook scoped name, it can be returned as  a Worksheet scoped name
    '''   but not vice-versa, a local name cannot be returned as workbook scoped
    ''' </remarks>
    Friend Shared Function HasNamedCell(ByVal ws As Worksheet, ByVal name As String) As Boolean
        Dim wb As Workbook = CType(ws.Parent, Workbook)
        Dim dbWorkbook As DbWorkbook = DbNamedCells.LoadWorkbook(wb)
        Dim locals As ISet(Of String) = Nothing

        ' try local names first because Excel looks first for local names and returns local name even if there global name with the same name
        If dbWorkbook.NamedCells.TryGetValue(ws.Name, locals) AndAlso locals.Contains(name) Then
            Return True
        End If

        ' try global names
        If dbWorkbook.NamedCells.TryGetValue("", locals) AndAlso locals.Contains(name) Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    '''  Indicates if Workbook has a cell with the given named cell (range with one cell)
    ''' </summary>
    ''' <param name="wb">The given workbook.</param>
    ''' <param name="name">The given name.</param>
    ''' <returns>
    '''   Returns true if the given workbook has a cell with the given name.
    ''' </returns>
    ''' <remarks>
    '''   If the Worksheet has an name without sheet name, e.g. Global or Workbook scoped name, it can be returned as  a Worksheet scoped name
    '''   but not vice-versa, a local name cannot be returned as workbook scoped
    ''' </remarks>

    Friend Shared Function HasWorkbookNamedCell(ByVal wb As Workbook, ByVal name As String) As Boolean
        Dim dbWorkbook As DbWorkbook = DbNamedCells.LoadWorkbook(wb)
        Dim locals As ISet(Of String) = Nothing

        ' try global names
        If dbWorkbook.NamedCells.TryGetValue("", locals) AndAlso locals.Contains(name) Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    '''  Indicates if Worksheet has a cell with the given named cell (range with one cell)
    ''' </summary>
    ''' <param name="ws">The given worksheet.</param>
    ''' <param name="name">The given name.</param>
    ''' <returns>
    '''   Returns true if the given worksheet has a cell with the given name as Worksheet scoped name
    ''' </returns>
    ''' <remarks>
    '''   If the Worksheet has an name without sheet name, e.g. Global or Workbook scoped name, it can be returned as  a Worksheet scoped name
    '''   but not vice-versa, a local name cannot be returned as workbook scoped
    ''' </remarks>

    Friend Shared Function HasWorksheetNamedCell(ByVal ws As Worksheet, ByVal name As String) As Boolean
        Dim wb As Workbook = CType(ws.Parent, Workbook)
        Dim dbWorkbook As DbWorkbook = DbNamedCells.LoadWorkbook(wb)
        Dim locals As ISet(Of String) = Nothing

        ' try local names first because Excel looks first for local names and returns local name even if there global name with the same name
        If dbWorkbook.NamedCells.TryGetValue(ws.Name, locals) AndAlso locals.Contains(name) Then
            Return True
        Else
            Return False
        End If

    End Function


    ' return "global" (name without sheet), workbook specific and reserved names values
    Friend Shared Function GetContextValues(ByVal ws As Worksheet) As IDictionary(Of String, Object)
        Dim wb As Workbook = CType(ws.Parent, Workbook)
        Dim app As Application = ws.Application
        Dim dbWorkbook As DbWorkbook = DbNamedCells.LoadWorkbook(wb)
        ' Keys are case-insensitive. Later writes overwrite earlier ones, so a named cell can
        ' override the workbook reserved values above it, but the sheet reserved values written
        ' last always win.
        Dim result As Dictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ' reserved names
        Dim workbookName As String = wb.Name
        Dim workbookPath As String = wb.Path
        Dim worksheetName As String = ws.Name
        ' A new transaction id and start time are made on every call.
        Dim transactionId As Guid = Guid.NewGuid()
        Dim transactionStartTime As DateTime = DateTime.UtcNow
        If String.IsNullOrEmpty(UserName) Then
            UserName = Environment.UserName()
        End If
        If String.IsNullOrEmpty(SaveToDB_Version) Then
            SaveToDB_Version = System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString()
        End If

        ' workbook scope reserved names
        result.Item("workbookname") = workbookName
        result.Item("workbookpath") = workbookPath
        result.Item("workbook_name") = workbookName
        result.Item("workbook_path") = workbookPath

        result.Item("transactionid") = transactionId
        result.Item("transaction_id") = transactionId
        result.Item("transactionstarttime") = transactionStartTime
        result.Item("transaction_start_time") = transactionStartTime
        result.Item("windowsusername") = UserName
        result.Item("windows_user_name") = UserName
        result.Item("savetodbversion") = SaveToDB_Version
        result.Item("savetodb_version") = SaveToDB_Version

        Dim names As ISet(Of String) = Nothing
        ' workbook scope 
        If dbWorkbook.NamedCells.TryGetValue("", names) Then
            ' ToList copies the set so names whose range can no longer be read can be dropped from
            ' the cached index inside the loop.
            For Each name As String In names.ToList()
                Try
                    result.Item(name) = wb.Names.Item(name).RefersToRange.Value
                Catch ex As ExternalException
                    names.Remove(name)
                End Try
            Next
        End If

        ' worksheet scope
        If dbWorkbook.NamedCells.TryGetValue(ws.Name, names) Then
            For Each name As String In names.ToList
                Try
                    result.Item(name) = ws.Range(name).Value
                Catch ex As ExternalException
                    names.Remove(name)
                End Try
            Next
        End If

        ' worksheet scope reserved 
        result.Item("sheetname") = worksheetName
        result.Item("datalanguage") = dbWorkbook.DataLanguage
        result.Item("sheet_name") = worksheetName
        result.Item("data_language") = dbWorkbook.DataLanguage


        Return result
    End Function

    Friend Shared Function GetRangeContextValues(ByVal r As Range) As IDictionary(Of String, Object)
        ' Unlike GetContextValues, the keys here are case-sensitive.
        Dim result As IDictionary(Of String, Object) = New Dictionary(Of String, Object)
        Dim ws As Worksheet = r.Worksheet
        ' Only worksheet-scope names are counted here; with none, the result is empty without
        ' consulting the index.
        If ws.Names.Count = 0 Then
            ' quick return if no names 
            Return result
        End If

        Dim names As IList(Of String) = DbNamedCells.GetCellNames(r)
        For Each name As String In names
            Try
                result(name) = ws.Range(name).Value
            Catch ex As COMException

            End Try
        Next
        Return result
    End Function

    ' stores current version of loaded DbWorkbook 
    Friend Shared Property Version() As Integer
        Get
            Return _Version
        End Get
        Private Set(ByVal value As Integer)
            _Version = value
        End Set
    End Property


    ''' <summary>
    ''' Rebuilds the name index only when wb.Names.Count differs from the cached count. A rename
    ''' keeps the count, so callers that rename names call ClearWorkbookData first. All sets and
    ''' address lists are reset before the rebuild.
    ''' </summary>
    Friend Shared Function LoadWorkbook(ByVal wb As Workbook) As DbWorkbook
        Dim dbWorkbook As DbWorkbook = DbApplication.GetDbWorkbook(wb)
        Dim namedCellsCount As Integer = wb.Names.Count
        If dbWorkbook.NamedCellsCount = namedCellsCount Then
            Return dbWorkbook
        End If
        ' Incremented on every rebuild, so a changed Version means the index was reloaded.
        DbNamedCells.Version += 1
        dbWorkbook.NamedCellsCount = namedCellsCount
        dbWorkbook.NamedCells.Clear()
        dbWorkbook.NamedRanges.Clear()
        dbWorkbook.NamedCells("") = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each name As Microsoft.Office.Interop.Excel.Name In wb.Names
            Try
                Dim longName As String = name.Name
                ' Names with the _xlfn. prefix are Excel's hidden names for newer functions and
                ' never refer to a user cell.
                If longName.StartsWith("_xlfn.", StringComparison.Ordinal) Then
                    Continue For
                End If
                ' RefersToRange throws for constants, formulas and broken references; the Catch
                ' below skips such names.
                Dim cell As Range = name.RefersToRange
                If cell.Cells.Count <> 1 Then
                    Continue For
                End If

                ' The index is keyed by the sheet that holds the cell, and the key "" holds
                ' workbook-scope names.
                Dim sheet As String = cell.Worksheet.Name
                ' A name without "!" is workbook scoped; a local name comes back from Excel as
                ' Sheet!name.
                If longName.IndexOf("!"c) < 0 Then
                    dbWorkbook.NamedCells("").Add(longName)
                Else
                    If Not dbWorkbook.NamedCells.ContainsKey(sheet) Then
                        dbWorkbook.NamedCells.Add(sheet, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
                    End If
                    If longName.StartsWith(sheet & "!"c, StringComparison.Ordinal) Then
                        longName = longName.Substring(sheet.Length + 1)
                    ElseIf longName.StartsWith("'" & sheet & "'!", StringComparison.Ordinal) Then
                        longName = longName.Substring(sheet.Length + 3)
                    End If
                    dbWorkbook.NamedCells(sheet).Add(longName)
                End If

                ' named cells by address
                Dim refersTo As String = cell.Address()
                If Not dbWorkbook.NamedRanges.ContainsKey(sheet) Then
                    dbWorkbook.NamedRanges.Add(sheet, New Dictionary(Of String, IList(Of String))(StringComparer.OrdinalIgnoreCase))
                    dbWorkbook.NamedRanges(sheet)(refersTo) = New List(Of String)()
                ElseIf Not dbWorkbook.NamedRanges(sheet).ContainsKey(refersTo) Then
                    dbWorkbook.NamedRanges(sheet)(refersTo) = New List(Of String)()
                End If
                dbWorkbook.NamedRanges(sheet)(refersTo).Add(longName)
            Catch ex As ExternalException
            End Try
        Next
        Return dbWorkbook
    End Function
#End Region


End Class

End Namespace
