' Exposes the add-in's user settings as one COM-visible object so outside callers, such as macros,
' can read and change them through ISaveToDBOptions. Each getter reads from one of three shared
' stores: TableViews.DvOptions, DbRegistry or DbWorkbook. Setters either write that store directly
' or hand the value to a ribbon event handler. Several setters then call LoadOptions or ribbon
' refresh methods after storing the value. Workbook-scoped properties take an optional workbook,
' fall back to the active one, and do nothing when no workbook is open.
Imports SaveToDB.AppReg
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SaveToDB
''' <summary>
''' The fixed Guid gives the class a stable COM identity. ClassInterfaceType.None means no class
''' interface is generated, so COM clients reach members through ISaveToDBOptions;
''' WorkbookDataLanguage is not declared there.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.Guid("CF0170F1-310E-421F-87DF-C177753EEDDA")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AddInOptions
    Implements ISaveToDBOptions

    ''' <summary>
    ''' Reads come straight from DvOptions, but the setter never writes DvOptions itself. It calls
    ''' the ribbon's ChangeOption handler with the checkbox control id, so a change made here takes
    ''' the same path as clicking that checkbox.
    ''' </summary>
    Public Property ShowGroupAtDataTab() As Boolean Implements ISaveToDBOptions.ShowGroupAtDataTab
        Get
            Return TableViews.DvOptions.ShowGroupAtDataTab
        End Get
        Set(ByVal value As Boolean)
            TableViews.DvExcelEvents.DvRibbonEvents.ChangeOption("CheckBoxShowTableViewsAtDataTab", value)
        End Set
    End Property

    ''' <summary>
    ''' Same routing as ShowGroupAtDataTab, keyed by the view-tab checkbox id.
    ''' </summary>
    Public Property ShowGroupAtViewTab() As Boolean Implements ISaveToDBOptions.ShowGroupAtViewTab
        Get
            Return TableViews.DvOptions.ShowGroupAtViewTab
        End Get
        Set(ByVal value As Boolean)
            TableViews.DvExcelEvents.DvRibbonEvents.ChangeOption("CheckBoxShowTableViewsAtViewTab", value)
        End Set
    End Property

    ''' <summary>
    ''' Same routing as ShowGroupAtDataTab, keyed by the design-tab checkbox id.
    ''' </summary>
    Public Property ShowGroupAtDesignTab() As Boolean Implements ISaveToDBOptions.ShowGroupAtDesignTab
        Get
            Return TableViews.DvOptions.ShowGroupAtDesignTab
        End Get
        Set(ByVal value As Boolean)
            TableViews.DvExcelEvents.DvRibbonEvents.ChangeOption("CheckBoxShowTableViewsAtDesignTab", value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike the tab-group options, this and the following flags are written straight to DvOptions
    ''' with no ribbon handler involved.
    ''' </summary>
    Public Property ShowContextMenu() As Boolean Implements ISaveToDBOptions.ShowContextMenu
        Get
            Return TableViews.DvOptions.ShowContextMenu
        End Get
        Set(ByVal value As Boolean)
            TableViews.DvOptions.ShowContextMenu = value
        End Set
    End Property

    Public Property ShowUrlMenu() As Boolean Implements ISaveToDBOptions.ShowUrlMenu
        Get
            Return TableViews.DvOptions.ShowUrlMenu
        End Get
        Set(ByVal value As Boolean)
            TableViews.DvOptions.ShowUrlMenu = value
        End Set
    End Property

    Public Property ShowDoubleClickCalendar() As Boolean Implements ISaveToDBOptions.ShowDoubleClickCalendar
        Get
            Return TableViews.DvOptions.ShowDoubleClickCalendar
        End Get
        Set(ByVal value As Boolean)
            TableViews.DvOptions.ShowDoubleClickCalendar = value
        End Set
    End Property

    Public Property ShowDoubleClickPivot() As Boolean Implements ISaveToDBOptions.ShowDoubleClickPivot
        Get
            Return TableViews.DvOptions.ShowDoubleClickPivot
        End Get
        Set(ByVal value As Boolean)
            TableViews.DvOptions.ShowDoubleClickPivot = value
        End Set
    End Property

    ''' <summary>
    ''' The getter reads DvOptions, but the setter goes to DbRibbonEvents.CellEditorVisibleChanged
    ''' instead. Any work that handler does on a visibility change also runs when the value is set
    ''' from here.
    ''' </summary>
    Public Property ShowCellEditor() As Boolean Implements ISaveToDBOptions.ShowCellEditor
        Get
            Return TableViews.DvOptions.ShowCellEditor
        End Get
        Set(ByVal value As Boolean)
            DbExcelEvents.DbRibbonEvents.CellEditorVisibleChanged(value)
        End Set
    End Property

    ''' <summary>
    ''' Mirrors ShowCellEditor: it reads DvOptions and writes through the list editor's visibility
    ''' handler.
    ''' </summary>
    Public Property ShowListEditor() As Boolean Implements ISaveToDBOptions.ShowListEditor
        Get
            Return TableViews.DvOptions.ShowListEditor
        End Get
        Set(ByVal value As Boolean)
            DbExcelEvents.DbRibbonEvents.ListEditorVisibleChanged(value)
        End Set
    End Property

    Public Property AutoFilterRow() As Boolean Implements ISaveToDBOptions.AutoFilterRow
        Get
            Return TableViews.DvOptions.AutoFilterRow
        End Get
        Set(ByVal value As Boolean)
            TableViews.DvOptions.AutoFilterRow = value
        End Set
    End Property

    Public Property AutoOpenLastFile() As Boolean Implements ISaveToDBOptions.AutoOpenLastFile
        Get
            Return TableViews.DvOptions.AutoOpenLastFile
        End Get
        Set(ByVal value As Boolean)
            TableViews.DvOptions.AutoOpenLastFile = value
        End Set
    End Property

    Public Property AutoActivateTableRelatedWindows() As Boolean Implements ISaveToDBOptions.AutoActivateTableRelatedWindows
        Get
            Return TableViews.DvOptions.AutoActivateTableRelatedWindows
        End Get
        Set(ByVal value As Boolean)
            TableViews.DvOptions.AutoActivateTableRelatedWindows = value
        End Set
    End Property

    Public Property AutoArrangeWindows() As Boolean Implements ISaveToDBOptions.AutoArrangeWindows
        Get
            Return TableViews.DvOptions.AutoArrangeWindows
        End Get
        Set(ByVal value As Boolean)
            TableViews.DvOptions.AutoArrangeWindows = value
        End Set
    End Property

    ''' <summary>
    ''' Routed through ChangeOption with its checkbox id, like the tab-group options, not written to
    ''' DvOptions directly.
    ''' </summary>
    Public Property AutoHideTaskbarMdiWindows() As Boolean Implements ISaveToDBOptions.AutoHideTaskbarMdiWindows
        Get
            Return TableViews.DvOptions.AutoHideTaskbarMdiWindows
        End Get
        Set(ByVal value As Boolean)
            TableViews.DvExcelEvents.DvRibbonEvents.ChangeOption("CheckBoxAutoHideTaskbarMdiWindows", value)
        End Set
    End Property

    ''' <summary>
    ''' Plain pass-through to DbRegistry, with no culture validation here.
    ''' </summary>
    Public Property DisplayLanguage() As String Implements ISaveToDBOptions.DisplayLanguage
        Get
            Return DbRegistry.DisplayLanguage
        End Get
        Set(ByVal value As String)
            DbRegistry.DisplayLanguage = value
        End Set
    End Property

    ''' <summary>
    ''' The two accessors use different stores. The getter reads DbRegistry.DataLanguage, while the
    ''' setter writes the shared DbWorkbook.DefaultDataCultureInfo.
    ''' </summary>
    Public Property DefaultDataLanguage() As String Implements ISaveToDBOptions.DefaultDataLanguage
        Get
            Return DbRegistry.DataLanguage
        End Get
        Set(ByVal value As String)
            ' Null, empty and the literal "No translation" in any letter case all clear the
            ' default culture to Nothing.
            If String.IsNullOrEmpty(value) OrElse String.Equals(value, "No translation", StringComparison.OrdinalIgnoreCase) Then
                DbWorkbook.DefaultDataCultureInfo = Nothing
            Else
                ' A name CultureInfo rejects raises CultureNotFoundException, which is swallowed,
                ' so the previous default stays in place. A valid name such as "en-US" replaces
                ' it.
                Try
                    DbWorkbook.DefaultDataCultureInfo = New System.Globalization.CultureInfo(value)
                Catch ex As System.Globalization.CultureNotFoundException
                    ' nothing
                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when the workbook follows the default data language or no workbook is
    ''' available. It returns "No translation" when the workbook has its own setting with no
    ''' culture. Otherwise it returns the culture name, e.g. "de-DE".
    ''' </summary>
    Public Property WorkbookDataLanguage(Optional ByVal Workbook As Excel.Workbook = Nothing) As String
        Get
            ' A missing argument falls back to the active workbook. That can still be Nothing when
            ' no workbook is open, which the next check handles.
            If Workbook Is Nothing Then Workbook = SaveToDB.ExcelApp.DbApp.Application.ActiveWorkbook
            If Workbook IsNot Nothing Then
                ' GetDbWorkbook supplies the add-in's per-workbook object that holds the language
                ' state read below.
                Dim xlwb As DbWorkbook = DbApplication.GetDbWorkbook(Workbook)
                If xlwb.IsDefaultDataLanguage Then
                    Return Nothing
                Else
                    ' Reached only when the workbook has its own setting, so a Nothing culture
                    ' here means an explicit "No translation" choice rather than an inherited
                    ' default.
                    If xlwb.DataCultureInfo Is Nothing Then
                        Return "No translation"
                    Else
                        Return xlwb.DataCultureInfo.Name
                    End If
                End If
            End If
            Return Nothing
        End Get
        Set(ByVal value As String)
            If Workbook Is Nothing Then Workbook = SaveToDB.ExcelApp.DbApp.Application.ActiveWorkbook
            If Workbook IsNot Nothing Then
                Dim xlwb As DbWorkbook = DbApplication.GetDbWorkbook(Workbook)
                ' An empty value puts the workbook back on the default language. "No translation"
                ' stores an explicit empty culture, and the getter reports that as "No
                ' translation". Any other value is parsed as a culture name, and an unknown name
                ' is ignored, leaving the workbook unchanged.
                If String.IsNullOrEmpty(value) Then
                    xlwb.IsDefaultDataLanguage = True
                ElseIf String.Equals(value, "No translation", StringComparison.OrdinalIgnoreCase) Then
                    xlwb.DataCultureInfo = Nothing
                Else
                    Try
                        xlwb.DataCultureInfo = New System.Globalization.CultureInfo(value)
                    Catch ex As System.Globalization.CultureNotFoundException
                        'nothing
                    End Try
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value is stored first and LoadOptions runs afterwards, so anything LoadOptions reads
    ''' already includes the new limit.
    ''' </summary>
    Public Property ParameterHistoryLimit() As Integer Implements ISaveToDBOptions.ParameterHistoryLimit
        Get
            Return DbRegistry.ParameterHistoryLimit
        End Get
        Set(ByVal value As Integer)
            DbRegistry.ParameterHistoryLimit = value
            ExcelApp.DbApp.LoadOptions()
        End Set
    End Property

    ''' <summary>
    ''' Same store-then-LoadOptions order as ParameterHistoryLimit.
    ''' </summary>
    Public Property ConnectionTimeout() As Integer Implements ISaveToDBOptions.ConnectionTimeout
        Get
            Return DbRegistry.ConnectionTimeout
        End Get
        Set(ByVal value As Integer)
            DbRegistry.ConnectionTimeout = value
            ExcelApp.DbApp.LoadOptions()
        End Set
    End Property

    ''' <summary>
    ''' Same store-then-LoadOptions order as ParameterHistoryLimit.
    ''' </summary>
    Public Property CommandTimeout() As Integer Implements ISaveToDBOptions.CommandTimeout
        Get
            Return DbRegistry.CommandTimeout
        End Get
        Set(ByVal value As Integer)
            DbRegistry.CommandTimeout = value
            ExcelApp.DbApp.LoadOptions()
        End Set
    End Property

    ''' <summary>
    ''' Stored only. Unlike the timeout options, no LoadOptions call follows the write.
    ''' </summary>
    Public Property TaskPaneDockPosition() As Integer Implements ISaveToDBOptions.TaskPaneDockPosition
        Get
            Return DbRegistry.TaskPaneDockPosition
        End Get
        Set(ByVal value As Integer)
            DbRegistry.TaskPaneDockPosition = value
        End Set
    End Property

    ''' <summary>
    ''' The cell editor's position, size and font settings pass straight to DbRegistry with no range
    ''' check here, so any value is stored as given.
    ''' </summary>
    Public Property CellEditorTop() As Integer Implements ISaveToDBOptions.CellEditorTop
        Get
            Return DbRegistry.CellEditorTop
        End Get
        Set(ByVal value As Integer)
            DbRegistry.CellEditorTop = value
        End Set
    End Property

    Public Property CellEditorLeft() As Integer Implements ISaveToDBOptions.CellEditorLeft
        Get
            Return DbRegistry.CellEditorLeft
        End Get
        Set(ByVal value As Integer)
            DbRegistry.CellEditorLeft = value
        End Set
    End Property

    Public Property CellEditorHeight() As Integer Implements ISaveToDBOptions.CellEditorHeight
        Get
            Return DbRegistry.CellEditorHeight
        End Get
        Set(ByVal value As Integer)
            DbRegistry.CellEditorHeight = value
        End Set
    End Property

    Public Property CellEditorWidth() As Integer Implements ISaveToDBOptions.CellEditorWidth
        Get
            Return DbRegistry.CellEditorWidth
        End Get
        Set(ByVal value As Integer)
            DbRegistry.CellEditorWidth = value
        End Set
    End Property

    Public Property CellEditorFontSize() As Single Implements ISaveToDBOptions.CellEditorFontSize
        Get
            Return DbRegistry.CellEditorFontSize
        End Get
        Set(ByVal value As Single)
            DbRegistry.CellEditorFontSize = value
        End Set
    End Property

    Public Property CellEditorFontName() As String Implements ISaveToDBOptions.CellEditorFontName
        Get
            Return DbRegistry.CellEditorFontName
        End Get
        Set(ByVal value As String)
            DbRegistry.CellEditorFontName = value
        End Set
    End Property

    ''' <summary>
    ''' The list editor's geometry and font use the same unchecked pass-through to DbRegistry as the
    ''' cell editor settings.
    ''' </summary>
    Public Property ListEditorTop() As Integer Implements ISaveToDBOptions.ListEditorTop
        Get
            Return DbRegistry.ListEditorTop
        End Get
        Set(ByVal value As Integer)
            DbRegistry.ListEditorTop = value
        End Set
    End Property

    Public Property ListEditorLeft() As Integer Implements ISaveToDBOptions.ListEditorLeft
        Get
            Return DbRegistry.ListEditorLeft
        End Get
        Set(ByVal value As Integer)
            DbRegistry.ListEditorLeft = value
        End Set
    End Property

    Public Property ListEditorHeight() As Integer Implements ISaveToDBOptions.ListEditorHeight
        Get
            Return DbRegistry.ListEditorHeight
        End Get
        Set(ByVal value As Integer)
            DbRegistry.ListEditorHeight = value
        End Set
    End Property

    Public Property ListEditorWidth() As Integer Implements ISaveToDBOptions.ListEditorWidth
        Get
            Return DbRegistry.ListEditorWidth
        End Get
        Set(ByVal value As Integer)
            DbRegistry.ListEditorWidth = value
        End Set
    End Property

    Public Property ListEditorFontSize() As Single Implements ISaveToDBOptions.ListEditorFontSize
        Get
            Return DbRegistry.ListEditorFontSize
        End Get
        Set(ByVal value As Single)
            DbRegistry.ListEditorFontSize = value
        End Set
    End Property

    Public Property ListEditorFontName() As String Implements ISaveToDBOptions.ListEditorFontName
        Get
            Return DbRegistry.ListEditorFontName
        End Get
        Set(ByVal value As String)
            DbRegistry.ListEditorFontName = value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through to DbRegistry with no follow-up refresh.
    ''' </summary>
    Public Property GenerateSingleLineSQL() As Boolean _
        Implements ISaveToDBOptions.GenerateSingleLineSQL
        Get
            Return DbRegistry.GenerateSingleLineSQL
        End Get
        Set(ByVal value As Boolean)
            DbRegistry.GenerateSingleLineSQL = value
        End Set
    End Property

    ''' <summary>
    ''' A shared setting on DbWorkbook, separate from the per-workbook EncryptWorkbookPasswords that
    ''' follows.
    ''' </summary>
    Public Property EncryptPasswordsByDefault() As Boolean _
        Implements ISaveToDBOptions.EncryptPasswordsByDefault
        Get
            Return DbWorkbook.EncryptPasswordsByDefault
        End Get
        Set(ByVal value As Boolean)
            DbWorkbook.EncryptPasswordsByDefault = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns Nothing when no workbook is open, which lets callers tell "no workbook"
    ''' from an explicit True or False. A set with no workbook open is silently ignored.
    ''' </summary>
    Public Property EncryptWorkbookPasswords(Optional ByVal Workbook As Excel.Workbook = Nothing) As Boolean? _
        Implements ISaveToDBOptions.EncryptWorkbookPasswords
        Get
            If Workbook Is Nothing Then Workbook = ExcelApp.DbApp.Application.ActiveWorkbook
            If Workbook Is Nothing Then
                Return Nothing
            Else
                Return DbApplication.GetDbWorkbook(Workbook).EncryptThisWorkbookPasswords
            End If
        End Get
        Set(ByVal value As Boolean?)
            If Workbook Is Nothing Then Workbook = ExcelApp.DbApp.Application.ActiveWorkbook
            If Workbook IsNot Nothing Then
                DbApplication.GetDbWorkbook(Workbook).EncryptThisWorkbookPasswords = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The path is stored before UpdateWorkbookTemplates runs, and UpdateRibbon runs last. This
    ''' order means the template update sees the new path and the ribbon update follows it.
    ''' </summary>
    Public Property TemplatePath() As String Implements ISaveToDBOptions.TemplatePath
        Get
            Return DbRegistry.TemplatePath
        End Get
        Set(ByVal value As String)
            DbRegistry.TemplatePath = value
            DbExcelEvents.DbRibbonUpdate.UpdateWorkbookTemplates()
            DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
        End Set
    End Property

    ''' <summary>
    ''' The flag is stored first, then ReloadRibbonLook runs before UpdateRibbon, so the ribbon
    ''' update follows the reloaded look.
    ''' </summary>
    Public Property HideAdvancedMenuItems() As Boolean _
        Implements ISaveToDBOptions.HideAdvancedMenuItems
        Get
            Return DbRegistry.HideAdvancedMenuItems
        End Get
        Set(ByVal value As Boolean)
            DbRegistry.HideAdvancedMenuItems = value
            DbExcelEvents.DbRibbonUpdate.ReloadRibbonLook()
            DbExcelEvents.DbRibbonUpdate.UpdateRibbon()
        End Set
    End Property
End Class
End Namespace
