' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Workbook object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A workbook: its sheets, names, pivot caches and window; saved and opened as .xlsx.</summary>
    Public Class Workbook
        Friend _Application As Application
        Friend _Name As String
        Friend _Path As String = ""
        Friend ReadOnly SheetList As New List(Of Worksheet)
        Friend ReadOnly NameList As New List(Of Name)
        Friend ReadOnly _PivotCaches As New PivotCaches
        Friend ReadOnly _Windows As New Windows
        Friend _ActiveSheet As Worksheet
        Private ReadOnly _Charts As New Sheets

        Friend Sub New(app As Application, name As String)
            _Application = app
            _Name = name
            _PivotCaches._Workbook = Me
            _Windows.Items.Add(New Window With {._Workbook = Me})
        End Sub

        Public Property Application As Application
            Get
                Return _Application
            End Get
            Set(value As Application)
            End Set
        End Property

        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
            End Set
        End Property

        Public Property Path As String
            Get
                Return _Path
            End Get
            Set(value As String)
            End Set
        End Property

        Public Property FullName As String
            Get
                Return If(_Path = "", _Name, IO.Path.Combine(_Path, _Name))
            End Get
            Set(value As String)
            End Set
        End Property

        Public Property ActiveSheet As Object
            Get
                Return _ActiveSheet
            End Get
            Set(value As Object)
                CType(value, Worksheet).Activate()
            End Set
        End Property

        Public Property Sheets As Sheets
            Get
                Return New Sheets With {._Workbook = Me}
            End Get
            Set(value As Sheets)
            End Set
        End Property

        Public Property Worksheets As Sheets
            Get
                Return Sheets
            End Get
            Set(value As Sheets)
            End Set
        End Property

        ''' <summary>Chart sheets: the stand-in has none.</summary>
        Public Property Charts As Sheets
            Get
                Return _Charts
            End Get
            Set(value As Sheets)
            End Set
        End Property

        Public Property Names As Names
            Get
                Return New Names With {._Workbook = Me}
            End Get
            Set(value As Names)
            End Set
        End Property

        Public Property Windows As Windows
            Get
                Return _Windows
            End Get
            Set(value As Windows)
            End Set
        End Property

        ''' <summary>
        ''' Nothing unless set in this stub, whereas Excel returns the collection of built-in icon
        ''' sets.
        ''' </summary>
        Public Property IconSets As IconSets

        Public Function PivotCaches() As PivotCaches
            Return _PivotCaches
        End Function

        Public Function NewWindow() As Window
            ' The new window is neither activated nor recaptioned here. Excel activates it and
            ' captions the workbook's windows with their numbers, such as Book1:1 and Book1:2.
            Dim result As New Window With {._Workbook = Me}
            _Windows.Items.Add(result)
            Return result
        End Function

        ''' <summary>Makes the workbook active, raising the deactivate events of the previous one first.</summary>
        Public Sub Activate()
            _Application.ActivateWorkbook(Me)
        End Sub

        Public Property Saved As Boolean

        ''' <summary>Raises WorkbookBeforeClose (which may cancel), saves when asked, and closes.</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            If _Application.OnWorkbookBeforeClose(Me) Then Return
            If Flag(SaveChanges, False) Then
                If IsMissing(Filename) Then Save() Else SaveAs(Filename)
            End If
            _Application.CloseWorkbook(Me)
        End Sub

        Public Sub Save()
            If _Path = "" Then Throw Fail("Save method of Workbook class failed")
            SaveAs(FullName)
        End Sub

        ''' <summary>Writes sheets (with visibility), values, formulas, number formats, names and tables
        ''' to an .xlsx file, between WorkbookBeforeSave and WorkbookAfterSave.</summary>
        Public Sub SaveAs(Optional Filename As Object = Nothing, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing, Optional CreateBackup As Object = Nothing, Optional AccessMode As Object = Nothing, Optional ConflictResolution As Object = Nothing, Optional AddToMru As Object = Nothing, Optional TextCodepage As Object = Nothing, Optional TextVisualLayout As Object = Nothing, Optional Local As Object = Nothing)
            If _Application.OnWorkbookBeforeSave(Me) Then Return
            ' Every argument but Filename is ignored, so the file is always written as .xlsx with
            ' no password or backup. Excel honours FileFormat, Password, CreateBackup and the
            ' rest.
            Dim file As String = IO.Path.GetFullPath(CStr(Filename))
            Try
                WorkbookFile.Save(Me, file)
            Catch ex As Exception When Not TypeOf ex Is Global.System.Runtime.InteropServices.COMException
                Throw Fail(ex.Message)
            End Try
            _Name = IO.Path.GetFileName(file)
            _Path = IO.Path.GetDirectoryName(file)
            Saved = True
            _Application.OnWorkbookAfterSave(Me)
        End Sub

#Region "Internals"
        Friend Function FindSheet(name As String) As Worksheet
            Return SheetList.FirstOrDefault(Function(s) String.Equals(s._Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function CreateSheet(name As String, position As Integer) As Worksheet
            Dim result As New Worksheet With {._Workbook = Me, ._Name = name}
            result._ListObjects._Sheet = result
            result._PivotTables._Sheet = result
            SheetList.Insert(Math.Min(position, SheetList.Count), result)
            Return result
        End Function

        ''' <summary>"Sheet4" for a new sheet, "Data (2)" for a copy of Data.</summary>
        Friend Function UniqueSheetName(copyOf As String) As String
            Dim i As Integer = If(copyOf Is Nothing, SheetList.Count + 1, 2)
            Do
                Dim candidate As String = If(copyOf Is Nothing, "Sheet" & i, copyOf & " (" & i & ")")
                If FindSheet(candidate) Is Nothing Then Return candidate
                i += 1
            Loop
        End Function

        Friend Function FindTable(name As String) As ListObject
            For Each ws As Worksheet In SheetList
                For Each lo As ListObject In ws._ListObjects
                    If String.Equals(lo._Name, name, StringComparison.OrdinalIgnoreCase) Then Return lo
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>"Table1", "Table2"…, or the given name with a number when it is taken.</summary>
        Friend Function UniqueTableName(baseName As String) As String
            If baseName IsNot Nothing AndAlso FindTable(baseName) Is Nothing Then Return baseName
            Dim stem As String = If(baseName, "Table")
            Dim i As Integer = 1
            Do While FindTable(stem & i) IsNot Nothing
                i += 1
            Loop
            Return stem & i
        End Function

        ''' <summary>A sheet-level name of the sheet (or "Sheet!name"), else a workbook-level name.</summary>
        Friend Function FindName(text As String, sheet As Worksheet) As Name
            Dim sheetName As String = Nothing
            Dim bare As String = SplitSheet(text, sheetName)
            Dim scope As Worksheet = If(sheetName Is Nothing, sheet, FindSheet(sheetName))
            Dim result As Name = NameList.FirstOrDefault(Function(n) n._Scope IsNot Nothing AndAlso n._Scope Is scope AndAlso String.Equals(n._Name, bare, StringComparison.OrdinalIgnoreCase))
            If result Is Nothing AndAlso sheetName Is Nothing Then result = NameList.FirstOrDefault(Function(n) n._Scope Is Nothing AndAlso String.Equals(n._Name, bare, StringComparison.OrdinalIgnoreCase))
            Return result
        End Function
#End Region

    End Class

End Namespace
