' Builds a new configuration workbook from a culture-specific Excel template, or from a blank
' single-sheet workbook when no template file exists, and adds one configured worksheet for each
' qualifying entry in the sheet list. For each entry, object information is loaded through the
' connection, a worksheet is added after the previous one, header ranges are named and formatted,
' selected ribbon parameters are set, and a list object is inserted. The variable cfgSht always
' points to the last sheet added, so new sheets appear in list order, while refSht keeps the
' template's last sheet so it can be reactivated at the end.
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Globalization
Imports System.IO
Imports Galtario.Data
Imports Galtario.ConnectionWizard
Imports Galtario.ExcelCore
Imports Galtario.ExcelEvents

Namespace SaveToDB
    Public NotInheritable Class MakeWorkbook
        ''' <summary>
        ''' Private constructor; the class only exposes shared members.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Returns the full template path, or Nothing when neither the culture-specific nor the
        ''' generic file exists; for a "de" culture it tries SaveToDB_Configuration_de.xlsx first,
        ''' then SaveToDB_Configuration.xlsx.
        ''' </summary>
        Private Shared Function GetWorkbookTemplateFileName(ByVal dataCultureInfo As CultureInfo) As String
            Dim fileName As String
            'If not found, assume default culture. 
            'Only cultures with explicit template are supported.
            For Each cultureInfix As String In {String.Concat("_", dataCultureInfo.TwoLetterISOLanguageName), ""}
                ' The CodeBase URI is converted to a local path so the Resources folder is
                ' resolved next to the executing assembly.
                fileName = Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath) & "\Resources\SaveToDB_Configuration" & cultureInfix & ".xlsx"
                If File.Exists(fileName) Then Return fileName
            Next
            Return Nothing
        End Function

        Friend Shared Sub CreateConfigurationWorkbook(ByVal app As Excel.Application, ByVal connection As DbObjectConnection, ByVal sheetList As IList(Of DbSheetConfig), ByVal dataCultureInfo As CultureInfo)
            Dim template As Object = GetWorkbookTemplateFileName(dataCultureInfo)
            ' A Nothing path makes CStr return Nothing, so the blank-worksheet template is used
            ' instead.
            If String.IsNullOrEmpty(CStr(template)) Then template = Excel.XlWBATemplate.xlWBATWorksheet
            Dim wbk As Excel.Workbook = app.Workbooks.Add(template)
            wbk.Activate()
            'Insert configuration sheet info
            Dim cfgSht As Excel.Worksheet = CType(wbk.Worksheets(wbk.Worksheets.Count), Excel.Worksheet)
            ' refSht stays fixed while cfgSht advances through the loop.
            Dim refSht As Excel.Worksheet = cfgSht

            ' When the add-in is not enabled for the new workbook, DbSheets is inserted and its
            ' Show flag set to False.
            If Not AddInGlobal.AddInEnabled(wbk) Then
                DbSheets.Insert(wbk)
                DbSheets.Show(wbk) = False
            End If
            ExcelFunctions.SheetActivate(refSht)

            Dim dataWorkbook As DbWorkbook = DbApplication.GetDbWorkbook(wbk)
            ' The culture is stored on the workbook wrapper, which every DbConnectedObjectInfo
            ' below is created from.
            dataWorkbook.DataCultureInfo = dataCultureInfo
            'Insert a worksheet per each item in the List.
            Dim appWin As Excel.Window = app.ActiveWindow

            For Each sheetInfo As DbSheetConfig In sheetList
                ' Entries are skipped when a sheet with that name already exists, when Found is
                ' false, or when QueryType is empty.
                If Not AddInGlobal.WorksheetExists(wbk, sheetInfo.SheetName) AndAlso sheetInfo.Found AndAlso Not String.IsNullOrEmpty(sheetInfo.QueryType) Then
                    Dim info As New DbConnectedObjectInfo(dataWorkbook)
                    info.Connection.ExcelConnectionString = connection.ExcelConnectionString
                    info.QueryObject = sheetInfo.QueryObject
                    info.ObjectType.TypeName = sheetInfo.QueryType
                    info.QueryList = sheetInfo.QueryList
                    info.QueryLocked = sheetInfo.QueryLocked
                    If Not DbLoader.LoadObjectInformation(info) Then
                        DbLoader.ShowLastMessage()
                        ' A user cancel skips only this entry; any other failure stops the whole
                        ' build, keeping sheets already added and leaving refSht inactive.
                        If DbLoader.LastStatus = DbExecuteStatus.UserCanceled Then Continue For
                        Return
                    End If
                    'Add the Worksheet
                    cfgSht = CType(wbk.Worksheets.Add(After:=cfgSht, Type:=Excel.XlSheetType.xlWorksheet), Excel.Worksheet)
                    cfgSht.Name = sheetInfo.SheetName
                    'Insert cached tables if they are missing
                    ExcelEvents.CheckSheet(cfgSht)
                    'Insert dynamic range names
                    cfgSht.Names.Add("SaveToDB_Comment", cfgSht.Range("C2"))
                    ' These names are defined on the sheet itself and point to the cells merged
                    ' and formatted below.
                    cfgSht.Names.Add("SaveToDB_Desc", cfgSht.Range("C4"))

                    With cfgSht
                        .Columns(1).ColumnWidth = 1.86
                        .Range("C2:N2").MergeCells = True
                        With .Range("C4").Font
                            .Size = 12
                            .Bold = True
                        End With
                        .Range("C4:N4").MergeCells = True
                    End With
                    'Hide gridlines
                    appWin.DisplayGridlines = False
                    'For USER_* tables we don't need to specify schema or catalog.
                    For Each ctrlName As String In {"LANGUAGE_NAME", "TABLE_SCHEMA", "SPECIFIC_SCHEMA"}
                        ' LANGUAGE_NAME receives the two-letter language code; the schema fields
                        ' are placed on the ribbon with an empty value, except on SQLite, where
                        ' they are left untouched.
                        Dim field As DbFieldInfo = info.GetFieldByName(ctrlName)
                        If field IsNot Nothing Then
                            If String.Equals(field.Name, "LANGUAGE_NAME", StringComparison.OrdinalIgnoreCase) Then
                                field.IsOnRibbon = True
                                info.CommandRibbonValue(field.Name) = dataCultureInfo.TwoLetterISOLanguageName
                            Else
                                If connection.Provider.Server.ServerType = DbServerType.Sqlite Then Continue For
                                field.IsOnRibbon = True
                                info.CommandRibbonValue(field.Name) = Nothing
                            End If
                            ' Values are reloaded after each field change; a failure stops the
                            ' remaining fields, but the sheet is still completed.
                            If Not DbLoader.LoadValues(info, False) Then Exit For
                        End If
                    Next
                    ' The table starts at B6, below the named header rows 2 and 4.
                    DbDataTable.InsertListObject(cfgSht, "B6", info)
                    'Make sure to display the Comment field
                    With cfgSht.Range("C2")
                        ' Column C is kept at least 0.08 wide, which also applies when it is
                        ' hidden.
                        If CDbl(.ColumnWidth) < 0.08 OrElse CBool(.EntireColumn.Hidden) Then cfgSht.Range("C2").ColumnWidth = 0.08
                    End With
                    'Reload the query list
                    If Not info.QueryLocked Then
                        ' The list object just inserted on cfgSht supplies the workbook,
                        ' connection and query list for the reload.
                        Dim dma As DbListObject = DbListObjects.GetActiveDbListObject(cfgSht)
                        If dma IsNot Nothing Then DbQueryList.ReloadQueryList(dma.Workbook, dma.Connection, dma.QueryList)
                    End If
                End If
            Next

            ' Reactivating refSht leaves the user on the template's sheet rather than the last
            ' sheet added.
            ExcelFunctions.SheetActivate(refSht)
        End Sub

    End Class
End Namespace
