' Tracks one DvWorkbook object per open workbook, wraps the table or pivot table found on a
' worksheet, and keeps add-in options stored through DvRegistry. DvApplication holds a shared
' cache that maps workbook names to DvWorkbook objects and ignores case. It fills the cache on
' demand and drops closed workbooks whenever a lookup misses. DvListObject resolves a range to its
' ListObject, or else to the first PivotTable that overlaps it, and reaches its DvWorkbook through
' that cache. DvOptions loads every setting once, on the first getter call, and most setters write
' changes straight back.
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices

Namespace TableViews
Friend NotInheritable Class DvApplication

    ''' <summary>
    ''' Keys are workbook names compared without regard to case, so "Book1.xlsx" and "BOOK1.XLSX"
    ''' share one entry. A rename not passed through WorkbookRename makes the next lookup miss, drop
    ''' the old name and create a fresh entry.
    ''' </summary>
    Private Shared DvWorkbooks As New Generic.Dictionary(Of String, DvWorkbook)(StringComparer.CurrentCultureIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the cached wrapper on a hit. On a miss it first removes every cached name that is no
    ''' longer open in the same Excel instance, then adds and returns a new wrapper. Example: the
    ''' cache holds A.xlsx and B.xlsx, B was closed and C.xlsx opened; GetDvWorkbook(C) removes B,
    ''' adds C and leaves A untouched.
    ''' </summary>
    Friend Shared Function GetDvWorkbook(ByVal wb As Excel.Workbook) As DvWorkbook
        Dim DvWb As DvWorkbook = Nothing
        If DvWorkbooks.TryGetValue(wb.Name, DvWb) Then Return DvWb

        'workbook not found; might need to delete one
        Dim xlApp = wb.Application
        Dim lookup As New Generic.HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each w As Excel.Workbook In xlApp.Workbooks
            lookup.Add(w.Name)
        Next
        'remove all workbooks that no longer exist
        For Each nm In DvWorkbooks.Keys.ToArray()
            If Not lookup.Contains(nm) Then WorkbookRemove(nm)
        Next
        WorkbookAdd(wb) 'add new workbook
        ' WorkbookAdd has just inserted this name, so this lookup finds it.
        Return DvWorkbooks(wb.Name) 'return new workbook
    End Function

    ''' <summary>
    ''' Does nothing when the name is already cached, so calling it twice for the same workbook
    ''' keeps the first wrapper.
    ''' </summary>
    Friend Shared Sub WorkbookAdd(ByVal wb As Excel.Workbook)
        Dim DvWb As DvWorkbook = Nothing
        If Not DvWorkbooks.TryGetValue(wb.Name, DvWb) Then
            DvWorkbooks.Add(wb.Name, New DvWorkbook(wb))
        End If
    End Sub

    ''' <summary>
    ''' Removing a name that is not cached does nothing, because Dictionary.Remove just returns
    ''' False.
    ''' </summary>
    Friend Shared Sub WorkbookRemove(ByVal name As String)
        DvWorkbooks.Remove(name)
    End Sub

    ''' <summary>
    ''' Moves the existing wrapper to the new key so its state survives the rename. Item throws if
    ''' oldName is not cached. Add throws if the new name already matches a key under the
    ''' case-insensitive comparer. In both cases the old entry stays in place, because Remove runs
    ''' last.
    ''' </summary>
    Friend Shared Sub WorkbookRename(ByVal wb As Excel.Workbook, ByVal oldName As String)
        Dim DvWb As DvWorkbook = DvWorkbooks.Item(oldName)
        DvWorkbooks.Add(wb.Name, DvWb)
        DvWorkbooks.Remove(oldName)
    End Sub

End Class

''' <summary>
''' Holds at most one of a ListObject or a PivotTable, together with its worksheet. IsNothing
''' reports that neither was found.
''' </summary>
Friend Class DvListObject

    Private _ListObject As Excel.ListObject
    Private _PivotTable As Excel.PivotTable
    Private _Worksheet As Excel.Worksheet
    ''' <summary>
    ''' Filled lazily by the Workbook property from the worksheet's parent.
    ''' </summary>
    Private _Workbook As Excel.Workbook

    Public ReadOnly Property IsNothing() As Boolean
        Get
            Return (_ListObject Is Nothing AndAlso _PivotTable Is Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Prefers the table that contains the range. Only when there is none does it scan the sheet's
    ''' pivot tables and keep the first whose TableRange2, which includes the page-field area,
    ''' overlaps the range. Application is fetched only once there is a pivot table to test. If
    ''' nothing matches, both fields stay Nothing.
    ''' </summary>
    Public Sub New(ByVal r As Excel.Range)
        Me._Worksheet = CType(r.Parent, Excel.Worksheet)

        Me._ListObject = r.ListObject
        If Me._ListObject Is Nothing Then
            Dim oPivotTables As Excel.PivotTables = CType(Me.Worksheet.PivotTables, Excel.PivotTables)

            Dim oApp As Excel.Application = Nothing
            For Each pivotTable As Excel.PivotTable In oPivotTables
                If oApp Is Nothing Then oApp = r.Application
                If oApp.Intersect(r, pivotTable.TableRange2) IsNot Nothing Then
                    Me._PivotTable = pivotTable
                    Exit For
                End If
            Next
        End If
    End Sub

    Public Sub New(ByVal lo As Excel.ListObject)
        Me._ListObject = lo
        Me._Worksheet = CType(lo.Parent, Excel.Worksheet)
    End Sub

    Public Sub New(ByVal pt As Excel.PivotTable)
        Me._PivotTable = pt
        Me._Worksheet = CType(pt.Parent, Excel.Worksheet)
    End Sub

    Friend ReadOnly Property ListObject() As Excel.ListObject
        Get
            Return Me._ListObject
        End Get
    End Property

    Friend ReadOnly Property PivotTable() As Excel.PivotTable
        Get
            Return Me._PivotTable
        End Get
    End Property

    Friend ReadOnly Property Name() As String
        Get
            ' A failing COM call below does not throw to the caller. Execution resumes past it and
            ' the getter ends without a value, which is Nothing.
            On Error Resume Next

            If Me._ListObject IsNot Nothing Then
                Return Me._ListObject.Name
            ElseIf Me._PivotTable IsNot Nothing Then
                Return Me._PivotTable.Name
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' For a pivot table this returns TableRange1, which leaves out the page fields that the range
    ''' constructor's TableRange2 test includes.
    ''' </summary>
    Friend ReadOnly Property Range() As Excel.Range
        Get
            Try
                If Me._ListObject IsNot Nothing Then
                    Return Me._ListObject.Range
                ElseIf Me._PivotTable IsNot Nothing Then
                    Return Me._PivotTable.TableRange1
                Else
                    Return Nothing
                End If
            Catch ex As COMException
                'this will occur if the pivot refered to is no longer available
                Return Nothing
            End Try
        End Get
    End Property

    Friend ReadOnly Property Worksheet() As Excel.Worksheet
        Get
            Return Me._Worksheet
        End Get
    End Property

    Friend ReadOnly Property WorksheetName() As String
        Get
            Return Me._Worksheet.Name
        End Get
    End Property

    ''' <summary>
    ''' Cached after the first read, so the workbook is taken from the worksheet only once per
    ''' wrapper.
    ''' </summary>
    Friend ReadOnly Property Workbook() As Excel.Workbook
        Get
            If Me._Workbook Is Nothing Then
                Me._Workbook = CType(Me._Worksheet.Parent, Excel.Workbook)
            End If
            Return Me._Workbook
        End Get
    End Property

    ''' <summary>
    ''' Not cached: each read goes through GetDvWorkbook, which may drop closed workbooks and create
    ''' an entry on a miss.
    ''' </summary>
    Friend ReadOnly Property DvWorkbook() As DvWorkbook
        Get
            Return DvApplication.GetDvWorkbook(Me.Workbook)
        End Get
    End Property

End Class

''' <summary>
''' Shared settings store. The fields hold the in-memory values, the Options members name the
''' registry values, and the first getter call triggers a single LoadOptions.
''' </summary>
Friend NotInheritable Class DvOptions

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Only LoadOptions sets this flag, not the setters, so the first getter call still loads every
    ''' option from the registry.
    ''' </summary>
    Private Shared OptionsLoaded As Boolean = False
    Private Shared _ShowGroupAtDataTab As Boolean
    Private Shared _ShowGroupAtViewTab As Boolean
    Private Shared _ShowGroupAtDesignTab As Boolean
    Private Shared _ShowContextMenu As Boolean
    Private Shared _ShowUrlMenu As Boolean
    Private Shared _ShowDoubleClickCalendar As Boolean
    Private Shared _ShowDoubleClickPivot As Boolean
    Private Shared _ShowCellEditor As Boolean
    Private Shared _ShowListEditor As Boolean
    Private Shared _AutoFilterRow As Boolean
    Private Shared _AutoActivateTableRelatedWindows As Boolean
    Private Shared _AutoArrangeWindows As Boolean
    Private Shared _AutoHideTaskbarMdiWindows As Boolean
    Private Shared _AutoOpenLastFile As Boolean
    '2003=11.0
    '2007=12.0
    '2010=14.0x32
    '2010=14.0x64
    '2013=15.0
    Private Shared _ExcelVersion As String = "12.0"

    ''' <summary>
    ''' Member names become registry value names through ToString, so renaming a member changes
    ''' where its setting is stored. The members ending in 2013 give version 15.0 and later their
    ''' own value names for the three window options.
    ''' </summary>
    Private Enum Options
        ShowGroupAtDataTab
        ShowGroupAtViewTab
        ShowGroupAtDesignTab
        ShowContextMenu
        ShowUrlMenu
        AutoActivateTableRelatedWindows
        AutoArrangeWindows
        AutoHideTaskbarMdiWindows
        AutoActivateTableRelatedWindows2013
        AutoArrangeWindows2013
        AutoHideTaskbarMdiWindows2013
        ShowDoubleClickCalendar
        ShowDoubleClickPivot
        ShowAutoFilterChangeRow
        AutoOpenLastFile
        ShowCellEditor
        ShowListEditor
    End Enum

    ''' <summary>
    ''' A plain string with no checks. The &gt;= "15.0" tests compare it as text, so "16.0" selects
    ''' the members ending in 2013 and the default "12.0" does not. It must be set before the first
    ''' option getter runs, because LoadOptions reads it only once.
    ''' </summary>
    Friend Shared Property ExcelVersion() As String
        Get
            Return _ExcelVersion
        End Get
        Set(ByVal value As String)
            _ExcelVersion = value
        End Set
    End Property

    ''' <summary>
    ''' The properties below share this pattern: the getter loads all options on first use, and the
    ''' setter updates the field and writes the value to the registry at once.
    ''' </summary>
    Friend Shared Property ShowGroupAtDataTab() As Boolean
        Get
            If Not OptionsLoaded Then
                LoadOptions()
            End If
            Return _ShowGroupAtDataTab
        End Get
        Set(ByVal value As Boolean)
            _ShowGroupAtDataTab = value
            SetValue(Options.ShowGroupAtDataTab, value)
        End Set
    End Property
    Friend Shared Property ShowGroupAtViewTab() As Boolean
        Get
            If Not OptionsLoaded Then
                LoadOptions()
            End If
            Return _ShowGroupAtViewTab
        End Get
        Set(ByVal value As Boolean)
            _ShowGroupAtViewTab = value

            SetValue(Options.ShowGroupAtViewTab, value)
        End Set
    End Property
    Friend Shared Property ShowGroupAtDesignTab() As Boolean
        Get
            If Not OptionsLoaded Then
                LoadOptions()
            End If
            Return _ShowGroupAtDesignTab
        End Get
        Set(ByVal value As Boolean)
            _ShowGroupAtDesignTab = value

            SetValue(Options.ShowGroupAtDesignTab, value)
        End Set
    End Property
    Friend Shared Property ShowContextMenu() As Boolean
        Get
            If Not OptionsLoaded Then
                LoadOptions()
            End If
            Return _ShowContextMenu
        End Get
        Set(ByVal value As Boolean)
            _ShowContextMenu = value

            SetValue(Options.ShowContextMenu, value)
        End Set
    End Property
    Friend Shared Property ShowUrlMenu() As Boolean
        Get
            If Not OptionsLoaded Then
                LoadOptions()
            End If
            Return _ShowUrlMenu
        End Get
        Set(ByVal value As Boolean)
            _ShowUrlMenu = value

            SetValue(Options.ShowUrlMenu, value)
        End Set
    End Property

    Friend Shared Property ShowDoubleClickCalendar() As Boolean
        Get
            If Not OptionsLoaded Then
                LoadOptions()
            End If
            Return _ShowDoubleClickCalendar
        End Get
        Set(ByVal value As Boolean)
            _ShowDoubleClickCalendar = value

            SetValue(Options.ShowDoubleClickCalendar, value)
        End Set
    End Property
    Friend Shared Property ShowDoubleClickPivot() As Boolean
        Get
            If Not OptionsLoaded Then
                LoadOptions()
            End If
            Return _ShowDoubleClickPivot
        End Get
        Set(ByVal value As Boolean)
            _ShowDoubleClickPivot = value

            SetValue(Options.ShowDoubleClickPivot, value)
        End Set
    End Property
    ''' <summary>
    ''' This setter, unlike the others, changes only memory. The value reaches the registry only
    ''' when SaveOptions runs.
    ''' </summary>
    Friend Shared Property ShowCellEditor() As Boolean
        Get
            If Not OptionsLoaded Then
                LoadOptions()
            End If
            Return _ShowCellEditor
        End Get
        Set(ByVal value As Boolean)
            _ShowCellEditor = value
        End Set
    End Property
    ''' <summary>
    ''' Like ShowCellEditor, this value is persisted only by SaveOptions.
    ''' </summary>
    Friend Shared Property ShowListEditor() As Boolean
        Get
            If Not OptionsLoaded Then
                LoadOptions()
            End If
            Return _ShowListEditor
        End Get
        Set(ByVal value As Boolean)
            _ShowListEditor = value
        End Set
    End Property
    ''' <summary>
    ''' Stored under the ShowAutoFilterChangeRow value name, which does not match the property name.
    ''' </summary>
    Friend Shared Property AutoFilterRow() As Boolean
        Get
            If Not OptionsLoaded Then
                LoadOptions()
            End If
            Return _AutoFilterRow
        End Get
        Set(ByVal value As Boolean)
            _AutoFilterRow = value

            SetValue(Options.ShowAutoFilterChangeRow, value)
        End Set
    End Property
    Friend Shared Property AutoOpenLastFile() As Boolean
        Get
            If Not OptionsLoaded Then
                LoadOptions()
            End If
            Return _AutoOpenLastFile
        End Get
        Set(ByVal value As Boolean)
            _AutoOpenLastFile = value

            SetValue(Options.AutoOpenLastFile, value)
        End Set
    End Property


    Friend Shared Property AutoActivateTableRelatedWindows() As Boolean
        Get
            If Not OptionsLoaded Then
                LoadOptions()
            End If
            Return _AutoActivateTableRelatedWindows
        End Get
        Set(ByVal value As Boolean)
            _AutoActivateTableRelatedWindows = value

            ' On version 15.0 or later the value goes under the member ending in 2013, and
            ' LoadOptions does not read that name back.
            If ExcelVersion >= "15.0" Then
                SetValue(Options.AutoActivateTableRelatedWindows2013, value)
            Else
                SetValue(Options.AutoActivateTableRelatedWindows, value)
            End If
        End Set
    End Property
    Friend Shared Property AutoArrangeWindows() As Boolean
        Get
            If Not OptionsLoaded Then
                LoadOptions()
            End If
            Return _AutoArrangeWindows
        End Get
        Set(ByVal value As Boolean)
            _AutoArrangeWindows = value

            If ExcelVersion >= "15.0" Then
                SetValue(Options.AutoArrangeWindows2013, value)
            Else
                SetValue(Options.AutoArrangeWindows, value)
            End If
        End Set
    End Property
    Friend Shared Property AutoHideTaskbarMdiWindows() As Boolean
        Get
            If Not OptionsLoaded Then
                LoadOptions()
            End If
            Return _AutoHideTaskbarMdiWindows
        End Get
        Set(ByVal value As Boolean)
            _AutoHideTaskbarMdiWindows = value

            If ExcelVersion >= "15.0" Then
                SetValue(Options.AutoHideTaskbarMdiWindows2013, value)
            Else
                SetValue(Options.AutoHideTaskbarMdiWindows, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passes the member's name and the default to DvRegistry.GetValue. The CType calls in
    ''' LoadOptions need the result to convert to Boolean and throw if it cannot.
    ''' </summary>
    Private Shared Function GetValue(ByVal name As Options, ByVal defaultValue As Object) As Object
        Return DvRegistry.GetValue(name.ToString, defaultValue)
    End Function

    Private Shared Sub SetValue(ByVal name As Options, ByVal value As Object)
        DvRegistry.SetValue(name.ToString, value)
    End Sub

    ''' <summary>
    ''' OptionsLoaded is set before any read, so if a read throws, later getters do not retry and
    ''' the fields not yet read stay False.
    ''' </summary>
    Private Shared Sub LoadOptions()
        OptionsLoaded = True
        DvRegistry.SetRegistryRoot()

        ' The three tab groups start hidden by default, and the context and URL menus start shown.
        _ShowGroupAtDataTab = CType(GetValue(Options.ShowGroupAtDataTab, False), Boolean)
        _ShowGroupAtViewTab = CType(GetValue(Options.ShowGroupAtViewTab, False), Boolean)
        _ShowGroupAtDesignTab = CType(GetValue(Options.ShowGroupAtDesignTab, False), Boolean)

        _ShowContextMenu = CType(GetValue(Options.ShowContextMenu, True), Boolean)
        _ShowUrlMenu = CType(GetValue(Options.ShowUrlMenu, True), Boolean)


        ' On version 15.0 or later the three window options are not read and always start False;
        ' earlier versions read their own value names.
        If ExcelVersion >= "15.0" Then
            _AutoActivateTableRelatedWindows = False
            _AutoArrangeWindows = False
            _AutoHideTaskbarMdiWindows = False
        Else
            _AutoActivateTableRelatedWindows = CType(GetValue(Options.AutoActivateTableRelatedWindows, False), Boolean)
            _AutoArrangeWindows = CType(GetValue(Options.AutoArrangeWindows, False), Boolean)
            _AutoHideTaskbarMdiWindows = CType(GetValue(Options.AutoHideTaskbarMdiWindows, False), Boolean)
        End If

        ' The double-click calendar, the double-click pivot and the filter row default to on, and
        ' reopening the last file defaults to off.
        _ShowDoubleClickCalendar = CType(GetValue(Options.ShowDoubleClickCalendar, True), Boolean)
        _ShowDoubleClickPivot = CType(GetValue(Options.ShowDoubleClickPivot, True), Boolean)
        _AutoFilterRow = CType(GetValue(Options.ShowAutoFilterChangeRow, True), Boolean)
        _AutoOpenLastFile = CType(GetValue(Options.AutoOpenLastFile, False), Boolean)

        _ShowCellEditor = CType(GetValue(Options.ShowCellEditor, True), Boolean)
        _ShowListEditor = CType(GetValue(Options.ShowListEditor, True), Boolean)
    End Sub

    ''' <summary>
    ''' Writes only the two editor options, whose setters skip the registry. All other options were
    ''' already written by their setters.
    ''' </summary>
    Friend Shared Sub SaveOptions()
        SetValue(Options.ShowCellEditor, _ShowCellEditor)
        SetValue(Options.ShowListEditor, _ShowListEditor)
    End Sub

End Class

End Namespace
