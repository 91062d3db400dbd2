' Keeps, per sheet name, a layout describing the set of Excel windows open on a workbook, and
' captures, restores, persists and reloads it. SaveWindows records the current windows, sorted by
' window number, into the layout of the sheet shown in the lowest-numbered window. LoadWindows,
' called for a sheet being shown, lazily reads that sheet's stored layout through LoadLayout, then
' closes or adds windows until the count matches and applies each stored entry to the window at
' the same sorted position. Save writes the layouts into a data sheet under keys from GetDataKey,
' and SheetDelete and SheetRename keep keys and stored sheet names in step with the workbook.
' Methods that rearrange windows switch off events and screen updating and restore them in Finally
' blocks.
Imports Microsoft.Office.Interop
Imports Galtario.ExcelCore
Imports Galtario.ExcelStorage
Imports Galtario.ExcelCore.ExcelFunctions

Namespace TableViews

Friend Class DvWindowLayoutManager

    ''' <summary>
    ''' Worksheet used as storage by Save and LoadLayout; LoadLayout returns early when no sheet of
    ''' this name exists.
    ''' </summary>
    Friend Const DataSheetName As String = "TableViews_Data"

    ''' <summary>
    ''' Builds the storage key for one sheet's layout, e.g. sheet "Sales" gives "Windows of
    ''' [sheet:Sales]"; invariant culture keeps the key the same on any locale, and Save and
    ''' LoadLayout must both use it.
    ''' </summary>
    Private Shared Function GetDataKey(ByVal name As String) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, _
                             "Windows of [sheet:{0}]", name)
    End Function

    ''' <summary>
    ''' Layouts keyed by sheet name. Entries are created on demand by the WindowLayout indexer, so
    ''' merely looking up a sheet adds it, which affects the entry count LoadWindows tests.
    ''' </summary>
    Private _WindowLayouts As New System.Collections.Generic.Dictionary(Of String, DvWindowLayout)(5)

    Friend ReadOnly Property WindowLayouts() As _
                    System.Collections.Generic.IDictionary(Of String, DvWindowLayout)
        Get
            Return Me._WindowLayouts
        End Get
    End Property

    ''' <summary>
    ''' Resolves the sheet object's name and delegates to the string overload, so it also creates a
    ''' missing entry.
    ''' </summary>
    Default Friend ReadOnly Property WindowLayout(ByVal sh As Object) As DvWindowLayout
        Get
            Dim sheetName As String = GetSheetName(sh)
            Return WindowLayout(sheetName)
        End Get
    End Property

    ''' <summary>
    ''' Never returns Nothing: an unknown name gets a fresh empty DvWindowLayout stored under that
    ''' name before it is returned.
    ''' </summary>
    Default Friend ReadOnly Property WindowLayout(ByVal sheetName As String) As DvWindowLayout
        Get
            Dim layout As DvWindowLayout = Nothing
            Dim rc As Boolean = Me._WindowLayouts.TryGetValue(sheetName, layout)
            If Not rc Then
                layout = New DvWindowLayout()
                Me._WindowLayouts.Add(sheetName, layout)
            End If

            Return layout
        End Get
    End Property

    ''' <summary>
    ''' Orders windows by WindowNumber ascending, so position ix in a sorted list pairs with entry
    ''' ix of a stored layout.
    ''' </summary>
    Private Class ExcelWindowComparer : Inherits System.Collections.Generic.Comparer(Of Excel.Window)
        ''' <summary>Compares two objects.</summary>
        ''' <returns>Value is Less than zero if x is less than y, zero if x is equal to y, 
        ''' or greater than zero if x is greater than y.</returns>
        Public Overrides Function Compare(ByVal x As Excel.Window, _
                                          ByVal y As Excel.Window) As Integer
            Return x.WindowNumber.CompareTo(y.WindowNumber)
        End Function
    End Class

    ''' <summary>
    ''' Copies the 1-based Windows collection into a 0-based list sorted by window number; windows
    ''' numbered 2, 1, 3 in collection order come out as 1, 2, 3, so item 0 is window 1.
    ''' </summary>
    Friend Shared Function GetWorkbookWindows(ByVal wb As Microsoft.Office.Interop.Excel.Workbook) _
                              As System.Collections.Generic.IList(Of Microsoft.Office.Interop.Excel.Window)
        Dim windows As New System.Collections.Generic.List(Of _
                                                           Microsoft.Office.Interop.Excel.Window)
        For ix As Integer = 1 To wb.Windows.Count
            windows.Add(wb.Windows(ix))
        Next
        windows.Sort(New ExcelWindowComparer())
        Return windows
    End Function

    ''' <summary>
    ''' Window number 1 is the preferred source; if the loop finds none, the application's active
    ''' window is returned instead.
    ''' </summary>
    Private Shared Function GetFirstWindow(ByVal wb As Microsoft.Office.Interop.Excel.Workbook) As _
                            Microsoft.Office.Interop.Excel.Window
        For Each xlWindow As Microsoft.Office.Interop.Excel.Window In wb.Windows
            If xlWindow.WindowNumber = 1 Then
                Return xlWindow
            End If
        Next
        Return wb.Application.ActiveWindow
    End Function

    ''' <summary>
    ''' Copies view settings from srcWindow to dstWindow sheet by sheet, activating each visible
    ''' sheet in both windows in turn so the window properties read and written refer to that sheet.
    ''' Events are turned off so these activations do not raise workbook handlers.
    ''' </summary>
    Friend Shared Sub CopyWorkbookWindowSettings(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, _
                                                 ByVal srcWindow As Microsoft.Office.Interop.Excel.Window, _
                                                 ByVal dstWindow As Microsoft.Office.Interop.Excel.Window)
        Dim app As Microsoft.Office.Interop.Excel.Application = wb.Application

        Dim appEnableEvents As Boolean = app.EnableEvents
        If appEnableEvents Then app.EnableEvents = False

        Try
            ' Remembered so the window active on entry can be reactivated at the end.
            Dim ActiveWindow As Microsoft.Office.Interop.Excel.Window = app.ActiveWindow

            '' saving active sheet per window
            srcWindow.Activate() : Dim srcActiveSheet As Object = app.ActiveSheet
            dstWindow.Activate() : Dim dstActiveSheet As Object = app.ActiveSheet

            For Each sheet As Object In wb.Sheets
                ' Hidden sheets are skipped since they cannot be activated in a window.
                If sheet.Visible <> Excel.XlSheetVisibility.xlSheetVisible Then _
                                Continue For

                ' The sheet is made active in srcWindow first so the split and freeze values read
                ' next describe this sheet.
                srcWindow.Activate() : SheetActivate(sheet)
                Select Case GetSheetType(sheet)
                    Case Excel.XlSheetType.xlWorksheet
                        '' saving
                        Dim srcFreezePanes As Boolean = srcWindow.FreezePanes
                        Dim srcSplit As Boolean = srcWindow.Split
                        Dim srcSplitRow As Integer = srcWindow.SplitRow
                        Dim srcSplitColumn As Integer = srcWindow.SplitColumn

                        dstWindow.Activate() : SheetActivate(sheet)
                        ' Each display flag is assigned only when it differs from the source.
                        If dstWindow.DisplayGridlines <> srcWindow.DisplayGridlines Then _
                                    dstWindow.DisplayGridlines = srcWindow.DisplayGridlines
                        If dstWindow.DisplayHeadings <> srcWindow.DisplayHeadings Then _
                                    dstWindow.DisplayHeadings = srcWindow.DisplayHeadings
                        If dstWindow.DisplayHorizontalScrollBar <> srcWindow.DisplayHorizontalScrollBar Then _
                                    dstWindow.DisplayHorizontalScrollBar = srcWindow.DisplayHorizontalScrollBar
                        If dstWindow.DisplayVerticalScrollBar <> srcWindow.DisplayVerticalScrollBar Then _
                                    dstWindow.DisplayVerticalScrollBar = srcWindow.DisplayVerticalScrollBar

                        ' Freezing happens at the active cell, so the cell just below and right of
                        ' the source split is activated: SplitRow 2 and SplitColumn 1 activate
                        ' cell (3, 2), freezing rows 1-2 and column A. Split counts are zeroed
                        ' first so the freeze follows the active cell.
                        If srcFreezePanes Then
                            ' The current selection is kept so it can be reselected after
                            ' activating the freeze cell.
                            Dim pseudoSelection As Excel.Range = CType(dstWindow.Selection, Excel.Range)
                            CType(CType(sheet, Excel.Worksheet).Cells(srcSplitRow + 1, srcSplitColumn + 1), Excel.Range).Activate()
                            dstWindow.SplitColumn = 0
                            dstWindow.SplitRow = 0
                            dstWindow.FreezePanes = True
                            pseudoSelection.Select()
                        ElseIf srcSplit Then
                            dstWindow.FreezePanes = False
                            dstWindow.SplitColumn = srcSplitColumn
                            dstWindow.SplitRow = srcSplitRow
                            dstWindow.Split = True
                        End If
                    ' Chart sheets only get their scroll bar settings copied.
                    Case Excel.XlSheetType.xlChart
                        dstWindow.Activate() : SheetActivate(sheet)
                        If dstWindow.DisplayHorizontalScrollBar <> srcWindow.DisplayHorizontalScrollBar Then _
                                    dstWindow.DisplayHorizontalScrollBar = srcWindow.DisplayHorizontalScrollBar
                        If dstWindow.DisplayVerticalScrollBar <> srcWindow.DisplayVerticalScrollBar Then _
                                    dstWindow.DisplayVerticalScrollBar = srcWindow.DisplayVerticalScrollBar
                End Select
            Next

            ' Each window gets back its own active sheet, then the window active on entry is
            ' reactivated.
            srcWindow.Activate() : SheetActivate(srcActiveSheet)
            dstWindow.Activate() : SheetActivate(dstActiveSheet)
            ActiveWindow.Activate()

        Finally
            ' Events are turned back on only if they were on at entry.
            If appEnableEvents Then app.EnableEvents = appEnableEvents
        End Try
    End Sub

    ''' <summary>
    ''' Reacts to the state of the workbook's window 1: when it is maximized and other windows
    ''' exist, every window with a different caption is closed; when it is normal and is the only
    ''' window, LoadWindows rebuilds the stored layout for its active sheet.
    ''' </summary>
    Friend Sub ManageLayoutWindows(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, _
                                   ByVal wn As Microsoft.Office.Interop.Excel.Window)
        If (wn.WindowState = Excel.XlWindowState.xlMaximized) AndAlso _
           (wn.WindowNumber = 1) AndAlso _
           (wb.Windows.Count > 1) Then
            Dim app As Microsoft.Office.Interop.Excel.Application = wb.Application

            Dim appEnableEvents As Boolean = app.EnableEvents
            If appEnableEvents Then app.EnableEvents = False

            app.ScreenUpdatingLogged("DvWindowLayout.LoadWindows", False)
            Try
                Dim caption As String = CStr(wn.Caption)
                Dim windows As System.Collections.Generic.IList(Of _
                                Microsoft.Office.Interop.Excel.Window) = GetWorkbookWindows(wb)

                For Each w As Microsoft.Office.Interop.Excel.Window In windows
                    ' Windows are compared by caption, so wn itself stays open.
                    If CStr(w.Caption) <> caption Then
                        w.Close()
                    End If
                Next
            Finally
                app.ScreenUpdatingLogged("DvWindowLayout.LoadWindows", True)
                If appEnableEvents Then app.EnableEvents = appEnableEvents
            End Try


        ElseIf (wn.WindowState = Excel.XlWindowState.xlNormal) AndAlso _
               (wn.WindowNumber = 1) AndAlso _
               (wb.Windows.Count = 1) Then
            LoadWindows(wn.ActiveSheet)
        End If
    End Sub

    ''' <summary>
    ''' Rearranges the workbook's windows to match the layout stored for sheet sh. Returns False
    ''' without changes when sh is Nothing, or when there is no active window, it is maximized, or
    ''' its number is above 1. Returns True after closing windows for a sheet without a layout, or
    ''' when any ApplyToWindow call reports adjusting a window.
    ''' </summary>
    Friend Function LoadWindows(ByVal sh As Object) As Boolean
        If sh Is Nothing Then Return False
        Dim app As Microsoft.Office.Interop.Excel.Application = GetSheetApplication(sh)

        Dim activeWindow As Microsoft.Office.Interop.Excel.Window = app.ActiveWindow
        If activeWindow Is Nothing Then Return False
        If activeWindow.WindowState = Excel.XlWindowState.xlMaximized Then Return False
        If activeWindow.WindowNumber > 1 Then Return False

        Dim wb As Microsoft.Office.Interop.Excel.Workbook = GetSheetWorkbook(sh)
        Dim windowCount As Integer = wb.Windows.Count
        Dim layout As DvWindowLayout = WindowLayout(sh)
        ' The stored layout is read once per sheet; LoadLayout marks it loaded even when nothing
        ' is stored.
        If Not layout.IsLoaded Then LoadLayout(wb, GetSheetName(sh))

        Dim appEnableEvents As Boolean = app.EnableEvents

        ' No layout for this sheet: with one window there is nothing to do; if this is the only
        ' layout in the dictionary, the current windows are recorded as its layout; otherwise the
        ' extra windows are closed so the sheet shows in one window.
        If layout.Windows.Count = 0 Then
            If windowCount = 1 Then
                Return False
            ElseIf Me._WindowLayouts.Count = 1 Then
                '' Creating windows description for active sheet
                Dim windows As System.Collections.Generic.IList(Of _
                                Microsoft.Office.Interop.Excel.Window) = GetWorkbookWindows(wb)

                For Each xlWindow As Microsoft.Office.Interop.Excel.Window In windows
                    layout.Windows.Add(New DvWindowInfo(xlWindow))
                Next

                Return False
            Else
                '' Close windows
                Dim caption As String = CStr(activeWindow.Caption)

                If appEnableEvents Then app.EnableEvents = False

                app.ScreenUpdatingLogged("DvWindowLayout.LoadWindows", False)
                Try
                    ' Walks from the highest index down to 2 so closing does not shift indexes
                    ' still to visit; when the window at ix has the active window's caption, the
                    ' one before it is closed instead, keeping the active window open.
                    For ix As Integer = windowCount To 2 Step -1
                        Dim xlWindow As Microsoft.Office.Interop.Excel.Window = wb.Windows.Item(ix)

                        If CStr(xlWindow.Caption) = caption Then
                            wb.Windows.Item(ix - 1).Close()
                        Else
                            xlWindow.Close()
                        End If
                    Next
                Finally
                    app.ScreenUpdatingLogged("DvWindowLayout.LoadWindows", True)
                    If appEnableEvents Then app.EnableEvents = appEnableEvents
                End Try

                Return True
            End If
        ElseIf (layout.Windows.Count = 1) AndAlso (windowCount = 1) Then
            Return False
        End If

        Dim windowStateIsAdjusted As Boolean = False

        ' Selection is captured only for worksheets, since chart sheets have no range selection,
        ' and is reselected after rearranging.
        Dim selection As Excel.Range = Nothing
        If GetSheetType(activeWindow.ActiveSheet) = Excel.XlSheetType.xlWorksheet Then
            selection = CType(activeWindow.Selection, Excel.Range)
        End If

        If appEnableEvents Then app.EnableEvents = False

        app.ScreenUpdatingLogged("DvWindowLayout.LoadWindows", False)
        Try
            Dim windows As System.Collections.Generic.IList(Of _
                           Microsoft.Office.Interop.Excel.Window)

            '' closing excessive windows
            If windowCount > layout.Windows.Count Then
                windows = GetWorkbookWindows(wb)
                Dim caption As String = CStr(activeWindow.Caption)

                For ix As Integer = windowCount - layout.Windows.Count To 1 Step -1
                    Dim ixx As Integer = windows.Count - 1
                    If CStr(windows.Item(ixx).Caption) = caption Then ixx = ixx - 1

                    windows.Item(ixx).Close()
                    windows.RemoveAt(ixx)
                Next
            ElseIf windowCount = layout.Windows.Count Then
                windows = GetWorkbookWindows(wb)
            Else
                ' Too few windows: new ones are created and given the first window's per-sheet
                ' view settings, then the sorted list is rebuilt.
                Dim srcXlWindow As Microsoft.Office.Interop.Excel.Window = GetFirstWindow(wb)

                For ix As Integer = 1 To layout.Windows.Count - windowCount
                    Dim dstXlWindow As Microsoft.Office.Interop.Excel.Window = wb.NewWindow()
                    CopyWorkbookWindowSettings(wb, srcXlWindow, dstXlWindow)
                Next

                windows = GetWorkbookWindows(wb)
            End If

            Dim activeWindowNumber As Integer = activeWindow.WindowNumber

            ' After the branches above the list holds as many windows as the layout, so entry ix
            ' applies to the ix-th window by number.
            For ix As Integer = 0 To layout.Windows.Count - 1
                If layout.Windows(ix).ApplyToWindow(windows.Item(ix)) Then _
                        windowStateIsAdjusted = True
            Next

            ' Applying the layout can move activation, so the original window is reactivated when
            ' it did.
            If app.ActiveWindow.WindowNumber <> activeWindowNumber Then activeWindow.Activate()
            If selection IsNot Nothing Then selection.Select()

        Finally
            app.ScreenUpdatingLogged("DvWindowLayout.LoadWindows", True)
            If appEnableEvents Then app.EnableEvents = appEnableEvents
        End Try

        Return windowStateIsAdjusted
    End Function

    ''' <summary>
    ''' Replaces the stored entries for the sheet active in the lowest-numbered window with one
    ''' entry per open window. Nothing is captured when window 1 is maximized or reading its state
    ''' throws.
    ''' </summary>
    Friend Sub SaveWindows(ByVal wb As Microsoft.Office.Interop.Excel.Workbook)
        Try
            If wb.Windows.Item(1).WindowState = Excel.XlWindowState.xlMaximized _
               Then Return
        Catch ex As Exception
            Return
        End Try

        Dim xlWindows As System.Collections.Generic.IList(Of Microsoft.Office.Interop.Excel.Window) = _
                                     GetWorkbookWindows(wb)

        Dim layout As DvWindowLayout = WindowLayout(xlWindows.Item(0).ActiveSheet)
        layout.Windows.Clear()

        For Each xlWindow As Microsoft.Office.Interop.Excel.Window In xlWindows
            layout.Windows.Add(New DvWindowInfo(xlWindow))
        Next
    End Sub

    ''' <summary>
    ''' Drops layouts keyed by deleted sheet names and any layout whose first window showed a
    ''' deleted sheet; in the rest, later windows on deleted sheets are removed while entry 0 is
    ''' kept.
    ''' </summary>
    Friend Sub SheetDelete(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, _
                           ByVal names() As String)
        Dim removeNames As New System.Collections.Generic.HashSet(Of String)
        For Each name As String In names
            removeNames.Add(name)
            Me._WindowLayouts.Remove(name)
        Next

        ' Iterates over a copy of the keys because entries are removed inside the loop.
        For Each name As String In New System.Collections.Generic.List(Of String)(Me._WindowLayouts.Keys)
            Dim windows As System.Collections.Generic.IList(Of DvWindowInfo) = Me._WindowLayouts(name).Windows

            If (windows.Count > 0) AndAlso removeNames.Contains(windows.Item(0).SheetName) Then
                Me._WindowLayouts.Remove(name)
            Else
                For ix As Integer = windows.Count - 1 To 1 Step -1
                    If removeNames.Contains(windows.Item(ix).SheetName) Then
                        windows.RemoveAt(ix)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rewrites sheet references inside every stored window, then moves the layout key; if a layout
    ''' already exists under newName it is kept and the old entry dropped.
    ''' </summary>
    Friend Sub SheetRename(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, _
                           ByVal oldName As String, ByVal newName As String)
        For Each name As String In Me._WindowLayouts.Keys
            For Each winfo As DvWindowInfo In Me._WindowLayouts(name).Windows
                If winfo.SheetName = oldName Then winfo.SheetName = newName
            Next
        Next

        If Me._WindowLayouts.ContainsKey(newName) Then
            Me._WindowLayouts.Remove(oldName)
        ElseIf Me._WindowLayouts.ContainsKey(oldName) Then
            Me._WindowLayouts.Item(newName) = Me._WindowLayouts.Item(oldName)
            Me._WindowLayouts.Remove(oldName)
        End If
    End Sub

    Private Shared Sub RemoveNotExistingSheets(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, _
                                               ByVal windows As System.Collections.Generic.IList(Of DvWindowInfo))
        ' Walks backwards so removing an entry does not shift indexes still to visit.
        For ix As Integer = windows.Count - 1 To 0 Step -1
            If Not SheetExists(wb, windows.Item(ix).SheetName) Then
                windows.RemoveAt(ix)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes layouts into the data sheet; nothing happens when there are no layouts, and layouts
    ''' with fewer than two windows are skipped.
    ''' </summary>
    Friend Sub Save(ByVal wb As Microsoft.Office.Interop.Excel.Workbook)
        If Me._WindowLayouts.Count = 0 Then Return

        WorkbookAsDB.InsertSheet(wb, DataSheetName)

        For Each key As String In Me._WindowLayouts.Keys
            Dim windows As System.Collections.Generic.IList(Of DvWindowInfo) = Me._WindowLayouts(key).Windows
            If windows.Count < 2 Then Continue For

            ' One row per window with the fields in a fixed column order; ix counts filled rows
            ' and is passed to SaveArray as the row count.
            Dim ar(,) As Object = New Object(windows.Count, 13) {}

            Dim ix As Integer = 0
            For Each winfo As DvWindowInfo In windows
                ar(ix, 0) = winfo.SheetName
                ar(ix, 1) = winfo.WindowState
                ar(ix, 2) = winfo.Left
                ar(ix, 3) = winfo.Top
                ar(ix, 4) = winfo.Width
                ar(ix, 5) = winfo.Height
                ar(ix, 6) = winfo.UsableWidth
                ar(ix, 7) = winfo.UsableHeight
                ar(ix, 8) = winfo.DisplayGridlines
                ar(ix, 9) = winfo.DisplayHeadings
                ar(ix, 10) = winfo.DisplayHorizontalScrollBar
                ar(ix, 11) = winfo.DisplayVerticalScrollBar
                ar(ix, 12) = winfo.DisplayWorkbookTabs

                ix += 1
            Next

            WorkbookAsDB.SaveArray(wb, DataSheetName, GetDataKey(key), ar, ix)
        Next
    End Sub

    Friend Sub LoadLayout(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, _
                          ByVal sheetName As String)
        Dim layout As DvWindowLayout = WindowLayout(sheetName)
        ' Marked loaded before any early return, so a missing data sheet or record still counts as
        ' loaded and LoadWindows does not retry; existing entries are replaced only when a record
        ' is found.
        layout.IsLoaded = True

        If Not SheetExists(wb, DataSheetName) Then Return

        Dim ar(,) As Object = _
            WorkbookAsDB.LoadArray(wb, DataSheetName, GetDataKey(sheetName), 13)
        If ar Is Nothing Then Return

        layout.Windows.Clear()

        ' Rows 1 to the upper bound are read with fields in columns 1 to 13; rows naming a sheet
        ' that no longer exists are skipped, and a row with a value that fails to cast or
        ' overflows is dropped while the others still load.
        Dim eRowCount As Integer = ar.GetUpperBound(0)
        For ix As Integer = 1 To eRowCount
            Try
                If Not SheetExists(wb, CStr(ar(ix, 1))) Then Continue For

                Dim winfo As New DvWindowInfo()
                winfo.SheetName = CStr(ar(ix, 1))
                winfo.SheetType = GetSheetType(wb.Sheets(winfo.SheetName))
                winfo.WindowState = CType(CInt(ar(ix, 2)), Excel.XlWindowState)
                winfo.Left = CDbl(ar(ix, 3))
                winfo.Top = CDbl(ar(ix, 4))
                winfo.Width = CDbl(ar(ix, 5))
                winfo.Height = CDbl(ar(ix, 6))
                winfo.UsableWidth = CDbl(ar(ix, 7))
                winfo.UsableHeight = CDbl(ar(ix, 8))
                ' Display flags default to True when missing or not stored as a Boolean.
                winfo.DisplayGridlines = GetBoolean(ar(ix, 9), True)
                winfo.DisplayHeadings = GetBoolean(ar(ix, 10), True)
                winfo.DisplayHorizontalScrollBar = GetBoolean(ar(ix, 11), True)
                winfo.DisplayVerticalScrollBar = GetBoolean(ar(ix, 12), True)
                winfo.DisplayWorkbookTabs = GetBoolean(ar(ix, 13), True)

                layout.Windows.Add(winfo)
            Catch ex As InvalidCastException
                '' Error reading data
            Catch ex As OverflowException
                '' Error reading data
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Only a boxed System.Boolean is accepted: the string "True" or the number 1 both give
    ''' defValue.
    ''' </summary>
    Private Shared Function GetBoolean(ByVal value As Object, ByVal defValue As Boolean) As Boolean
        If value Is Nothing Then Return defValue
        Select Case value.GetType().ToString()
            Case "System.Boolean" : Return CBool(value)
            Case Else : Return defValue
        End Select
    End Function

End Class
End Namespace
