' Holds the add-in's state for one Excel workbook: its data language, its password-encryption
' setting, handles to its two common task panes, and caches of queries, list objects, parameters
' and named ranges. The language and encryption settings each combine a shared default kept in the
' registry with an optional override for this workbook. LoadWorkbookOptions reads the override
' from the workbook when the object is built. SaveWorkbookOptions writes it back only when it
' differs from what is already stored. WorksheetContext wraps one worksheet and reads its
' workbook, name, list objects and pivot tables lazily, and replacing the worksheet clears every
' cached value.
Imports System.ComponentModel
Imports Galtario.Data
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Excel.XlPivotTableSourceType

Namespace SaveToDB
''' <summary>
''' State kept for one open workbook; each instance reads and writes its options through DbSaver
''' against the workbook it wraps.
''' </summary>
Friend Class DbWorkbook

    ''' <summary>The <see cref="Microsoft.Office.Interop.Excel.Workbook"></see> object for this DbWb.</summary>
    Private WithEvents _Workbook As Microsoft.Office.Interop.Excel.Workbook
    Friend ReadOnly Property Workbook As Microsoft.Office.Interop.Excel.Workbook
        Get
            Return _Workbook
        End Get
    End Property

    ''' <summary>
    ''' Options are loaded here, so DataCultureInfo and EncryptPasswords already reflect the
    ''' workbook's stored override before any caller reads them.
    ''' </summary>
    Public Sub New(wb As Microsoft.Office.Interop.Excel.Workbook)
        _Workbook = wb
        LoadWorkbookOptions()
    End Sub

    Private Shared _DefaultDataCultureInfo As System.Globalization.CultureInfo
    ''' <summary>
    ''' Read from the registry once. An empty registry value gives En-US, "No translation" gives
    ''' Nothing, and any other name gives that culture. A name that cannot be resolved leaves
    ''' Nothing.
    ''' </summary>
    Friend Shared Property DefaultDataCultureInfo As System.Globalization.CultureInfo
        Get
            ' Load the cultures the first time only:
            If Not DefaultDataCultureInfoLoaded Then
                ' The flag is set before the lookup, so a culture name that fails to resolve is
                ' not tried again on later reads; the value simply stays Nothing.
                DefaultDataCultureInfoLoaded = True
                Dim sDataLanguage As String = AppReg.DbRegistry.DataLanguage
                If String.IsNullOrEmpty(sDataLanguage) Then
                    Try
                        _DefaultDataCultureInfo = New System.Globalization.CultureInfo("En-US")
                    Catch ex As System.Globalization.CultureNotFoundException
                    End Try
                ElseIf Not String.Equals(sDataLanguage, "No translation", StringComparison.Ordinal) Then
                    Try
                        _DefaultDataCultureInfo = New System.Globalization.CultureInfo(sDataLanguage)
                    Catch ex As System.Globalization.CultureNotFoundException
                    End Try
                End If
            End If
            Return _DefaultDataCultureInfo
        End Get
        Set(value As System.Globalization.CultureInfo)
            _DefaultDataCultureInfo = value
            ' Nothing is stored as the "No translation" marker, which the getter turns back into
            ' Nothing. An empty registry value stays reserved for the En-US fallback.
            AppReg.DbRegistry.DataLanguage = If(_DefaultDataCultureInfo Is Nothing, "No translation", _DefaultDataCultureInfo.Name)
        End Set
    End Property
    Private Shared DefaultDataCultureInfoLoaded As Boolean = False

    Private _IsDefaultDataLanguage As Boolean = True
    ''' <summary>
    ''' Indicates whether to use the default data language or the language for this workbook.
    ''' </summary>
    Friend Property IsDefaultDataLanguage As Boolean
        Get
            Return _IsDefaultDataLanguage
        End Get
        Set(value As Boolean)
            ' When leaving default mode, the workbook's own culture is seeded with the current
            ' default, so DataCultureInfo returns the same culture right after the switch instead
            ' of an older value left in _DataCultureInfo.
            If _IsDefaultDataLanguage AndAlso Not value Then
                ' switching from default data language to DbWorkbook language,
                ' must set _DataCultureInfo to down level from default
                _DataCultureInfo = DefaultDataCultureInfo
            End If
            _IsDefaultDataLanguage = value
            SaveWorkbookOptions()
        End Set
    End Property

    Private _DataCultureInfo As System.Globalization.CultureInfo
    ''' <summary>
    ''' Gets or sets the current data language for this WorkbookDb,
    ''' or Nothing if neutral or translation is not defined.
    ''' </summary>
    Friend Property DataCultureInfo As System.Globalization.CultureInfo
        Get
            ' In default mode the value stored for this workbook is ignored.
            If _IsDefaultDataLanguage Then
                Return DefaultDataCultureInfo
            Else
                Return _DataCultureInfo
            End If
        End Get
        Set(value As System.Globalization.CultureInfo)
            _DataCultureInfo = value
            ' Assigning any value, Nothing included, turns on the override for this workbook;
            ' Nothing then means no translation here.
            _IsDefaultDataLanguage = False
            SaveWorkbookOptions()
        End Set
    End Property

    Friend ReadOnly Property DataLanguage As String
        Get
            Dim dci As System.Globalization.CultureInfo = DataCultureInfo
            ' For example, a de-DE culture yields "de", and no culture yields an empty string.
            Return If(dci Is Nothing, String.Empty, dci.TwoLetterISOLanguageName)
        End Get
    End Property

    Private Shared _EncryptPasswordsByDefault As Boolean?
    Private _EncryptThisWorkbookPasswords As Boolean?
    ''' <summary>
    ''' The nullable backing field serves as a not-yet-loaded marker, so the registry is read on the
    ''' first get only.
    ''' </summary>
    Friend Shared Property EncryptPasswordsByDefault As Boolean
        Get
            If Not _EncryptPasswordsByDefault.HasValue Then
                _EncryptPasswordsByDefault = AppReg.DbRegistry.EncryptPasswordsByDefault
            End If
            Return _EncryptPasswordsByDefault.Value
        End Get
        Set(value As Boolean)
            ' Only a real change is stored and passed on. Workbooks with their own override are
            ' skipped because their effective setting does not change. COM errors are swallowed so
            ' one workbook cannot stop the loop.
            If EncryptPasswordsByDefault <> value Then
                _EncryptPasswordsByDefault = value
                AppReg.DbRegistry.EncryptPasswordsByDefault = value
                For Each dwb As DbWorkbook In DbApplication.GetDbWorkbooks
                    If Not dwb._EncryptThisWorkbookPasswords.HasValue Then
                        Try
                            Global.SaveToDB.DbListObjects.ChangeQueryTablePasswordEncryption(dwb)
                        Catch ex As System.Runtime.InteropServices.COMException
                            ' ignore error
                        End Try
                    End If
                Next
            End If
        End Set
    End Property
    Friend ReadOnly Property EncryptPasswords As Boolean
        Get
            ' The effective setting is the override when one is set, otherwise the shared default.
            Return If(_EncryptThisWorkbookPasswords.HasValue _
                      , _EncryptThisWorkbookPasswords.Value _
                      , EncryptPasswordsByDefault)
        End Get
    End Property
    Friend Property EncryptThisWorkbookPasswords As Boolean?
        Get
            Return _EncryptThisWorkbookPasswords
        End Get
        Set(value As Boolean?)
            ' The Xor detects a change between Nothing and a value, which the lifted <> cannot.
            ' Comparing with Nothing yields Nothing, which If treats as False. For example,
            ' Nothing to True gives False Xor True, which is True.
            If (_EncryptThisWorkbookPasswords.HasValue Xor value.HasValue) OrElse
                _EncryptThisWorkbookPasswords <> value Then
                ' The effective value is captured before the change so passwords are re-encrypted
                ' only when it actually flips. For example, with a default of True, setting the
                ' override to True leaves it True and nothing is re-encrypted.
                Dim originally As Boolean = EncryptPasswords
                _EncryptThisWorkbookPasswords = value
                SaveWorkbookOptions()
                If originally <> EncryptPasswords Then Global.SaveToDB.DbListObjects.ChangeQueryTablePasswordEncryption(Me)
            End If
        End Set
    End Property

    Private Sub LoadWorkbookOptions()
        Dim sDataLanguage As String = Nothing
        ' Fills the stored language string and the encryption override from the workbook through
        ' ByRef arguments.
        DbSaver.LoadWorkbookOptions(Workbook, sDataLanguage, _EncryptThisWorkbookPasswords)
        ' Parse sDataLanguage into _DataCultureInfo and _IsDefaultDataLanguage
        _DataCultureInfo = Nothing
        _IsDefaultDataLanguage = False
        ' "No translation" means an override with no culture. Nothing or empty means default mode.
        ' Any other name means an override with that culture, or with no culture if the name is
        ' not recognised.
        If sDataLanguage <> "No translation" Then
            If Not String.IsNullOrEmpty(sDataLanguage) Then
                Try
                    _DataCultureInfo = New System.Globalization.CultureInfo(sDataLanguage)
                Catch ex As System.Globalization.CultureNotFoundException
                End Try
            Else
                _IsDefaultDataLanguage = True
            End If
        End If
    End Sub

    Friend Sub SaveWorkbookOptions()
        ' This is the reverse of LoadWorkbookOptions' mapping: default mode gives Nothing, an
        ' override without a culture gives "No translation", and otherwise the culture name is
        ' used.
        Dim sDataLanguage As String = If(IsDefaultDataLanguage _
                                         , Nothing _
                                         , If(DataCultureInfo Is Nothing _
                                              , "No translation" _
                                              , DataCultureInfo.Name))
        Dim sExistingDataLanguage As String = Nothing
        Dim bExistingEncryptThisWorkbookPasswords As Boolean?
        ' The stored options are read first so the workbook is written only when the language
        ' (compared ignoring case) or the encryption override differs.
        DbSaver.LoadWorkbookOptions(Workbook, sExistingDataLanguage, bExistingEncryptThisWorkbookPasswords)
        If Not String.Equals(sDataLanguage, sExistingDataLanguage, StringComparison.OrdinalIgnoreCase) OrElse
            (_EncryptThisWorkbookPasswords.HasValue Xor bExistingEncryptThisWorkbookPasswords.HasValue) OrElse
            _EncryptThisWorkbookPasswords <> bExistingEncryptThisWorkbookPasswords Then
            DbSaver.SaveWorkbookOptions(Workbook, sDataLanguage, EncryptThisWorkbookPasswords)
        End If
    End Sub

    ''' <summary>
    ''' True if the Task Panes are loaded
    ''' </summary>
    Friend Property TaskPanesLoaded As Boolean

    ''' <summary>
    ''' True if the Task Panes have changes not yet saved
    ''' </summary>
    Friend Property HasTaskPaneChanges As Boolean

    ''' <summary>
    ''' Task part names are matched ignoring case under the current culture.
    ''' </summary>
    Private _TaskParts As New Dictionary(Of String, TaskPartInfo)(StringComparer.CurrentCultureIgnoreCase)
    ''' <summary>
    ''' A Dictionary of Task Parts for this DbWb indexed by Name,
    ''' populated by <see cref="TaskPartsHelper"></see>
    ''' </summary>
    Friend ReadOnly Property TaskParts As IDictionary(Of String, TaskPartInfo)
        Get
            Return _TaskParts
        End Get
    End Property

#Region " Common Task Panes "
    Public Enum CommonTaskPane
        CellEditor
        ListEditor
    End Enum
    ''' <summary>
    ''' Declares two elements, indexes 0 and 1, one for each CommonTaskPane value, so an enum value
    ''' can index the array directly.
    ''' </summary>
    Friend CommonTaskPanes(1) As Microsoft.Office.Tools.CustomTaskPane

    ''' <summary>
    ''' Any exception while reading a pane drops the stored reference and reports it as hidden, so
    ''' later reads see Nothing instead of failing again.
    ''' </summary>
    Default Public Property TaskPaneVisible(index As CommonTaskPane) As Boolean
        Get
            Try
                Return CommonTaskPanes(index) IsNot Nothing AndAlso CommonTaskPanes(index).Visible
            Catch ex As Exception
                CommonTaskPanes(index) = Nothing
                Return False
            End Try
        End Get
        Set(value As Boolean)
            ' A pane that does not exist is ignored, and Visible is written only when it differs
            ' from the requested value.
            If CommonTaskPanes(index) IsNot Nothing AndAlso CommonTaskPanes(index).Visible <> value Then
                CommonTaskPanes(index).Visible = value
            End If
        End Set
    End Property
    Public Property CellEditorVisible() As Boolean
        Get
            Return TaskPaneVisible(CommonTaskPane.CellEditor)
        End Get
        Set(value As Boolean)
            TaskPaneVisible(CommonTaskPane.CellEditor) = value
        End Set
    End Property

    Public Property ListEditorVisible() As Boolean
        Get
            Return TaskPaneVisible(CommonTaskPane.ListEditor)
        End Get
        Set(value As Boolean)
            TaskPaneVisible(CommonTaskPane.ListEditor) = value
        End Set
    End Property

    Public ReadOnly Property TaskPanePosition(index As CommonTaskPane) As MsoCTPDockPosition
        Get
            ' A pane that was never created reports floating, so CellEditorFloated and
            ' ListEditorFloated return True when there is no pane.
            If CommonTaskPanes(index) Is Nothing Then Return MsoCTPDockPosition.msoCTPDockPositionFloating
            Return CommonTaskPanes(index).DockPosition
        End Get
    End Property
    Public ReadOnly Property CellEditorFloated() As Boolean
        Get
            Return CellEditorPosition = MsoCTPDockPosition.msoCTPDockPositionFloating
        End Get
    End Property

    Public ReadOnly Property CellEditorPosition() As MsoCTPDockPosition
        Get
            Return TaskPanePosition(CommonTaskPane.CellEditor)
        End Get
    End Property

    Public ReadOnly Property ListEditorFloated() As Boolean
        Get
            Return ListEditorPosition = MsoCTPDockPosition.msoCTPDockPositionFloating
        End Get
    End Property

    Public ReadOnly Property ListEditorPosition() As MsoCTPDockPosition
        Get
            Return TaskPanePosition(CommonTaskPane.ListEditor)
        End Get
    End Property
#End Region 'Common Task Panes

    ''' <summary>
    ''' Keyed by connection string, ignoring case; each SortedList orders that connection's objects
    ''' by key.
    ''' </summary>
    Private ReadOnly _DbQueryLists As New Dictionary(Of String, SortedList(Of String, DbObjectInfo))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The list of DbQueries for each ConnectionString</summary>
    Friend ReadOnly Property DbQueryLists As IDictionary(Of String, SortedList(Of String, DbObjectInfo))
        Get
            Return _DbQueryLists
        End Get
    End Property

    Friend Property DbListObjectsLoaded As Boolean = False
    Private ReadOnly _DbListObjects As New Dictionary(Of String, DbListObject)(StringComparer.CurrentCultureIgnoreCase)
    Friend ReadOnly Property DbListObjects As IDictionary(Of String, DbListObject)
        Get
            Return _DbListObjects
        End Get
    End Property
    Private ReadOnly _DefaultListObjects As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
    Friend ReadOnly Property DefaultListObjects As IDictionary(Of String, String)
        Get
            Return _DefaultListObjects
        End Get
    End Property
    Private ReadOnly _ListObjectCounts As New Dictionary(Of String, Int32)(StringComparer.CurrentCultureIgnoreCase)
    Friend ReadOnly Property ListObjectCounts As IDictionary(Of String, Int32)
        Get
            Return _ListObjectCounts
        End Get
    End Property

    Private ReadOnly _ParameterHasValueNames As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Property ParameterHasValueNames As IDictionary(Of String, Boolean)
        Get
            Return _ParameterHasValueNames
        End Get
    End Property

    ''' <summary>
    ''' For each parameter name, an ordered list of key/value pairs, matched ignoring case.
    ''' </summary>
    Private ReadOnly _ParameterValues As New Dictionary(Of String, IList(Of KeyValuePair(Of String, Object)))(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Property ParameterValues As IDictionary(Of String, IList(Of KeyValuePair(Of String, Object)))
        Get
            Return _ParameterValues
        End Get
    End Property
    Private ReadOnly _ParameterDefaultValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Property ParameterDefaultValues As IDictionary(Of String, Object)
        Get
            Return _ParameterDefaultValues
        End Get
    End Property

    ''' <summary>
    ''' The number of named cells that are not in range lists
    ''' Used as a marker
    ''' </summary>
    Friend NamedCellsCount As Integer
    ''' <summary>
    ''' The List of named ranges for each sheet and for global,
    ''' indexed by ListName,
    ''' containing a List of Named Ranges for that ListName (could be multiple).
    ''' </summary>
    ''' <remarks>
    ''' We also include parameters since they are mapped to list names.
    ''' Sheet name will be surrounded by single quotes unless entire workbook is returned in sheetname.
    ''' </remarks>
    Private ReadOnly _NamedRanges As New Dictionary(Of String, IDictionary(Of String, IList(Of String)))(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Property NamedRanges As IDictionary(Of String, IDictionary(Of String, IList(Of String)))
        Get
            Return _NamedRanges
        End Get
    End Property

    ''' <summary>
    ''' The List of names not in a field
    ''' </summary>
    Private ReadOnly _NamedCells As New Dictionary(Of String, ISet(Of String))(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Property NamedCells As IDictionary(Of String, ISet(Of String))
        Get
            Return _NamedCells
        End Get
    End Property

    ''' <summary>
    ''' For field validation, store all values for each field
    ''' </summary>
    Private ReadOnly _FormulaValidationValues As New Dictionary(Of String, BindingList(Of Object))
    Friend ReadOnly Property FormulaValidationValues As IDictionary(Of String, BindingList(Of Object))
        Get
            Return _FormulaValidationValues
        End Get
    End Property

End Class

''' <summary>
''' Per-worksheet helper that reads Excel objects on first use and keeps them until the worksheet is
''' replaced.
''' </summary>
Friend Class WorksheetContext
    Friend Sub New(ws As Microsoft.Office.Interop.Excel.Worksheet)
        _Worksheet = ws
    End Sub

    ''' <summary>
    ''' Only the range's worksheet is kept; the range itself is not stored.
    ''' </summary>
    Friend Sub New(r As Microsoft.Office.Interop.Excel.Range)
        _Worksheet = r.Worksheet
    End Sub

    Private _Application As Microsoft.Office.Interop.Excel.Application
    Friend ReadOnly Property Application As Microsoft.Office.Interop.Excel.Application
        Get
            If _Application Is Nothing Then
                _Application = _Worksheet.Application
            End If
            Return _Application
        End Get
    End Property

    Private _Workbook As Microsoft.Office.Interop.Excel.Workbook
    Friend ReadOnly Property Workbook As Microsoft.Office.Interop.Excel.Workbook
        Get
            If _Workbook Is Nothing Then
                ' A worksheet's Parent is its workbook, so the cast holds for any worksheet passed
                ' in.
                _Workbook = CType(_Worksheet.Parent, Microsoft.Office.Interop.Excel.Workbook)
            End If
            Return _Workbook
        End Get
    End Property

    ' _Worksheet is not read only - need ability to move the object
    Private _Worksheet As Microsoft.Office.Interop.Excel.Worksheet
    Friend Property Worksheet As Microsoft.Office.Interop.Excel.Worksheet
        Get
            Return _Worksheet
        End Get
        Set(value As Microsoft.Office.Interop.Excel.Worksheet)
            ' Every value derived from the old sheet is cleared. The counts go back to -1, the
            ' not-yet-read marker, so the next read queries the new sheet. The cached Application
            ' is kept.
            _Worksheet = value
            _Workbook = Nothing
            _WorksheetName = Nothing
            _ListObjects = Nothing
            _PivotTables = Nothing
            _ListObjectsCount = -1
            _PivotTablesCount = -1
            _DbWorkbook = Nothing
        End Set
    End Property

    Private _WorksheetName As String
    Friend ReadOnly Property WorksheetName As String
        Get
            ' An empty name is treated as not yet read, so Worksheet.Name is read again.
            If String.IsNullOrEmpty(_WorksheetName) Then
                _WorksheetName = Worksheet.Name
            End If
            Return _WorksheetName
        End Get
    End Property

    Private _DbWorkbook As DbWorkbook
    Friend ReadOnly Property DbWorkbook As DbWorkbook
        Get
            If _DbWorkbook Is Nothing Then
                _DbWorkbook = DbApplication.GetDbWorkbook(Workbook)
            End If
            Return _DbWorkbook
        End Get
    End Property

    Friend ReadOnly Property DbListObjectCount As Integer
        Get
            ' PivotTablesCount stays -1 when the sheet's pivot tables cannot be read, and Max
            ' turns that into 0. For example, 3 list objects and unreadable pivot tables give 3.
            Return ListObjectsCount + Math.Max(PivotTablesCount, 0)
        End Get
    End Property

    Private _ListObjects As Microsoft.Office.Interop.Excel.ListObjects
    Friend ReadOnly Property ListObjects As Microsoft.Office.Interop.Excel.ListObjects
        Get
            If _ListObjects Is Nothing Then
                _ListObjects = Worksheet.ListObjects
            End If
            Return _ListObjects
        End Get
    End Property

    Private _ListObjectsCount As Integer = -1
    Friend ReadOnly Property ListObjectsCount As Integer
        Get
            If _ListObjectsCount = -1 Then
                _ListObjectsCount = ListObjects.Count
            End If
            Return _ListObjectsCount
        End Get
    End Property

    Private _PivotTables As Microsoft.Office.Interop.Excel.PivotTables
    Friend ReadOnly Property PivotTables As Microsoft.Office.Interop.Excel.PivotTables
        Get
            If _PivotTables Is Nothing Then
                Try
                    ' On a COM error the field stays Nothing, and because the getter tests for
                    ' Nothing, each later read tries again.
                    _PivotTables = Worksheet.PivotTables
                Catch ex As System.Runtime.InteropServices.COMException
                    ' does not have PivotTables - ignore _PivotTables Is Nothing
                End Try
            End If
            Return _PivotTables
        End Get
    End Property

    Private _PivotTablesCount As Integer = -1
    Friend ReadOnly Property PivotTablesCount As Integer
        Get
            ' When PivotTables is Nothing the -1 marker is returned unchanged.
            If _PivotTablesCount = -1 AndAlso PivotTables IsNot Nothing Then
                _PivotTablesCount = PivotTables.Count
            End If
            Return _PivotTablesCount
        End Get
    End Property

    Friend Function GetPivotTable(r As Microsoft.Office.Interop.Excel.Range) As Microsoft.Office.Interop.Excel.PivotTable
        Dim pt As Microsoft.Office.Interop.Excel.PivotTable = Nothing
        Try
            ' Returns the first pivot table whose TableRange2 intersects r, or Nothing if none
            ' does. If a COM error occurs during the scan, the range is asked for its own pivot
            ' table instead.
            For Each pt1 As Microsoft.Office.Interop.Excel.PivotTable In PivotTables
                If Application.Intersect(r, pt1.TableRange2) IsNot Nothing Then
                    pt = pt1
                    Exit For
                End If
            Next
        Catch ex As System.Runtime.InteropServices.COMException
            ' does not have PivotTables - ignore _PivotTables Is Nothing
            pt = r.GetPivotTable()
        End Try
        Return pt
    End Function
    Friend Function HasEditablePivotTables() As Boolean
        If PivotTables Is Nothing Then Return False
        For Each pt As Microsoft.Office.Interop.Excel.PivotTable In PivotTables
            ' Only pivot tables whose cache comes from a range in the workbook (xlDatabase) count
            ' as editable; other source types are skipped.
            If pt.PivotCache.SourceType = xlDatabase Then Return True
        Next
        Return False
    End Function
End Class
End Namespace
