' Marks one data row of an Excel table with a highlight driven by a workbook name.
' AddTableCursorEx stores the row number in a cell of a dedicated worksheet and defines a name
' CursorRow_<table> pointing at that cell. It then adds an expression rule that compares each
' row's offset in the table with that name, so changing the stored number moves the highlight.
' RemoveTableCursor deletes such rules and then calls RemoveTableCursorByName, which drops the
' table's name, its storage cell and stale cursor names, and removes the worksheet once no cursor
' is left on it. The localized ROW function name is cached in a shared field.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Galtario.ExcelCore
Imports Galtario.ExcelStorage

Namespace SaveToDB
    Public NotInheritable Class DbCursor
        Private Const DataSheetName As String = "SaveToDB_Cursors"
        ''' <summary>
        ''' Holds the ROW function name in the user's formula language. LoadRowFunction fills it
        ''' once, and every later call on any table reuses it.
        ''' </summary>
        Private Shared RowFunction As String
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Gets the localized name by writing =ROW() into A10 of ws, reading FormulaLocal and
        ''' stripping "()" and "="; in an English interface the result is ROW. Events stay off
        ''' during the temporary edit so change handlers do not react to it.
        ''' </summary>
        Private Shared Sub LoadRowFunction(ByVal ws As Excel.Worksheet)
            If String.IsNullOrEmpty(RowFunction) Then
                Dim app = ws.Application
                Dim tmp_cell = DirectCast(ws.Cells(10, 1), Excel.Range)
                Dim tmp_formula = tmp_cell.Formula
                Dim EnableEvents = app.EnableEvents
                If EnableEvents Then app.EnableEvents = False
                Try
                    tmp_cell.Formula = "=ROW()"
                    RowFunction = CStr(tmp_cell.FormulaLocal).Replace("()", String.Empty).Replace("=", String.Empty)
                    ' Puts the cell's previous formula back once the local name has been read.
                    tmp_cell.Formula = tmp_formula
                Finally
                    If EnableEvents Then app.EnableEvents = EnableEvents
                End Try
            End If
        End Sub


        ''' <summary>
        ''' Moves a cursor only when RemoveTableCursor found one, so a table without a cursor stays
        ''' without one.
        ''' </summary>
        Friend Shared Sub UpdateTableCursor(ByVal lo As Excel.ListObject, ByVal cursorRow As Integer)
            If (RemoveTableCursor(New ListObjectContext(lo))) Then
                AddTableCursorEx(lo, cursorRow)
            End If
        End Sub

        ''' <summary>
        ''' Adds a cursor unconditionally; the removal first keeps the table from holding two cursor
        ''' rules or a clashing name.
        ''' </summary>
        Friend Shared Sub AddTableCursor(ByVal lo As Excel.ListObject, ByVal cursorRow As Integer)
            RemoveTableCursor(New ListObjectContext(lo))
            AddTableCursorEx(lo, cursorRow)
        End Sub

        ''' <summary>
        ''' cursorRow counts data rows from 1, and 0 asks for the row under the current selection. A
        ''' table with no data rows gets the rule on its insert row.
        ''' </summary>
        Private Shared Sub AddTableCursorEx(ByVal lo As Excel.ListObject, ByVal cursorRow As Integer)
            Dim app = lo.Application
            Dim wb = DirectCast(DirectCast(lo.Parent, Excel.Worksheet).Parent, Excel.Workbook)
            Dim originalCell = DirectCast(app.Selection, Excel.Range)
            Dim target_range = lo.DataBodyRange
            If target_range Is Nothing Then target_range = lo.InsertRowRange
            If (cursorRow = 0) Then
                ' Derives the row from the selection when none is given. Example: table at row 5
                ' with headers and selection on row 8 gives 3. Without headers, selection on row 5
                ' gives 1. Anything outside 1 to lo.ListRows.Count becomes 1.
                cursorRow = originalCell.Row - lo.Range.Row + (If(lo.ShowHeaders, 0, 1))
                If cursorRow > lo.ListRows.Count Then
                    cursorRow = 1
                ElseIf cursorRow < 1 Then
                    cursorRow = 1
                End If
            End If
            app.ScreenUpdating = False
            Try
                WorkbookAsDB.InsertEmptySheet(wb, DataSheetName)
                Dim ws = DirectCast(wb.Worksheets(DataSheetName), Excel.Worksheet)
                Dim used_range = ws.UsedRange
                ' Each new cursor takes the first row below the used range. For example, a used
                ' range of A1:A3 gives row 4, so the name refers to SaveToDB_Cursors!$A$4.
                Dim rowIndex = CInt(IIf(used_range Is Nothing, 1, used_range.Row + used_range.Rows.Count))
                Dim cursorRowName = "CursorRow_" + lo.Name
                Dim cursorRowNameDefinitionString = "=" + DataSheetName + "!$A$" + rowIndex.ToString("D", Globalization.CultureInfo.InvariantCulture)
                Dim EnableEventsCache As Boolean = app.EnableEvents
                ' A COM error while defining the name or writing the row is ignored, and the
                ' highlight rule is still added.
                Try
                    wb.Names.Add(Name:=cursorRowName, RefersTo:=cursorRowNameDefinitionString)
                    ' Events are switched off only around the cell write, so change handlers do
                    ' not react to the stored row number.
                    If EnableEventsCache Then app.EnableEvents = False
                    app.Range(cursorRowName).Value = cursorRow
                Catch ex As COMException
                    'Do nothing
                Finally
                    If EnableEventsCache Then app.EnableEvents = EnableEventsCache
                End Try

                LoadRowFunction(ws)
                ' Example for a table at B5: "=ROW()-ROW($B$5)=CursorRow_Table1", or
                ' "=ROW()-ROW($B$5)+1=CursorRow_Table1" without headers, so a stored value of 1
                ' means the first data row. The localized function name is used because
                ' FormatConditions.Add takes the formula in the user's language.
                Dim formula = String.Format(Globalization.CultureInfo.InvariantCulture, "={0}()-{0}({1}){3}={2}", RowFunction, DirectCast(lo.Range.Cells(1, 1), Excel.Range).Address(ReferenceStyle:=Excel.XlReferenceStyle.xlA1), cursorRowName, If(lo.ShowHeaders, "", "+1"))
                ' The table's sheet is activated and the range selected before the rule is added.
                ' The user's original selection is restored afterwards, with events off.
                target_range.Worksheet.Activate()
                target_range.Select()
                Try
                    ' The rule uses an automatic pattern colour and theme accent 5 lightened by
                    ' 0.3. A failure to add or format the rule is ignored.
                    Dim fc = DirectCast((target_range.FormatConditions.Add(Excel.XlFormatConditionType.xlExpression, Formula1:=formula)), Excel.FormatCondition)
                    fc.StopIfTrue = False
                    Dim ok = fc.Interior
                    ok.PatternColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
                    ok.ThemeColor = Excel.XlThemeColor.xlThemeColorAccent5
                    ok.TintAndShade = 0.3
                Catch ex As COMException
                    'Do nothing
                End Try
                If EnableEventsCache Then app.EnableEvents = False
                Try
                    originalCell.Worksheet.Activate()
                    originalCell.Select()
                Finally
                    ' Events are set back to the value cached before the name was written.
                    app.EnableEvents = EnableEventsCache
                End Try
                DbNamedCells.ClearWorkbookData(wb)
            Finally
                ' Screen updating is set to True here, whatever its state was on entry.
                app.ScreenUpdating = True
            End Try
        End Sub

        Friend Shared Function RemoveTableCursor(lo As Excel.ListObject) As Boolean
            Return RemoveTableCursor(New ListObjectContext(lo))
        End Function

        ''' <summary>
        ''' Returns True once any rule containing =CursorRow_ is found, even if deleting it then
        ''' raised a COM error. RemoveTableCursorByName runs whatever the result.
        ''' </summary>
        Friend Shared Function RemoveTableCursor(context As ListObjectContext) As Boolean
            Dim app As Excel.Application = Nothing
            Dim originalCell As Excel.Range = Nothing
            Dim target_range = context.ListObjectDataBodyRange
            If target_range Is Nothing Then target_range = context.ListObjectInsertRowRange
            Dim screenUpdating As Boolean = True
            Dim activeCellChanged As Boolean = False
            Dim alreadyChanged As Boolean = False
            Try
                Dim fcs = target_range.FormatConditions
                ' Walks backwards so that each deletion leaves the indices still to visit
                ' unchanged.
                For i = fcs.Count To 1 Step -1
                    Try
                        ' xlExpression is the only type AddTableCursorEx creates.
                        If (ExcelFunctions.GetFormatConditionType(fcs.Item(i)) <> Excel.XlFormatConditionType.xlExpression) Then Continue For
                        Dim fc = DirectCast(fcs.Item(i), Excel.FormatCondition)
                        Dim str = fc.Formula1
                        If (String.IsNullOrEmpty(str)) Then Continue For
                        If (str.IndexOf("=CursorRow_", StringComparison.OrdinalIgnoreCase) < 0) Then Continue For
                        ' Screen updating, the selection and the active sheet are saved and
                        ' changed only on the first match, so a table without a cursor leaves the
                        ' interface untouched.
                        If Not alreadyChanged Then
                            alreadyChanged = True
                            app = context.Application
                            screenUpdating = app.ScreenUpdating
                            If screenUpdating Then app.ScreenUpdating = False
                            originalCell = DirectCast(app.Selection, Excel.Range)
                            activeCellChanged = (originalCell.Worksheet.Name <> target_range.Worksheet.Name)
                            If activeCellChanged Then target_range.Worksheet.Activate()
                            target_range.Select()
                        End If
                        fc.Delete()
                    Catch ex As COMException
                        'do nothing
                    End Try
                Next
                fcs = Nothing
                RemoveTableCursorByName(context.Workbook, context.ListObjectName)
            Finally
                ' Restores the saved selection and sheet with events off, then turns screen
                ' updating back on only if it was on before.
                If alreadyChanged Then
                    Dim EnableEvents = app.EnableEvents
                    If EnableEvents Then app.EnableEvents = False
                    Try
                        If activeCellChanged Then originalCell.Worksheet.Activate()
                        originalCell.Select()
                    Finally
                        If EnableEvents Then app.EnableEvents = EnableEvents
                    End Try
                    If screenUpdating Then app.ScreenUpdating = screenUpdating
                End If
            End Try
            Return alreadyChanged
        End Function

        ''' <summary>
        ''' Deletes this table's cursor name and its storage cell. It also deletes any cursor name
        ''' whose reference is broken (contains "!#") or points at a SaveToDB_Cursors sheet in
        ''' another workbook.
        ''' </summary>
        Friend Shared Sub RemoveTableCursorByName(ByVal wb As Excel.Workbook, ByVal listObjectName As String)
            Dim app = wb.Application
            Dim cursorRowName = "CursorRow_" + listObjectName
            Dim hasAnotherCursor As Boolean = False
            Dim cursorWasDeleted As Boolean = False
            For i = wb.Names.Count To 1 Step -1
                Dim theName = wb.Names.Item(i)
                If theName.Name Is Nothing OrElse Not theName.Name.StartsWith("CursorRow_", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim refersToRange As String = CStr(theName.RefersTo)
                If refersToRange.IndexOf("!#", StringComparison.Ordinal) > 0 OrElse refersToRange.IndexOf("]SaveToDB_Cursors", StringComparison.OrdinalIgnoreCase) > 0 Then
                    theName.Delete()
                    cursorWasDeleted = True
                ElseIf String.Equals(theName.Name, cursorRowName, StringComparison.OrdinalIgnoreCase) Then
                    theName.Delete()
                    cursorWasDeleted = True
                    If refersToRange.StartsWith("=" + DataSheetName + "!", StringComparison.OrdinalIgnoreCase) Then
                        Dim enableEvents = app.EnableEvents
                        If enableEvents Then app.EnableEvents = False
                        Try
                            ' Deletes the cell at the address after the "!" with xlUp, for example
                            ' $A$4 from =SaveToDB_Cursors!$A$4.
                            DirectCast(wb.Worksheets(DataSheetName), Excel.Worksheet).Range(refersToRange.Substring(refersToRange.IndexOf("!"c) + 1)).Delete(Excel.XlDirection.xlUp)
                        Catch ex As COMException
                            'do nothing
                        Finally
                            If enableEvents Then app.EnableEvents = enableEvents
                        End Try
                    End If
                ElseIf refersToRange.StartsWith("=" + DataSheetName + "!", StringComparison.OrdinalIgnoreCase) Then
                    ' A name of another table that still refers to the storage sheet keeps that
                    ' sheet from being deleted.
                    hasAnotherCursor = True
                End If
            Next
            ' For example, removing the only cursor deletes the sheet, while removing one of two
            ' cursors leaves it in place.
            If Not hasAnotherCursor AndAlso cursorWasDeleted Then
                WorkbookAsDB.DeleteSheet(wb, DataSheetName)
            End If

            'We need it for Excel 2013
            For Each ws As Excel.Worksheet In wb.Worksheets
                For i = ws.Names.Count To 1 Step -1
                    Dim wsName = ws.Names.Item(i)
                    ' Sheet-scoped names look like Sheet1!CursorRow_x, so they are matched by
                    ' substring and removed only when broken or external. The sheet-deletion
                    ' decision has already been made at this point.
                    If wsName.Name Is Nothing OrElse wsName.Name.IndexOf("!CursorRow_", StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                    Dim refersToRange As String = CStr(wsName.RefersTo)
                    If refersToRange.IndexOf("!#", StringComparison.Ordinal) > 0 OrElse refersToRange.IndexOf("]SaveToDB_Cursors", StringComparison.OrdinalIgnoreCase) > 0 Then
                        wsName.Delete()
                        cursorWasDeleted = True
                    End If
                Next
            Next
            ' Workbook data is cleared only when some cursor name was actually deleted.
            If cursorWasDeleted Then DbNamedCells.ClearWorkbookData(wb)
        End Sub

    End Class
End Namespace
