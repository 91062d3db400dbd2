' Creates, shows, hides and removes a fixed set of service worksheets in an Excel workbook, and
' reads and writes the SQL debug switch kept in cell B1 of the debug sheet. Insert adds whichever
' sheets are missing and then hides them all through the Show setter; Remove reveals them and
' deletes them. Visibility is read from the data sheet alone, while the setter applies to every
' listed sheet plus TableViews_Data. Cell writes run with Excel events off, and the saved screen
' updating, alert and event settings are put back afterwards.
Imports Excel = Microsoft.Office.Interop.Excel
Imports Galtario.Core
Imports Galtario.ExcelCore.ExcelFunctions

Namespace SaveToDB
Friend NotInheritable Class DbSheets
    ''' <summary>
    ''' Order matters: Insert adds missing sheets in this order after the last sheet, and Show and
    ''' Remove walk the same list.
    ''' </summary>
    Private Shared Sheets() As String = {"SaveToDB_SQLDebug", "SaveToDB_Data", "SaveToDB_LoadedID", "SaveToDB_UpdatedID", "SaveToDB_Lists"}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reports true only when SaveToDB_Data exists and is fully visible; a hidden or very hidden
    ''' data sheet, or a null workbook, gives false whatever state the other sheets are in.
    ''' </summary>
    Friend Shared Property Show(ByVal wb As Excel.Workbook) As Boolean
        Get
            If wb Is Nothing Then Return False
            If Not SheetExists(wb, "SaveToDB_Data") Then Return False
            If DirectCast(wb.Sheets("SaveToDB_Data"), Excel.Worksheet).Visible = Excel.XlSheetVisibility.xlSheetVisible Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If wb Is Nothing Then Return
            For Each sheetName As String In Sheets
                ShowSheet(wb, sheetName, value)
            Next
            ' TableViews_Data is toggled with the listed sheets but is not in the list, so Insert
            ' never creates it and Remove never deletes it.
            ShowSheet(wb, "TableViews_Data", value)
        End Set
    End Property
    Private Shared Sub ShowSheet(ByVal wb As Excel.Workbook, ByVal sheetName As String, ByVal show As Boolean)
        If SheetExists(wb, sheetName) Then
            With DirectCast(wb.Sheets(sheetName), Excel.Worksheet)
                If show Then
                    .Visible = Excel.XlSheetVisibility.xlSheetVisible
                Else
                    ' Very hidden sheets do not appear in Excel's Unhide dialog, so they come back
                    ' only through code such as this setter.
                    .Visible = Excel.XlSheetVisibility.xlSheetVeryHidden
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Only the exact text "On" in B1 counts as enabled; any other value, or a missing sheet, reads
    ''' as false, and the setter does nothing when the sheet is missing.
    ''' </summary>
    Friend Shared Property SqlDebugEnabled(ByVal wb As Excel.Workbook) As Boolean
        Get
            If SheetExists(wb, "SaveToDB_SQLDebug") Then
                Return CStr(DirectCast(wb.Worksheets("SaveToDB_SQLDebug"), Excel.Worksheet).Range("B1").Value) = "On"
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            Dim app As Excel.Application = wb.Application
            If SheetExists(wb, "SaveToDB_SQLDebug") Then
                If value Then
                    With CType(wb.Worksheets("SaveToDB_SQLDebug"), Excel.Worksheet)
                        If CStr(.Range("B1").Value) <> "On" Then
                            Dim bEvents As Boolean = app.EnableEvents
                            ' Events are switched off so this write does not raise the workbook's
                            ' change events, and the prior setting is restored even if the write
                            ' fails.
                            app.EnableEvents = False
                            Try
                                .Range("B1").Value = "On"
                            Finally
                                app.EnableEvents = bEvents
                            End Try
                        End If
                        .Visible = Excel.XlSheetVisibility.xlSheetVisible
                    End With
                Else
                    With CType(wb.Worksheets("SaveToDB_SQLDebug"), Excel.Worksheet)
                        If CStr(.Range("B1").Value) <> "Off" Then
                            Dim bEvents As Boolean = app.EnableEvents
                            app.EnableEvents = False
                            Try
                                .Range("B1").Value = "Off"
                            Finally
                                app.EnableEvents = bEvents
                            End Try
                        End If
                        ' Turning debug off hides the sheet only while the service sheets are
                        ' hidden overall, so it stays visible when the user has them shown.
                        If Not DbSheets.Show(wb) Then
                            .Visible = Excel.XlSheetVisibility.xlSheetVeryHidden
                        End If
                    End With
                End If
            End If
        End Set
    End Property

    Friend Shared Sub Insert(ByVal wb As Excel.Workbook)
        If wb Is Nothing Then Return
        Dim app As Excel.Application = wb.Application
        Dim wsActive As Object = wb.ActiveSheet
        Dim bScreenUpdating As Boolean = app.ScreenUpdating
        app.ScreenUpdatingLogged("DbSheets.Insert", False)
        ' Each added sheet becomes the anchor for the next one, so missing sheets end up at the
        ' end of the workbook in list order.
        Dim wsLastSheet As Object = wb.Sheets(wb.Sheets.Count)
        For Each sheetName As String In Sheets
            If Not SheetExists(wb, sheetName) Then
                Dim ws As Excel.Worksheet = CType(wb.Sheets.Add(After:=wsLastSheet, Type:=Excel.XlSheetType.xlWorksheet), Excel.Worksheet)
                ws.Name = sheetName
                wsLastSheet = ws
                Dim firstVisibleRow As Integer = 1

                Dim bEvents As Boolean = app.EnableEvents
                If bEvents Then app.EnableEvents = False
                Try
                    If sheetName = "SaveToDB_Data" OrElse sheetName = "SaveToDB_LoadedID" OrElse sheetName = "SaveToDB_UpdatedID" Then
                        With ws
                            .Range("A1").Value = "ID"
                            .Range("A1").Font.Bold = True
                            .UsedRange.Columns.AutoFit()
                        End With
                    ElseIf sheetName = "SaveToDB_Lists" Then
                        With ws
                            .Range("A1").Value = "ID"
                            CType(.Columns("A:C"), Excel.Range).ColumnWidth = 27.86
                        End With
                    ElseIf sheetName = "SaveToDB_SQLDebug" Then
                        With ws
                            .Range("A1:D1").Value = {LocalizationManager.GetString("Use SQL Debug:"), "Off", "", LocalizationManager.GetString("You can use ""Save to DB"" button to execute commands")}
                            .Range("A1:B1").Font.Bold = True
                            With .Range("B1").Validation
                                .Delete()
                                ' The list source joins On and Off with the application's locale
                                ' list separator, since a fixed comma would not split correctly
                                ' where the separator is a semicolon.
                                .Add(Excel.XlDVType.xlValidateList, Excel.XlDVAlertStyle.xlValidAlertStop, Excel.XlFormatConditionOperator.xlBetween, "On" & CStr(app.International(Excel.XlApplicationInternational.xlListSeparator)) & "Off")
                                .IgnoreBlank = True
                                .InCellDropdown = True
                                .InputTitle = String.Empty
                                .ErrorTitle = String.Empty
                                .InputMessage = String.Empty
                                .ErrorMessage = String.Empty
                                .ShowInput = True
                                .ShowError = True
                            End With
                            .Range("A2:E2").Value = {"Sheet", "Server", "Database", "Command", "Executed"}
                            .Range("A2:E2").Font.Bold = True
                            .UsedRange.Columns.AutoFit()
                            CType(.Columns(4), Excel.Range).ColumnWidth = 99.29
                            ' The debug sheet has its column header in row 2 under the switch row,
                            ' so its frozen split sits below row 2 instead of row 1.
                            firstVisibleRow = 2
                        End With
                    End If

                    ' Sheets.Add makes the new sheet active, so the active window's split and
                    ' frozen panes apply to the sheet just created.
                    app.ActiveWindow.SplitRow = firstVisibleRow
                    app.ActiveWindow.FreezePanes = True
                Finally
                    If bEvents Then app.EnableEvents = bEvents
                End Try
            End If
        Next
        ' Re-activating the saved sheet undoes the activation caused by adding sheets, and
        ' Show(wb) = False then makes every service sheet very hidden, including ones that already
        ' existed.
        SheetActivate(wsActive)
        DbSheets.Show(wb) = False
        app.ScreenUpdatingLogged("DbSheets.Insert", bScreenUpdating)
    End Sub

    Friend Shared Sub Remove(ByVal wb As Excel.Workbook)
        If wb Is Nothing Then Return
        Dim app As Excel.Application = wb.Application
        Dim bScreenUpdating As Boolean = app.ScreenUpdating
        app.ScreenUpdatingLogged("DbSheets.Remove", False)
        Dim bAlerts As Boolean = app.DisplayAlerts
        ' Alerts are suppressed so Worksheet.Delete does not ask the user to confirm each
        ' deletion.
        app.DisplayAlerts = False
        DbSheets.Show(wb) = True
        For Each sheetName As String In Sheets
            If SheetExists(wb, sheetName) Then
                CType(wb.Sheets(sheetName), Excel.Worksheet).Delete()
            End If
        Next
        app.ScreenUpdatingLogged("DbSheets.Remove", bScreenUpdating)
        app.DisplayAlerts = bAlerts
    End Sub

End Class
End Namespace
