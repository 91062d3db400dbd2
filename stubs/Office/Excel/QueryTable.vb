' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the QueryTable object, with the members the add-in calls.

Imports System.Data
Imports System.Data.Odbc
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The query behind a table: Refresh runs CommandText over the "ODBC;…" connection with
    ''' System.Data.Odbc and writes the header and rows into the table, after a first "_RowNum" column
    ''' numbered from 0 when RowNumbers is True. "OLEDB;…" fails, as Excel does where the provider is
    ''' not installed.</summary>
    Public Class QueryTable
        Friend _Table As ListObject
        Private _Connection As Object
        Private _QueryType As XlQueryType

        Public Event BeforeRefresh As RefreshEvents_BeforeRefreshEventHandler
        Public Event AfterRefresh As RefreshEvents_AfterRefreshEventHandler

        Public Property AdjustColumnWidth As Boolean = True

        Public Property CommandText As Object

        Public Property CommandType As XlCmdType = XlCmdType.xlCmdSql

        ''' <summary>"ODBC;…" or "OLEDB;…", set as one text or as pieces and read as one text; it also sets QueryType.</summary>
        Public Property Connection As Object
            Get
                Return Joined(_Connection)
            End Get
            Set(value As Object)
                _Connection = value
                _QueryType = If(ConnectionText.StartsWith("OLEDB;", StringComparison.OrdinalIgnoreCase), XlQueryType.xlOLEDBQuery, XlQueryType.xlODBCQuery)
            End Set
        End Property

        Public Property QueryType As XlQueryType
            Get
                Return _QueryType
            End Get
            Set(value As XlQueryType)
                ' QueryType can be set in this stub, unlike Excel, where QueryTable.QueryType is
                ' read-only.
                _QueryType = value
            End Set
        End Property

        Public ReadOnly Property ListObject As ListObject
            Get
                Return _Table
            End Get
        End Property

        Public Property PreserveColumnInfo As Boolean = True

        Public Property PreserveFormatting As Boolean = True

        Public Property RowNumbers As Boolean

        Public Property SavePassword As Boolean

        Private Shared Function Joined(value As Object) As String
            If TypeOf value Is Array Then Return String.Concat(CType(value, Array).Cast(Of Object).Select(Function(o) CStr(o)))
            Return CStr(value)
        End Function

        Private ReadOnly Property ConnectionText As String
            Get
                Return If(Joined(_Connection), "")
            End Get
        End Property

        ''' <summary>Runs the query and fills the table between BeforeRefresh (which may cancel) and
        ''' AfterRefresh; a failed query raises AfterRefresh(False) and a COMException.</summary>
        Public Function Refresh(Optional BackgroundQuery As Object = Nothing) As Boolean
            Dim app As Application = _Table.Application
            Dim cancel As Boolean = False
            If app.EnableEvents Then RaiseEvent BeforeRefresh(cancel)
            If cancel Then Return False
            ' BackgroundQuery is ignored here, so the query always finishes before Refresh
            ' returns, unlike Excel, where True lets the query run in the background and returns
            ' control at once.
            Dim success As Boolean = False
            Try
                Fill(Query())
                success = True
            Finally
                If app.EnableEvents Then RaiseEvent AfterRefresh(success)
            End Try
            Return True
        End Function

        Friend Function Query() As DataTable
            Dim text As String = ConnectionText
            If text.StartsWith("OLEDB;", StringComparison.OrdinalIgnoreCase) Then Throw New COMException("The OLE DB provider of this connection is not registered on this machine.", ExcelError)
            If Not text.StartsWith("ODBC;", StringComparison.OrdinalIgnoreCase) Then Throw Fail("The connection is not valid: " & text)
            Dim sql As String = Joined(CommandText)
            If CommandType = XlCmdType.xlCmdTable Then sql = "SELECT * FROM " & sql
            Try
                Using connection As New OdbcConnection(text.Substring(5))
                    connection.Open()
                    Using command As New OdbcCommand(sql, connection)
                        Using reader As OdbcDataReader = command.ExecuteReader()
                            Dim result As New DataTable
                            For i As Integer = 0 To reader.FieldCount - 1
                                result.Columns.Add(New DataColumn With {.ColumnName = UniqueColumn(result, reader.GetName(i)), .DataType = GetType(Object)})
                            Next
                            Dim values(reader.FieldCount - 1) As Object
                            Do While reader.Read()
                                reader.GetValues(values)
                                result.Rows.Add(values)
                            Loop
                            If RowNumbers Then
                                result.Columns.Add("_RowNum", GetType(Object)).SetOrdinal(0)
                                For r As Integer = 0 To result.Rows.Count - 1
                                    result.Rows(r)(0) = r
                                Next
                            End If
                            Return result
                        End Using
                    End Using
                End Using
            Catch ex As OdbcException
                Throw New COMException(ex.Message, ExcelError)
            End Try
        End Function

        Private Shared Function UniqueColumn(table As DataTable, name As String) As String
            Dim result As String = If(name = "", "Column" & (table.Columns.Count + 1), name)
            Dim i As Integer = 2
            Do While table.Columns.Contains(result)
                result = name & i
                i += 1
            Loop
            Return result
        End Function

        ''' <summary>Writes the header and the rows from the table's first cell, inserting or deleting cells
        ''' below as the row count changes.</summary>
        Private Sub Fill(data As DataTable)
            Dim lo As ListObject = _Table
            Dim sheet As Worksheet = lo._Sheet
            Dim a As Area = lo._Area
            Dim columns As Integer = data.Columns.Count
            Dim span As New Area(a.R1, a.C1, a.R1, a.C1 + Math.Max(columns, a.Columns) - 1)
            Dim oldRows As Integer = a.Rows - 1, newRows As Integer = Math.Max(1, data.Rows.Count)
            If newRows > oldRows Then
                sheet.Shift(New Area(a.R2 + 1, span.C1, a.R2 + newRows - oldRows, span.C2), True, True)
            ElseIf newRows < oldRows Then
                sheet.Shift(New Area(a.R1 + 1 + newRows, span.C1, a.R2, span.C2), True, False)
            End If
            sheet.ClearArea({New Area(a.R1, span.C1, a.R1 + newRows, span.C2)}, True, False)
            lo._Area = New Area(a.R1, a.C1, a.R1 + newRows, a.C1 + Math.Max(columns, 1) - 1)
            For c As Integer = 0 To columns - 1
                Put(sheet, a.R1, a.C1 + c, data.Columns(c).ColumnName)
                For r As Integer = 0 To data.Rows.Count - 1
                    Dim v As Object = data.Rows(r)(c)
                    Put(sheet, a.R1 + 1 + r, a.C1 + c, If(TypeOf v Is Guid OrElse TypeOf v Is Byte(), v.ToString(), v))
                Next
            Next
            lo._IsEmpty = data.Rows.Count = 0
            ListObjects.FixHeaders(lo)
        End Sub

        Private Shared Sub Put(sheet As Worksheet, r As Integer, c As Integer, value As Object)
            Dim stored As Object = ToStored(value, "@")
            If stored Is Nothing Then Return
            Dim cell As Cell = sheet.EnsureCell(r, c)
            cell.Formula = Nothing
            cell.Value = stored
            If TypeOf stored Is Date AndAlso sheet.StyleOf(r, c, "NumberFormat") Is Nothing Then cell.Styles("NumberFormat") = DateFormat(CDate(stored))
        End Sub
    End Class

End Namespace
