' Exports the data behind an Excel query or table to a CSV, HTML or SQL INSERT file that the user
' picks in a save dialog. ExportFormat describes one format and can be written into a file name as
' a ";Key=Value" suffix. ShowSaveAsDialog reads such a suffix from a remembered or default name,
' builds the dialog's filter list, and stores the chosen name, with its suffix, in FileNames under
' the query name. SaveQueryDataAs loads the rows from the database, while SaveTableDataAs reads
' them from a ListObject through GetValues. Both then convert the rows to text and write it in the
' chosen code page to the path before the first ";".
Option Strict On
Imports System.Data
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports Galtario.Core
Imports Galtario.Data
Imports Galtario.ExcelCore
Imports Galtario.WebAuth
Imports Galtario.WebData

Namespace SaveToDB

''' <summary>
''' Holds only shared members; the private constructor stops instances from being created.
''' </summary>
Friend NotInheritable Class DbSaveAs

#Region " Save As "

    ''' <summary>
    ''' One entry of the save dialog's format list, which also round-trips through file names via
    ''' ParseFileName and GetFileNameAndFormat.
    ''' </summary>
    Private Class ExportFormat
        Implements IComparer(Of ExportFormat)

        ''' <summary>
        ''' Compared in upper case by the Select Case blocks; ParseFileName upper-cases the Format
        ''' option before storing it.
        ''' </summary>
        Public Property ExportType As String

        ''' <summary>
        ''' Zero is shown as UTF-8 in GetFilter and is left out of the file-name suffix, which is
        ''' only written for positive values.
        ''' </summary>
        Public Property CodePage As Integer

        Public Property Separator As String

        ''' <summary>
        ''' Separates the two INSERT entries in the list, but is not part of Equals, Compare or the
        ''' file-name suffix.
        ''' </summary>
        Public Property InsertIdentity As Boolean

        ''' <summary>
        ''' MSAccess is treated as "no server": GetFileNameAndFormat omits it, and GetFilter shows
        ''' no server name for it.
        ''' </summary>
        Public Property ServerType As DbServerType

        Public Sub New()

        End Sub

        Public Sub New(exportType As String, codePage As Integer, separator As String)
            Me.ExportType = exportType
            Me.CodePage = codePage
            Me.Separator = separator
        End Sub

        ''' <summary>
        ''' Builds one "description|pattern" pair for SaveFileDialog.Filter, with the encoding's
        ''' name filling {0}. Returns Nothing for a null or unknown type, and also for a CSV
        ''' separator other than ";", "," or "Tab", which drops through to the final Return.
        ''' </summary>
        Public ReadOnly Property GetFilter() As String
            Get
                If Me.ExportType Is Nothing Then
                    Return Nothing
                End If

                ' A code page of 0 is shown as UTF-8, and any other value is looked up by number.
                Dim encoding = If(Me.CodePage = 0, System.Text.Encoding.UTF8, System.Text.Encoding.GetEncoding(Me.CodePage))
                Select Case Me.ExportType.ToUpperInvariant()
                    Case "CSV"
                        Select Case Me.Separator
                            Case ";"
                                Return LocalizationManager.GetString("CSV ({0}, Semicolon Delimited) (*.csv)|*.csv", encoding.EncodingName)
                            Case ","
                                Return LocalizationManager.GetString("CSV ({0}, Comma Delimited) (*.csv)|*.csv", encoding.EncodingName)
                            Case "Tab"
                                Return LocalizationManager.GetString("CSV ({0}, Tab Delimited) (*.csv)|*.csv", encoding.EncodingName)
                        End Select
                    Case "HTM", "HTML"
                        Return LocalizationManager.GetString("Web Page ({0}) (*.hml;*.html)|*.htm;*.html", encoding.EncodingName)
                    Case "XML"
                        Return LocalizationManager.GetString("XML Data (*.xml)|*.xml", encoding.EncodingName)
                    Case "SQL", "INSERT"
                        Dim dbt As String = Nothing
                        ' Only the listed servers add their name plus a trailing space before the
                        ' encoding; any other server leaves the description without a server name.
                        Select Case Me.ServerType
                            Case DbServerType.PostgreSQL,
                                 DbServerType.MSSQL,
                                 DbServerType.Db2,
                                 DbServerType.MySQL,
                                 DbServerType.OracleOleDb,
                                 DbServerType.OracleODP
                                dbt = New DbServer(Me.ServerType).Name & " "
                            Case Else
                                dbt = ""
                        End Select
                        If Me.InsertIdentity Then
                            Return LocalizationManager.GetString("INSERT Commands {0}({1}) with Identities (*.sql)|*.sql", dbt, encoding.EncodingName)
                        Else
                            Return LocalizationManager.GetString("INSERT Commands {0}({1}) (*.sql)|*.sql", dbt, encoding.EncodingName)
                        End If
                    Case Else
                        Return Nothing
                End Select
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Extension appended by ShowSaveAsDialog when the chosen name has none; an unknown
        ''' non-null type falls back to ".csv".
        ''' </summary>
        Public ReadOnly Property FileExt() As String
            Get
                If Me.ExportType Is Nothing Then
                    Return Nothing
                End If

                Select Case Me.ExportType.ToUpperInvariant()
                    Case "CSV"
                        Return ".csv"
                    Case "HTM", "HTML"
                        Return ".htm"
                    Case "XML"
                        Return ".xml"
                    Case "SQL", "INSERT"
                        Return ".sql"
                    Case Else
                        Return ".csv"
                End Select
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Splits "path;Key=Value;..." so that fileName keeps only the path and format takes the
        ''' options, with keys matched case-insensitively. Example: "C:\o\a.csv;CodePage=1251" gives
        ''' fileName "C:\o\a.csv", CodePage 1251, type CSV from the extension and separator ";".
        ''' With no ";" it returns early and format stays as passed, possibly Nothing.
        ''' </summary>
        Public Overloads Shared Sub ParseFileName(ByRef fileName As String, ByRef format As ExportFormat)
            If fileName Is Nothing Then
                Return
            End If

            Dim flds() As String = fileName.Trim.Split(";"c)
            fileName = flds(0)
            If flds.Length = 1 Then
                Return
            End If
            If format Is Nothing Then
                format = New ExportFormat
            End If
            For i As Integer = 1 To flds.Length - 1
                ' IndexOf > 0 skips pieces that have no "=" or that start with "=".
                If flds(i) IsNot Nothing AndAlso flds(i).IndexOf("="c) > 0 Then
                    ' The limit of 2 keeps any further "=" inside the value.
                    Dim param() As String = flds(i).Split(New Char() {"="c}, 2)
                    Select Case param(0).ToUpperInvariant()
                        Case "CODEPAGE"
                            Dim cp As Integer
                            If Integer.TryParse(param(1), cp) Then
                                format.CodePage = cp
                            End If
                        Case "FORMAT"
                            format.ExportType = param(1).ToUpperInvariant()
                        Case "SEPARATOR"
                            format.Separator = param(1)
                        Case "SERVER"
                            ' Accepts only exact enum member names; any other text leaves
                            ' ServerType unchanged.
                            If [Enum].IsDefined(GetType(DbServerType), param(1)) Then
                                format.ServerType = CType([Enum].Parse(GetType(DbServerType), param(1)), DbServerType)
                            End If
                    End Select
                End If
            Next i

            ' The extension decides the type only when no Format option was given; an unrecognised
            ' extension leaves the type empty.
            If String.IsNullOrEmpty(format.ExportType) Then
                Select Case System.IO.Path.GetExtension(fileName).ToUpperInvariant()
                    Case ".CSV"
                        format.ExportType = "CSV"
                    Case ".XML"
                        format.ExportType = "XML"
                    Case ".HTM", ".HTML"
                        format.ExportType = "HTM"
                    Case ".SQL"
                        format.ExportType = "INSERT"
                End Select
            End If
            ' A CSV with no separator, including an empty one left over from a trailing ";", gets
            ' ";".
            If format.ExportType = "CSV" AndAlso String.IsNullOrEmpty(format.Separator) Then
                format.Separator = ";"
            End If
            ' INSERT never keeps MSAccess; it becomes PostgreSQL, so the suffix later carries
            ' Server=PostgreSQL.
            If format.ExportType = "INSERT" AndAlso format.ServerType = DbServerType.MSAccess Then
                format.ServerType = DbServerType.PostgreSQL
            End If
        End Sub

        ''' <summary>
        ''' Writes the options back after the name in a fixed order, leaving out a zero code page,
        ''' an empty type or separator, and MSAccess. Example: "a.csv" with CSV, 65001, ";" and
        ''' MSAccess gives "a.csv;CodePage=65001;Format=CSV;Separator=;". When parsed, the last ";"
        ''' splits off and leaves an empty separator, which ParseFileName resets to ";".
        ''' </summary>
        Public Shared Function GetFileNameAndFormat(ByVal fileName As String, ByVal format As ExportFormat) As String
            If format Is Nothing Then
                Return fileName
            Else
                Return fileName & _
                    If(format.CodePage > 0, String.Format(Globalization.CultureInfo.InvariantCulture, ";CodePage={0}", format.CodePage), "") & _
                    If(Not String.IsNullOrEmpty(format.ExportType), String.Format(Globalization.CultureInfo.InvariantCulture, ";Format={0}", format.ExportType), "") & _
                    If(Not String.IsNullOrEmpty(format.Separator), String.Format(Globalization.CultureInfo.InvariantCulture, ";Separator={0}", format.Separator), "") & _
                    If(format.ServerType = DbServerType.MSAccess, "", String.Format(Globalization.CultureInfo.InvariantCulture, ";Server={0}", format.ServerType))
            End If
        End Function

        ''' <summary>
        ''' Used by FindIndex to match list entries against a given format.
        ''' </summary>
        Public Overloads Function Equals(objA As ExportFormat) As Boolean
            Return Equals(objA, Me)
        End Function

        ''' <summary>
        ''' Two Nothings are equal and one Nothing is unequal. Type and separator ignore case, and
        ''' InsertIdentity is not compared, so either INSERT entry matches the first one in the
        ''' list.
        ''' </summary>
        Public Overloads Shared Function Equals(objA As ExportFormat, objB As ExportFormat) As Boolean
            If objA Is Nothing AndAlso objB Is Nothing Then
                Return True
            End If
            If objA Is Nothing OrElse objB Is Nothing Then
                Return False
            End If
            Return String.Equals(objA.ExportType, objB.ExportType, StringComparison.OrdinalIgnoreCase) AndAlso _
                objA.CodePage = objB.CodePage AndAlso _
                String.Equals(objA.Separator, objB.Separator, StringComparison.OrdinalIgnoreCase) AndAlso _
                objA.ServerType = objB.ServerType
        End Function

        ''' <summary>
        ''' Orders by type, code page, separator and server in that order; a null argument throws
        ''' instead of sorting first.
        ''' </summary>
        Public Function Compare(x As ExportFormat, y As ExportFormat) As Integer Implements IComparer(Of ExportFormat).Compare
            If x Is Nothing Then
                Throw New ArgumentNullException(NameOf(x))
            End If
            If y Is Nothing Then
                Throw New ArgumentNullException(NameOf(y))
            End If
            Dim res As Integer = String.Compare(x.ExportType, y.ExportType, StringComparison.OrdinalIgnoreCase)
            If res <> 0 Then
                Return res
            End If
            res = If(x.CodePage < y.CodePage, -1, If(x.CodePage > y.CodePage, 1, 0))
            If res <> 0 Then
                Return res
            End If
            res = String.Compare(x.Separator, y.Separator, StringComparison.OrdinalIgnoreCase)
            If res <> 0 Then
                Return res
            End If
            res = If(x.ServerType < y.ServerType, -1, If(x.ServerType > y.ServerType, 1, 0))
            Return res
        End Function

        ''' <summary>
        ''' Code pages come from the installed input languages: each culture's ANSI page, plus its
        ''' OEM page unless that is 437. Then 1200 and 65001 are added if missing. Each code page
        ''' gets a ";" and a "," CSV entry, followed by UTF-8 HTML and, optionally, two UTF-8 INSERT
        ''' entries. Example: only en-US installed gives code pages 1252, 1200 and 65001, which
        ''' makes six CSV entries.
        ''' </summary>
        Public Shared Function GetExportFormats(format As ExportFormat, includeInsert As Boolean) As List(Of ExportFormat)
            Dim lst As New List(Of ExportFormat)()
            Dim codePages As New List(Of Integer)()

            Dim codepagesAdded As New HashSet(Of Integer)
            For Each lang As System.Windows.Forms.InputLanguage In InputLanguage.InstalledInputLanguages
                Dim c = lang.Culture
                If Not codepagesAdded.Contains(c.TextInfo.ANSICodePage) Then
                    codePages.Add(c.TextInfo.ANSICodePage)
                    codepagesAdded.Add(c.TextInfo.ANSICodePage)
                End If
                If c.TextInfo.OEMCodePage <> 437 AndAlso Not codepagesAdded.Contains(c.TextInfo.OEMCodePage) Then
                    codePages.Add(c.TextInfo.OEMCodePage)
                    codepagesAdded.Add(c.TextInfo.OEMCodePage)
                End If
            Next lang
            ' codepagesAdded is not updated here, but the two constants differ, so neither can be
            ' added twice.
            If Not codepagesAdded.Contains(1200) Then
                codePages.Add(1200)
            End If
            If Not codepagesAdded.Contains(65001) Then
                codePages.Add(65001)
            End If

            For Each cp In codePages
                lst.Add(New ExportFormat("CSV", cp, ";"))
                lst.Add(New ExportFormat("CSV", cp, ","))
            Next

            lst.Add(New ExportFormat("HTML", 65001, ""))
            If includeInsert Then
                lst.Add(New ExportFormat("INSERT", 65001, ""))
                lst.Add(New ExportFormat("INSERT", 65001, "") With {.InsertIdentity = True})
            End If

            ' A format that matches no entry goes first, so the dialog can preselect it at index
            ' 0.
            If format IsNot Nothing AndAlso format.ExportType IsNot Nothing Then
                If FindIndex(lst, format) < 0 Then
                    lst.Insert(0, format)
                End If
            End If

            Return lst
        End Function

        ''' <summary>
        ''' Returns -1 for a null format; otherwise returns the first entry that Equals it.
        ''' </summary>
        Public Shared Function FindIndex(formats As List(Of ExportFormat), format As ExportFormat) As Integer
            If format Is Nothing Then
                Return -1
            End If
            Return formats.FindIndex(Function(x) format.Equals(x))
        End Function

    End Class

    ''' <summary>
    ''' Last name chosen for each query, with its option suffix, keyed case-insensitively; it is
    ''' shared by all calls for the life of the process.
    ''' </summary>
    Private Shared FileNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Prepares a name and format, shows the dialog, and on OK returns the chosen name (with
    ''' suffix) and format through the ByRef arguments. Cancel returns False and leaves FileNames
    ''' unchanged.
    ''' </summary>
    Private Shared Function ShowSaveAsDialog(queryName As String, defaultFileName As String, currentDirectory As String,
                                             ByRef fileName As String, ByRef format As ExportFormat,
                                             includeInsert As Boolean) As Boolean
        ' A name passed in by the caller wins. Otherwise the remembered name for the query is
        ' used, then the default name; the empty branch exists because TryGetValue already fills
        ' fileName.
        If String.IsNullOrEmpty(fileName) Then
            If Not String.IsNullOrEmpty(queryName) Then
                If FileNames.TryGetValue(queryName, fileName) Then

                ElseIf defaultFileName IsNot Nothing Then
                    fileName = defaultFileName
                End If
            ElseIf defaultFileName IsNot Nothing Then
                fileName = defaultFileName
            End If
        End If

        ' Формат из имени файла
        ExportFormat.ParseFileName(fileName, format)

        ' An extension is added only when format exists, that is when the name carried options. A
        ' plain default such as "Sheet1" stays without one.
        If Not String.IsNullOrEmpty(fileName) Then
            ' удаляем не допустимые символы в имени файла
            fileName = String.Join("", fileName.Split(System.IO.Path.GetInvalidPathChars()))

            ' Если в имени файла не задан формат, добавляем его по содержимому
            If String.IsNullOrEmpty(System.IO.Path.GetExtension(fileName)) Then
                If format IsNot Nothing Then
                    fileName = fileName & format.FileExt
                End If
            End If
        End If

        ' Формат сохранения
        Dim formats As List(Of ExportFormat) = ExportFormat.GetExportFormats(format, includeInsert)

        ' Each GetFilter result is already a pair, so the pairs are joined with "|"; a Nothing
        ' filter adds only the separator.
        Dim filtersBuilder As New StringBuilder()
        For Each f In formats
            If filtersBuilder.Length > 0 Then filtersBuilder.Append("|")
            filtersBuilder.Append(f.GetFilter)
        Next f
        ' Preselects the matching entry; failing that, the first entry whose code page is neither
        ' 1252 nor 437. With the en-US list above, entries 0 and 1 use 1252, so index 2 (1200,
        ' ";") is chosen.
        Dim filterIndex = ExportFormat.FindIndex(formats, format)
        If filterIndex < 0 Then
            filterIndex = 0
            For i = 0 To formats.Count - 1
                If formats(i).CodePage <> 1252 AndAlso formats(i).CodePage <> 437 Then
                    filterIndex = i
                    Exit For
                End If
            Next i
        End If

        ' Рабочая директория - из fileName, если в нём задан путь
        If Not String.IsNullOrEmpty(fileName) AndAlso Not String.IsNullOrEmpty(IO.Path.GetDirectoryName(fileName)) Then
            ' A directory inside the name overrides the workbook path, and the dialog gets only
            ' the bare file name.
            currentDirectory = System.IO.Path.GetDirectoryName(fileName)
            fileName = System.IO.Path.GetFileName(fileName)
        End If

        ' Избираем имя файла, где сохранять
        Using dlg As New SaveFileDialog()
            dlg.FileName = fileName
            dlg.InitialDirectory = currentDirectory
            dlg.Filter = filtersBuilder.ToString()
            ' SaveFileDialog.FilterIndex is 1-based, hence +1 here and -1 when reading the choice
            ' back.
            dlg.FilterIndex = filterIndex + 1
            If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
                Return False
            End If
            format = formats(dlg.FilterIndex - 1)
            ' The suffix makes the remembered name reproduce the same format next time; callers
            ' cut it off at the first ";" before writing.
            fileName = ExportFormat.GetFileNameAndFormat(dlg.FileName, format)
        End Using
        FileNames(queryName) = fileName
        Return True
    End Function

    ''' <summary>
    ''' Returns False on cancel, on a load failure (after showing the loader's message) or on a
    ''' write error; returns True once the file is written.
    ''' </summary>
    Friend Shared Function SaveQueryDataAs(connectionInfo As DbConnectedObjectInfo, ByRef fileName As String) As Boolean
        ' Sql-insert-строчки показываем только для таблиц и процедур, включая UDF
        Dim includeInsert As Boolean = connectionInfo.ObjectType.IsDbTable OrElse
            Not String.IsNullOrEmpty(connectionInfo.InsertProcedure)
        ' Starts empty, so ParseFileName creates it only if the name carries options; after OK it
        ' is always a list entry.
        Dim format As ExportFormat = Nothing
        If Not ShowSaveAsDialog(connectionInfo.QueryObject, connectionInfo.ObjectName, connectionInfo.Workbook.Path,
                                fileName, format, includeInsert) Then
            Return False
        End If

        Dim txt As String = Nothing

        With connectionInfo.Application
            .Cursor = XlMousePointer.xlWait
            Try
                ' Database objects exported as CSV are streamed through a reader converter; every
                ' other case first loads the rows into an array, which this branch treats as
                ' transposed throughout.
                If connectionInfo.ObjectType.IsDb _
                    AndAlso format.ExportType = "CSV" Then
                    Dim dataReaderToCsvConverter As New DataReaderToCsvConverter()
                    dataReaderToCsvConverter.Separator = format.Separator
                    If Not DbLoader.LoadDataByAction(connectionInfo, New Action(Of IDataReader)(AddressOf dataReaderToCsvConverter.ConvertDataReader)) Then
                        DbLoader.ShowLastMessage()
                        Return False
                    End If
                    txt = dataReaderToCsvConverter.Result
                Else
                    Dim arr(,) As Object = Nothing
                    If Not DbLoader.LoadDataToArray(connectionInfo, arr) Then
                        DbLoader.ShowLastMessage()
                        Return False
                    End If
                    ' Any type other than HTML and INSERT is written as CSV text.
                    Select Case format.ExportType
                        Case "HTML"
                            Dim title As String = connectionInfo.QueryObject
                            Dim table As String = ConvertArrayToHtml(New ObjectTableTransposed(arr), True)
                            txt = DataReaderToXmlConverter.MakeHtml(GetTemplate(), title, Nothing, table)
                        Case "INSERT"
                            txt = GetInsertText(connectionInfo, arr, True, format.InsertIdentity)
                        Case Else
                            txt = New ArrayToCsvConverter() With {
                                .Separator = format.Separator,
                                .AddRowNumber = False
                                }.ConvertTransposedArrayToCsv(arr, Nothing)
                    End Select
                End If
            Finally
                ' Runs on the early Returns as well, so the wait cursor is always reset.
                .Cursor = XlMousePointer.xlDefault
            End Try
        End With

        ' The suffix is cut at the first ";", e.g. "C:\o\a.csv;CodePage=1251;Format=CSV" writes
        ' "C:\o\a.csv" in code page 1251. Each caught error shows its message and stack trace and
        ' returns False.
        Try
            System.IO.File.WriteAllText(
                If(fileName.IndexOf(";"c) > 0, fileName.Substring(0, fileName.IndexOf(";"c)), fileName),
                txt,
                System.Text.Encoding.GetEncoding(format.CodePage))
        Catch ex As ArgumentException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
            Return False
        Catch ex As IO.IOException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
            Return False
        Catch ex As Security.SecurityException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
            Return False
        Catch ex As NotSupportedException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Maps header names to positions, chooses the insert target, builds a matching query builder,
    ''' and feeds it every data record. With InverseArray the fields run along dimension 0 and the
    ''' records along dimension 1, with headers in the first record. Returns Nothing when there is
    ''' only a header, no insert target, or an unsupported object type.
    ''' </summary>
    Private Shared Function GetInsertText(connectionInfo As DbConnectedObjectInfo, arr As Object(,), InverseArray As Boolean,
                                          insertIdentity As Boolean) As String
        Dim fieldPositions As New Dictionary(Of String, Integer)
        Dim colCount As Integer

        If InverseArray Then
            ' The count is upper minus lower, so 0 means just the header: bounds 1..1 give 0 and
            ' Nothing is returned.
            colCount = arr.GetUpperBound(1) - arr.GetLowerBound(1)
            If colCount = 0 Then
                Return Nothing
            End If
            For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                ' If a header name repeats, the later position overwrites the earlier one.
                fieldPositions(CStr(arr(i, arr.GetLowerBound(1)))) = i
            Next i
        Else
            colCount = arr.GetUpperBound(0) - arr.GetLowerBound(0)
            If colCount = 0 Then
                Return Nothing
            End If
            For i As Integer = arr.GetLowerBound(1) To arr.GetUpperBound(1)
                fieldPositions(CStr(arr(arr.GetLowerBound(0), i))) = i
            Next i
        End If

        Dim info As DbConnectedObjectInfo
        ' Tables insert into themselves; other objects need an insert procedure and the object
        ' that GetInsertObject resolves for it.
        If connectionInfo.ObjectType.IsDbTable Then
            info = connectionInfo
        Else
            If String.IsNullOrEmpty(connectionInfo.InsertProcedure) Then
                Return Nothing
            End If
            info = connectionInfo.GetInsertObject()
            If info Is Nothing Then
                Return Nothing
            End If
        End If

        ' The server comes from the source connection even when the target is the insert object.
        Dim server As DbServer = connectionInfo.Connection.Provider.Server
        Dim qb As IDbQueryBuilder
        If info.ObjectType.IsDbTableOrView Then
            qb = New DbQueryBuilderTable(server, info.QueryObject, info.Fields, fieldPositions, Nothing, Nothing, insertIdentity)
            ' With InsertNulls on, the table builder also emits nulls.
            CType(qb, DbQueryBuilderTable).InsertNulls = True
        ElseIf info.ObjectType.IsDbRoutine Then
            Dim pq As IDbQueryBuilderTableProcedure = New DbQueryBuilderTableProcedure(
                server,
                connectionInfo.Connection.Provider.ExecuteFormat(info.ObjectType.TypeName),
                connectionInfo.InsertProcedure,
                info.ObjectType.TypeName,
                info.Parameters,
                fieldPositions,
                Nothing)
            qb = New DbQueryBuilderProcedures(server, pq, Nothing, Nothing)
        ElseIf info.ObjectType.IsDbCode Then
            Dim pq As IDbQueryBuilderTableProcedure = New DbQueryBuilderTableSqlCode(
                server,
                connectionInfo.InsertProcedure,
                fieldPositions,
                Nothing)
            qb = New DbQueryBuilderProcedures(server, pq, Nothing, Nothing)
        Else
            Return Nothing
        End If

        ' Set before InsertQuery so the builder reads each record along the right dimension.
        qb.InverseArray = InverseArray

        ' Формируем текст запроса
        If InverseArray Then
            ' Starts after the lower bound so the header record is skipped.
            For i As Integer = arr.GetLowerBound(1) + 1 To arr.GetUpperBound(1)
                qb.InsertQuery(arr, i)
            Next i
        Else
            For i As Integer = arr.GetLowerBound(0) + 1 To arr.GetUpperBound(0)
                qb.InsertQuery(arr, i)
            Next i
        End If

        ' Query returns the text built up by all the InsertQuery calls.
        Return qb.Query()
    End Function

    Friend Shared Sub SaveTableDataAs(sd As DbListObject)
        ' Uses the list object's query and object names as the remembered-name key and the default
        ' file name.
        SaveTableDataAs(sd.ListObject, sd.QueryObject, sd.ObjectName)
    End Sub

    Friend Shared Sub SaveTableDataAs(lo As ListObject)
        ' With no names, SaveTableDataAs falls back to the sheet name for both.
        SaveTableDataAs(lo, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Shows the dialog, reads the visible table cells, converts them and writes the file; unlike
    ''' SaveQueryDataAs it reports errors only by message box.
    ''' </summary>
    Friend Shared Sub SaveTableDataAs(lo As ListObject, queryName As String, defaultFileName As String)
        If lo Is Nothing Then
            Return
        End If
        ' The table's parent is its worksheet, and the worksheet's parent is its workbook, whose
        ' path seeds the dialog.
        Dim ws As Worksheet = CType(lo.Parent, Worksheet)
        Dim wb As Workbook = CType(ws.Parent, Workbook)

        If queryName Is Nothing Then
            queryName = ws.Name
        End If
        If defaultFileName Is Nothing Then
            defaultFileName = ws.Name
        End If

        Dim fileName As String = Nothing
        Dim format As ExportFormat = Nothing

        Dim dbo = DbListObjects.GetDbListObject(lo)

        ' Insert entries are offered only for tables or objects with an insert procedure.
        Dim includeInsert As Boolean = dbo.ObjectType.IsDbTable OrElse Not String.IsNullOrEmpty(dbo.InsertProcedure)

        If Not includeInsert AndAlso fileName IsNot Nothing AndAlso _
            System.String.Equals(System.IO.Path.GetExtension(fileName), ".sql", StringComparison.OrdinalIgnoreCase) Then

            fileName = System.IO.Path.ChangeExtension(fileName, ".csv")
        End If
        If Not ShowSaveAsDialog(queryName, defaultFileName, wb.Path, fileName, format, includeInsert) Then
            Return
        End If

        ' Nothing means the temporary sheet could not be made; GetValues has already shown a
        ' message.
        Dim vals(,) As Object = GetValues(lo)
        If vals Is Nothing Then
            Return
        End If

        Dim txt As String
        Select Case format.ExportType
            Case "HTML"
                ' The array is read as is (not transposed) and no "_RowNum" column is dropped.
                Dim table As String = ConvertArrayToHtml(New ObjectTable(vals), False)
                txt = DataReaderToXmlConverter.MakeHtml(GetTemplate(), queryName, Nothing, table)
            Case "INSERT"
                txt = GetInsertText(dbo, vals, False, format.InsertIdentity)
            Case Else
                ' The header row is written, and ";" is used when no separator was set.
                Dim da As New ArrayToCsvConverter() With {
                    .SkipHeaderOutput = False,
                    .Separator = If(format.Separator Is Nothing, ";", format.Separator),
                    .AddRowNumber = False
                    }
                txt = da.ConvertArrayToCsv(vals, Nothing)
        End Select

        Try
            System.IO.File.WriteAllText(
                If(fileName.IndexOf(";"c) > 0, fileName.Substring(0, fileName.IndexOf(";"c)), fileName),
                txt,
                System.Text.Encoding.GetEncoding(format.CodePage))
        Catch ex As ArgumentException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As IO.IOException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As Security.SecurityException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        Catch ex As NotSupportedException
            MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the table's visible cells, so rows hidden by a filter are left out. They are pasted
    ''' as values and number formats at B2 of a temporary sheet; the paste leaves that block
    ''' selected, so its Value gives the array. The temporary sheet is then deleted. Screen
    ''' updating, events, alerts and the user's selection are restored in Finally.
    ''' </summary>
    Public Shared Function GetValues(lo As ListObject) As Object(,)
        Dim vals(,) As Object = Nothing

        Dim app = lo.Application
        Dim wb As Workbook = CType(CType(lo.Parent, Worksheet).Parent, Workbook)

        Dim oldSelection As Range = CType(app.Selection, Range)

        Dim rng = lo.Range

        Dim errMes As String = Nothing
        Dim screenUpdating As Boolean = app.ScreenUpdating
        Dim displayAlerts As Boolean = app.DisplayAlerts

        ' Screen updating and events are switched off only if they were on, and Finally restores
        ' their earlier values.
        If screenUpdating Then app.ScreenUpdatingLogged("SaveTableDataAs", False)
        Dim enableEvents As Boolean = app.EnableEvents
        If enableEvents Then app.EnableEvents = False
        app.DisplayAlerts = False
        Try
            Dim wsTemp As Worksheet = Nothing
            Try
                ' Временный лист, чтобы скопировать в него ту же структуру
                ' на случай, если в исходном листе пустая строка
                wsTemp = CType(wb.Worksheets.Add(, , , XlSheetType.xlWorksheet), Worksheet)
            Catch ex As COMException
                errMes = ex.Message
                ' The Return still runs Finally, which shows the unlock-structure message because
                ' errMes is set.
                Return Nothing
            End Try
            rng = rng.SpecialCells(XlCellType.xlCellTypeVisible)
            rng.Copy()
            wsTemp.Select()
            CType(wsTemp.Cells(2, 2), Range).PasteSpecial(XlPasteType.xlPasteValuesAndNumberFormats)
            vals = CType(CType(app.Selection, Range).Value, Object(,))
            ' Clears copy mode after the values are read.
            ExcelFunctions.ApplicationCutCopyModeFalse(app)
            wsTemp.Delete()
        Finally
            ' Reactivates the original sheet before reselecting, since Select needs its sheet to
            ' be active.
            If oldSelection IsNot Nothing Then
                oldSelection.Worksheet.Activate()
                oldSelection.Select()
            End If
            If enableEvents Then app.EnableEvents = enableEvents
            app.DisplayAlerts = displayAlerts
            app.ScreenUpdatingLogged("SaveTableDataAs", screenUpdating)
            If Not String.IsNullOrEmpty(errMes) Then
                MsgBox(LocalizationManager.GetString("A temporary worksheet cannot be created.\r\nUnlock the workbook structure."), MsgBoxStyle.Exclamation)
            End If
        End Try

        Return vals
    End Function

    ''' <summary>
    ''' Returns Nothing for null data or a negative first row or column. The first row becomes
    ''' &lt;th&gt; cells and each later row &lt;td&gt; cells. When skipRowNumber is set and the
    ''' first header is "_RowNum" (any case), that column is dropped.
    ''' </summary>
    Public Shared Function ConvertArrayToHtml(data As IObjectTable, skipRowNumber As Boolean) As String
        If data Is Nothing OrElse data.FirstColumn < 0 OrElse data.FirstRow < 0 Then
            Return Nothing
        End If
        Dim firstRow = data.FirstRow
        Dim firstCol = data.FirstColumn
        Dim lastRow = data.LastRow
        Dim lastCol = data.LastColumn

        Dim firstFieldCol As Integer = If(skipRowNumber AndAlso
            String.Equals(CStr(data.GetValue(firstRow, firstCol)), "_RowNum",
            StringComparison.OrdinalIgnoreCase), firstCol + 1, firstCol)

        Dim txt As New StringBuilder()
        txt.AppendLine("<table>")

        ' Заголовок
        txt.Append("<tr>")
        Dim cellValue As Object
        For jCol = firstFieldCol To lastCol
            cellValue = data.GetValue(firstRow, jCol)
            txt.Append("<th>")
            txt.Append(HtmlText(cellValue))
            txt.Append("</th>")
        Next jCol
        txt.AppendLine("</tr>")

        For iRow = firstRow + 1 To lastRow
            txt.Append("<tr>")
            For jCol = firstFieldCol To lastCol
                cellValue = data.GetValue(iRow, jCol)
                txt.Append("<td>")
                If cellValue IsNot Nothing Then
                    If TypeOf cellValue Is String Then
                        Dim str = CStr(cellValue)
                        ' Different first and last line-feed positions mean at least two line
                        ' feeds: "a\nb" stays inline, while "a\nb\nc" is wrapped in <pre>.
                        If str.IndexOf(Chr(10)) <> str.LastIndexOf(Chr(10)) Then
                            txt.Append("<pre>")
                            txt.Append(HtmlText(cellValue))
                            txt.Append("</pre>")
                        Else
                            txt.Append(HtmlText(cellValue))
                        End If
                    Else
                        txt.Append(HtmlText(cellValue))
                    End If
                End If
                txt.Append("</td>")
            Next jCol
            txt.AppendLine("</tr>")
        Next iRow

        txt.Append("</table>")
        Return txt.ToString()
    End Function

    Private Shared Function HtmlText(value As Object) As String
        If value Is Nothing Then
            Return Nothing
        End If
        ' Encodes the value's ToString so markup in cells shows as text; Nothing leaves the cell
        ' empty.
        Return System.Net.WebUtility.HtmlEncode(value.ToString())
    End Function

    ''' <summary>
    ''' Reads the template file next to the assembly; if it is missing or empty, uses the built-in
    ''' resource instead.
    ''' </summary>
    Private Shared Function GetTemplate() As String
        Dim tmplFile As String = HtmlTemplateFileName()
        Dim tmpl As String = Nothing
        If Not String.IsNullOrEmpty(tmplFile) Then
            tmpl = System.IO.File.ReadAllText(tmplFile)
        End If
        If String.IsNullOrEmpty(tmpl) Then
            ' если по каким-то причинам файл не найден - используем шаблон, встроенный в ресурсы
            tmpl = My.Resources.table_template_default
        End If
        Return tmpl
    End Function

    Private Shared Function HtmlTemplateFileName() As String
        ' CodeBase is a file URI, so LocalPath turns it into a file-system path before the
        ' directory is taken.
        Dim uri As New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
        Dim fi = System.IO.Path.GetDirectoryName(uri.LocalPath) & "\Resources\table-template.htm"
        If System.IO.File.Exists(fi) Then
            Return fi
        End If
        Return Nothing
    End Function

#End Region

End Class

End Namespace
