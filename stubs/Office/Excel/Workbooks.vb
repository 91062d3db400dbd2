' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Workbooks object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The open workbooks: new ones (blank or from a template file) and opened .xlsx files.</summary>
    Public Class Workbooks
        Implements IEnumerable

        Friend _Application As Application
        Private _Counter As Integer

        ''' <summary>A new workbook "BookN" with one sheet, or a copy of a template file named after it;
        ''' raises NewWorkbook and activates it.</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            Dim file As String = If(TypeOf Template Is String, CStr(Template), Nothing)
            ' A new blank workbook always gets one sheet here, whereas Excel gives it as many
            ' sheets as the application's SheetsInNewWorkbook setting.
            Dim result As Workbook = NewWorkbook(file, 1)
            _Application.OnNewWorkbook(result)
            result.Activate()
            Return result
        End Function

        Friend Function NewWorkbook(template As String, sheetCount As Integer) As Workbook
            _Counter += 1
            Dim result As New Workbook(_Application, If(template Is Nothing, "Book", IO.Path.GetFileNameWithoutExtension(template)) & _Counter)
            If template IsNot Nothing Then
                If Not IO.File.Exists(template) Then Throw Fail("Sorry, we couldn't find " & template & ".")
                WorkbookFile.Load(result, template)
            End If
            For i As Integer = 1 To sheetCount - result.SheetList.Count
                result.CreateSheet(result.UniqueSheetName(Nothing), result.SheetList.Count)
            Next
            result._ActiveSheet = result.SheetList.FirstOrDefault(Function(s) s._Visible = XlSheetVisibility.xlSheetVisible)
            Items.Add(result)
            Return result
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                Return CType(ItemAt(Index), Workbook)
            End Get
        End Property

        ''' <summary>Opens an .xlsx file (or returns it when already open), raises WorkbookOpen and activates it.</summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional Format As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing, Optional IgnoreReadOnlyRecommended As Object = Nothing, Optional Origin As Object = Nothing, Optional Delimiter As Object = Nothing, Optional Editable As Object = Nothing, Optional Notify As Object = Nothing, Optional Converter As Object = Nothing, Optional AddToMru As Object = Nothing, Optional Local As Object = Nothing, Optional CorruptLoad As Object = Nothing) As Workbook
            ' All the optional arguments, ReadOnly and Password among them, are ignored, and only
            ' what ClosedXML can read will open; Excel honours those arguments and opens many more
            ' file formats.
            Dim file As String = IO.Path.GetFullPath(Filename)
            Dim existing As Workbook = Items.Cast(Of Workbook).FirstOrDefault(Function(w) String.Equals(w.FullName, file, StringComparison.OrdinalIgnoreCase))
            If existing IsNot Nothing Then
                existing.Activate()
                Return existing
            End If
            If Not IO.File.Exists(file) Then Throw Fail("Sorry, we couldn't find " & file & ".")
            Dim result As New Workbook(_Application, IO.Path.GetFileName(file)) With {._Path = IO.Path.GetDirectoryName(file)}
            Try
                WorkbookFile.Load(result, file)
            Catch ex As Exception When Not TypeOf ex Is Global.System.Runtime.InteropServices.COMException
                Throw Fail(ex.Message)
            End Try
            result._ActiveSheet = result.SheetList.FirstOrDefault(Function(s) s._Visible = XlSheetVisibility.xlSheetVisible)
            result.Saved = True
            Items.Add(result)
            _Application.ActivateWorkbook(result, True)
            Return result
        End Function

        Friend ReadOnly Items As New List(Of Object)

        Friend Function ItemAt(index As Object) As Object
            Return FindItem(Items, index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New ArrayList(Items).GetEnumerator()
        End Function
    End Class

End Namespace
