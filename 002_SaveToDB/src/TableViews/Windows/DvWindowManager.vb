Imports Microsoft.Office.Interop.Excel

Namespace TableViews.Windows
Friend Class DvWindowManager

    ''' <summary>
    ''' Read from the application configuration under the name DebugWindowArrange. It gates the
    ''' debug output and FixDebug.
    ''' </summary>
    Friend Shared Property DebugWindowArrange As New System.Diagnostics.BooleanSwitch( _
        "DebugWindowArrange", "Debug WindowArrange")

    ''' <summary>
    ''' Gaps between neighbouring windows and minimum window sizes, in the units of Window.Left and
    ''' Width. MinWidth and MinHeight also serve as the tolerance for putting two edges into the
    ''' same column or row.
    ''' </summary>
    Private Shared Property hSpace() As Double = 1.5
    Private Shared Property vSpace() As Double = 1.5
    Private Shared Property MinHeight() As Double = 97.5
    Private Shared Property MinWidth() As Double = 57.0
    Private Shared Property UsableLeft() As Double = 1.0
    Private Shared Property UsableTop() As Double = 1.0
    ''' <summary>
    ''' These stay zero until AdjustMultipleWindows reads them, and ResizeAppWindows relies on that
    ''' to do nothing before the first arrangement.
    ''' </summary>
    Private Shared Property UsableHeight() As Double
    Private Shared Property UsableWidth() As Double
    ''' <summary>
    ''' This is measured from zero, not from UsableLeft; UsableWidth 1000 gives 1000.25.
    ''' </summary>
    Private Shared ReadOnly Property UsableRight() As Double
        Get
            Return UsableWidth + 0.25
        End Get
    End Property
    Private Shared ReadOnly Property UsableBottom() As Double
        Get
            Return UsableTop + UsableHeight
        End Get
    End Property

    ''' <summary>
    ''' Grid state is shared by all calls and rebuilt by each AdjustMultipleWindows, so two
    ''' arrangements must not run at once. Cells are indexed (row, col). Rows and Columns hold start
    ''' positions plus one sentinel past the last.
    ''' </summary>
    Private Shared Cells(,) As TableCell
    Private Shared Rows() As TableRow
    Private Shared Columns() As TableColumn

    Private Shared MaxCol As Integer = 0
    Private Shared MaxRow As Integer = 0

    ''' <summary>
    ''' Must run before any arrangement, since the gaps feed every boundary calculation and both
    ''' comparers.
    ''' </summary>
    Friend Shared Sub Startup(ByVal app As Application)
        If app.Version >= "15.0" Then
            ' вертикальные и горизонтальные зазоры должны быть равны нулю, чтобы расстояние между окнами было равно нулю
            vSpace = 0
            hSpace = 0
        End If
    End Sub

    ''' <summary>
    ''' Creates one DvWindow per workbook window, recording its geometry as it is at this moment.
    ''' </summary>
    Private Shared Function GetWindows(ByVal wb As Workbook) As List(Of DvWindow)
        Dim result As New List(Of DvWindow)
        For Each wn As Window In wb.Windows
            result.Add(New DvWindow(wn))
        Next
        Return result
    End Function

    Private Shared Sub AdjustSize(ByVal dw As DvWindow)
        ' Minimums are applied first, so the snapping below always works on sizes of at least the
        ' minimum.
        If dw.Width < MinWidth Then
            dw.Width = MinWidth
        End If
        If dw.Height < MinHeight Then
            dw.Height = MinHeight
        End If
        ' Sizes within one minimum plus a gap of the full usable size snap to it, so no strip too
        ' narrow for a window is left. With UsableWidth 1000, any width above 941.5 becomes 1000.
        ' Left and top edges within one minimum of the usable origin snap to it the same way.
        If dw.Width > (UsableWidth - MinWidth) - hSpace Then
            dw.Width = UsableWidth
        End If
        If dw.Height > (UsableHeight - MinHeight) - vSpace Then
            dw.Height = UsableHeight
        End If
        If dw.Left < UsableLeft + MinWidth Then
            dw.Left = UsableLeft
        End If
        If dw.Top < UsableTop + MinHeight Then
            dw.Top = UsableTop
        End If
        ' Right and Bottom go through the setters, which change Width and Height and keep Left and
        ' Top.
        If dw.Right > (UsableRight - MinWidth) - hSpace Then
            dw.Right = UsableRight
        End If
        If dw.Bottom > (UsableBottom - MinHeight) - vSpace Then
            dw.Bottom = UsableBottom
        End If
    End Sub

    ''' <summary>
    ''' aw keeps the value passed in when no window has the active number. IsActiveWindow must be
    ''' set before sorting, because the comparers use it to break ties.
    ''' </summary>
    Private Shared Sub PrepareWindows(ByVal windows As List(Of DvWindow), ByVal activeWindowNumber As Integer, ByRef aw As DvWindow)
        For Each dw As DvWindow In windows
            ' Clamping happens before layout so that row and column detection sees the snapped
            ' edges.
            AdjustSize(dw)
            If dw.WindowNumber = activeWindowNumber Then
                aw = dw
                dw.IsActiveWindow = True
            Else
                dw.IsActiveWindow = False
            End If
        Next
    End Sub

    Private Shared Sub FillLayoutTable(ByVal windows As List(Of DvWindow))
        ' Clear table
        For i1 As Integer = 0 To Cells.GetUpperBound(0)
            For i2 As Integer = 0 To Cells.GetUpperBound(1)
                ' Cells are created fresh on each run, so window lists, flags and overlap counts
                ' from the previous arrangement do not carry over.
                Cells(i1, i2) = New TableCell
            Next
        Next

        ' Sort windows into new layout order
        windows.Sort(New DvWindowTopLeftComparer)
        ' Find and fill rows
        Rows(0).Top = windows(0).Top
        For Each dw As DvWindow In windows
            ' A window starts a new row only when its top is more than MinHeight + vSpace below
            ' the current row's top. Tops 1, 50 and 200 with the default sizes give rows starting
            ' at 1 and 200.
            If dw.Top > Rows(MaxRow).Top + MinHeight + vSpace Then
                MaxRow = MaxRow + 1
                Rows(MaxRow).Top = dw.Top
            End If
            dw.Row = MaxRow
        Next

        ' Sort windows into new left-top order and find columns
        windows.Sort(New DvWindowLeftTopComparer)
        Columns(0).Left = windows(0).Left
        For Each dw As DvWindow In windows
            If dw.Left > Columns(MaxCol).Left + MinWidth + hSpace Then
                MaxCol = MaxCol + 1
                Columns(MaxCol).Left = dw.Left
            End If
            dw.Col = MaxCol
            Cells(dw.Row, dw.Col).Windows.Add(dw)
            Cells(dw.Row, dw.Col).IsUsed = True
        Next

        ' Find last column end and last row end
        Rows(0).Top = UsableLeft
        Columns(0).Left = UsableTop
        ' These are sentinels. The entry after the last column holds the usable right edge plus
        ' one gap, so Columns(c + 1).Left - hSpace is a valid right edge for every column. With
        ' UsableWidth 1000 and hSpace 1.5 it is 1001.75, and the last right edge is 1000.25. The
        ' row after the last works the same way.
        Columns(MaxCol + 1).Left = UsableRight + hSpace
        Rows(MaxRow + 1).Top = UsableBottom + vSpace
    End Sub

    ''' <summary>
    ''' Acts only when the active window's cell holds exactly two windows. If they fit side by side
    ''' within the column, or stacked within the row, KeepWindows stops
    ''' TryPreserveActiveWindowPosition from moving boundaries. Otherwise Windows(1) moves to the
    ''' first free neighbour cell that can take it, and its Row or Col, both cell lists and IsUsed
    ''' are updated together.
    ''' </summary>
    Private Shared Sub ProcessActiveWindowMove(ByVal aw As DvWindow)

        ' If active window cell is multiple and active window position is moved increase this cell window (before determine this if it is at reducing stage), current cell windows probably increased
        ' in vertical direction only are overlapping aw, and if this is safe to increase without active window moving (not overlapping any window) it becomes KeepWindows and win window position are not changed
        '  and vs.

        If Cells(aw.Row, aw.Col).Windows.Count = 2 Then
            ' For example, widths 200 and 250 sum to 450, which fits a column 500 wide.
            Dim hs As Double = 0, ws As Double = 0
            For Each dw As DvWindow In Cells(aw.Row, aw.Col).Windows
                hs += dw.Height
                ws += dw.Width
            Next
            If ws < Columns(aw.Col + 1).Left - Columns(aw.Col).Left Then
                ' Set window split vertical and set KeepWindows, because win width is enough to stay together without free space in the right
                Cells(aw.Row, aw.Col).KeepWindows = True

            ElseIf hs < Rows(aw.Row + 1).Top - Rows(aw.Row).Top Then
                ' Set window split horizontal and set KeepWindows, because win width is enough to stay together without free space in the bottom
                Cells(aw.Row, aw.Col).KeepWindows = True

            ElseIf aw.Col < MaxCol AndAlso Not Cells(aw.Row, aw.Col + 1).IsUsed AndAlso
                Cells(aw.Row, aw.Col).Windows(0).Width + Cells(aw.Row, aw.Col).Windows(1).Width < Columns(aw.Col + 2).Left - Columns(aw.Col).Left + MinWidth Then
                ' increase small adjacent windows of the cell with one small window to the right (if enough width)
                ' Add more small window to the right
                Dim dw2 As DvWindow = Cells(aw.Row, aw.Col).Windows(1)
                dw2.Col = dw2.Col + 1
                Cells(aw.Row, aw.Col + 1).IsUsed = True
                Cells(aw.Row, aw.Col + 1).Windows.Add(dw2)
                Cells(aw.Row, aw.Col).Windows.RemoveAt(1)
                ' Adding remove more small window

            ElseIf aw.Col > 0 AndAlso Not Cells(aw.Row, aw.Col - 1).IsUsed AndAlso
                Cells(aw.Row, aw.Col).Windows(0).Width + Cells(aw.Row, aw.Col).Windows(1).Width < Columns(aw.Col + 1).Left - Columns(aw.Col - 1).Left + MinWidth Then
                ' increase small adjacent windows of the cell with one small window to the left (if enough width)
                ' Add more small window to the left
                Dim dw2 As DvWindow = Cells(aw.Row, aw.Col).Windows(1)
                dw2.Col = dw2.Col - 1
                Cells(aw.Row, aw.Col - 1).IsUsed = True
                Cells(aw.Row, aw.Col - 1).Windows.Add(dw2)
                Cells(aw.Row, aw.Col).Windows.RemoveAt(1)
                ' Adding remove more small window

            ElseIf aw.Row < MaxRow AndAlso Not Cells(aw.Row + 1, aw.Col).IsUsed AndAlso
                Cells(aw.Row, aw.Col).Windows(0).Height + Cells(aw.Row, aw.Col).Windows(1).Height < Rows(aw.Row + 2).Top - Rows(aw.Row).Top + MinHeight Then
                ' increase small adjacent windows of the cell with one small window to the bottom (if enough height)
                ' Add more small window to the bottom
                Dim dw2 As DvWindow = Cells(aw.Row, aw.Col).Windows(1)
                dw2.Row = dw2.Row + 1
                Cells(aw.Row + 1, aw.Col).IsUsed = True
                Cells(aw.Row + 1, aw.Col).Windows.Add(dw2)
                Cells(aw.Row, aw.Col).Windows.RemoveAt(1)
                ' Adding remove more small window

            ElseIf aw.Row > 0 AndAlso Not Cells(aw.Row - 1, aw.Col).IsUsed AndAlso
                Cells(aw.Row, aw.Col).Windows(0).Height + Cells(aw.Row, aw.Col).Windows(1).Height < Rows(aw.Row + 1).Top - Rows(aw.Row - 1).Top + MinHeight Then
                ' increase small adjacent windows of the cell with one small window to the top (if enough height)
                ' Add more small window to the top
                Dim dw2 As DvWindow = Cells(aw.Row, aw.Col).Windows(1)
                dw2.Row = dw2.Row - 1
                Cells(aw.Row - 1, aw.Col).IsUsed = True
                Cells(aw.Row - 1, aw.Col).Windows.Add(dw2)
                Cells(aw.Row, aw.Col).Windows.RemoveAt(1)
                ' Adding remove more small window

            ElseIf aw.Col < MaxCol AndAlso Not Cells(aw.Row, aw.Col + 1).IsUsed AndAlso
                Cells(aw.Row, aw.Col).Windows(1).Right > Columns(aw.Col + 1).Left + MinWidth Then
                ' increase vertically split small window to the right (if the window edge goes to the next col)
                ' Move dw2 to the right
                Dim dw2 As DvWindow = Cells(aw.Row, aw.Col).Windows(1)
                dw2.Col = dw2.Col + 1
                Cells(aw.Row, aw.Col + 1).IsUsed = True
                Cells(aw.Row, aw.Col + 1).Windows.Add(dw2)
                Cells(aw.Row, aw.Col).Windows.RemoveAt(1)
                ' End move dw2

            ElseIf aw.Row < MaxRow AndAlso Not Cells(aw.Row + 1, aw.Col).IsUsed AndAlso
                Cells(aw.Row, aw.Col).Windows(1).Bottom > Rows(aw.Row + 1).Top + MinHeight Then
                ' increase horizontally split small window at the bottom (if the window edge goes to the next row)
                ' Move dw2 to the bottom
                Dim dw2 As DvWindow = Cells(aw.Row, aw.Col).Windows(1)
                dw2.Row = dw2.Row + 1
                Cells(aw.Row + 1, aw.Col).IsUsed = True
                Cells(aw.Row + 1, aw.Col).Windows.Add(dw2)
                Cells(aw.Row, aw.Col).Windows.RemoveAt(1)
                ' End move dw2

            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the row and column boundaries of the active cell to follow the active window's left
    ''' and top edges. A boundary never comes closer than MinWidth + hSpace, or MinHeight + vSpace,
    ''' to the previous one. Column 0 and row 0 are never moved.
    ''' </summary>
    Private Shared Sub TryPreserveActiveWindowPosition(ByVal aw As DvWindow)
        ' If active window dimensions are changed then try to move adjacent windows to preserve active window position
        ' When active window is moved and not changed in width or height adjacent rows and cols are moved to avoid overlapping with active window

        If Cells(aw.Row, aw.Col).KeepWindows Then
            ' Keep active window rectangle not changed after current small row was separated
            Return
        End If

        ' Process active window rectangle moves and column positions
        If aw.Col > 0 AndAlso aw.Left < Columns(aw.Col).Left Then
            ' If active window left is decreased then left col decreases to the active window left position
            If Columns(aw.Col - 1).Left + MinWidth + hSpace < aw.Left Then
                ' But if left col enough to store active window left size, then set it enough to make active window his size and keep minimal space between, this preserves active window in srceen
                Columns(aw.Col).Left = aw.Left
            Else
                ' Otherwise set mininal size
                Columns(aw.Col).Left = Columns(aw.Col - 1).Left + MinWidth + hSpace
            End If

        ElseIf aw.Col > 0 AndAlso aw.Left > Columns(aw.Col).Left Then
            ' If active window left is increased then left col increases to the active window left position minus maximal right col position before aw 
            If aw.Col = MaxCol Then
                ' When aw is the last column window set new column left position to aw left
                Columns(aw.Col).Left = aw.Left
            ElseIf aw.Left + aw.Width + hSpace < Columns(aw.Col + 2).Left - MinWidth - hSpace Then
                ' aw.Left is followed only when the window, a gap, a minimum column and another
                ' gap still fit before the column after next.
                Columns(aw.Col).Left = aw.Left
            Else
                Columns(aw.Col).Left = Columns(aw.Col + 2).Left - MinWidth - hSpace - (aw.Left + aw.Width + hSpace)
            End If
        End If

        ' Process active window rectangle moves
        If aw.Row > 0 AndAlso aw.Top < Rows(aw.Row).Top Then
            ' If active window top is decreased then row top decreases to the active window top position
            If Rows(aw.Row - 1).Top + MinHeight + vSpace < aw.Top Then
                ' To preserve active window in srceen set it size enough to make active window his minimal size to keep minimum space between
                Rows(aw.Row).Top = aw.Top
            Else
                ' Otherwise set mininal size
                Rows(aw.Row).Top = Rows(aw.Row - 1).Top + MinHeight + vSpace
            End If

        ElseIf aw.Row > 0 AndAlso aw.Top > Rows(aw.Row).Top Then
            ' If active window top is increased then row top increases to the active window top position
            If aw.Row = MaxRow Then
                ' When aw is the last row window set new row top position to aw top
                Rows(aw.Row).Top = aw.Top
            ElseIf aw.Top + aw.Height + vSpace < Rows(aw.Row + 2).Top - MinHeight - vSpace Then
                Rows(aw.Row).Top = aw.Top
            Else
                Rows(aw.Row).Top = Rows(aw.Row + 2).Top - MinHeight - vSpace - (aw.Top + aw.Height + vSpace)
            End If
        End If

        ' Check case when active window top or left resized bigger then adjacent column rectangle, but not bigger or equal next left rectangle
        If aw.Col < MaxCol AndAlso aw.Right < Columns(aw.Col + 2).Left - hSpace - MinWidth - hSpace Then
            ' Set next column left to aw left because if small rectangle can be stored in this field than aw can be stored too
            Columns(aw.Col + 1).Left = aw.Right + hSpace
        End If
        ' Check case when active window top or left resized bigger then adjacent row rectangle, but not bigger or equal next top rectangle
        If aw.Row < MaxRow AndAlso aw.Bottom < Rows(aw.Row + 2).Top - vSpace - MinHeight - vSpace Then
            ' Set next row top to aw top because if small rectangle can be stored in this field than aw can be stored too
            Rows(aw.Row + 1).Top = aw.Bottom + vSpace
        End If
    End Sub

    ''' <summary>
    ''' When the active cell's neighbours are empty, stretches or moves single neighbouring windows
    ''' into them. It then pushes windows further right in the rows and columns the active window
    ''' now reaches, and finally trims windows in earlier columns back to the active column. Each
    ''' move updates Row or Col, both cell lists and both IsUsed flags together, so every window
    ''' stays listed in the cell at its own Row and Col.
    ''' </summary>
    Private Shared Sub ProcessActiveWindowResize(ByVal aw As DvWindow, ByVal windows As List(Of DvWindow))
        ' As active window is resized make prev col resize to row begin or next because prev col contains current and prev row, that is increases to active window begin
        '  and prev row resize to col begin or next that is begin to active window begin

        ' Move prev col left side to active
        If aw.Col > 0 AndAlso Not Cells(aw.Row, aw.Col - 1).IsUsed Then
            ' Check col-2, row multiwindow case
            If aw.Col > 1 AndAlso (Cells(aw.Row, aw.Col - 2).Windows.Count = 1 AndAlso Cells(aw.Row, aw.Col - 2).Windows(0).Bottom < Rows(aw.Row + 1).Top + MinHeight) Then
                ' If next window does not overlap next row change it to continue splitting
                Cells(aw.Row, aw.Col - 2).Windows(0).Right = Columns(aw.Col).Left - hSpace
            ElseIf aw.Row > 0 AndAlso aw.Col > 0 AndAlso Cells(aw.Row - 1, aw.Col - 1).Windows.Count = 1 AndAlso Cells(aw.Row - 1, aw.Col - 1).Windows(0).Right < Columns(aw.Col).Left + MinWidth AndAlso
                        Cells(aw.Row - 1, aw.Col - 1).Windows(0).Bottom < Rows(aw.Row).Top + MinHeight Then
                ' if single small cell left-top to active window increase cell down and set overlapped
                Cells(aw.Row - 1, aw.Col - 1).Windows(0).Bottom = Rows(aw.Row + 1).Top - vSpace
            ElseIf aw.Row < MaxRow AndAlso aw.Col > 0 AndAlso
                    Cells(aw.Row + 1, aw.Col - 1).Windows.Count = 1 AndAlso Cells(aw.Row + 1, aw.Col - 1).Windows(0).Right < Columns(aw.Col).Left + MinWidth Then
                ' if single small cell left-bottom to active window increase cell up
                Dim dw As DvWindow = Cells(aw.Row + 1, aw.Col - 1).Windows(0)
                ' Moving up one row and adding that row's height keeps the bottom edge of a window
                ' that started at its row's top. Row starts 100 and 250 with Height 120 give Top
                ' 100 and Height 270.
                dw.Row = aw.Row
                dw.Top = Rows(aw.Row).Top
                dw.Height = dw.Height + Rows(aw.Row + 1).Top - Rows(aw.Row).Top
                Cells(aw.Row, aw.Col - 1).IsUsed = True
                Cells(aw.Row, aw.Col - 1).Windows.Add(dw)
                Cells(aw.Row + 1, aw.Col - 1).Windows.RemoveAt(0)
                Cells(aw.Row + 1, aw.Col - 1).IsUsed = False
            End If
        End If

        ' Move next col right side to active
        If aw.Col < MaxCol AndAlso Not Cells(aw.Row, aw.Col + 1).IsUsed AndAlso
                aw.Right < Columns(aw.Col + 1).Left + MinWidth Then
            ' Check col+2, row mulitwindow case
            If aw.Col < MaxCol - 1 AndAlso
                Cells(aw.Row, aw.Col + 2).Windows.Count = 1 AndAlso Cells(aw.Row, aw.Col + 2).Windows(0).Bottom < Rows(aw.Row + 1).Top + MinHeight Then
                ' If next window does not overlap next row change it to continue splitting
                Cells(aw.Row, aw.Col + 2).Windows(0).Left = Columns(aw.Col + 1).Left
                Dim dw As DvWindow = Cells(aw.Row, aw.Col + 2).Windows(0)
                dw.Col = aw.Col + 1
                dw.Left = Columns(aw.Col + 1).Left
                ' Columns work the same way: taking over the column to the left and adding its
                ' width keeps the right edge.
                dw.Width = dw.Width + Columns(aw.Col + 2).Left - Columns(aw.Col + 1).Left
                Cells(aw.Row, aw.Col + 1).IsUsed = True
                Cells(aw.Row, aw.Col + 1).Windows.Add(dw)
                Cells(aw.Row, aw.Col + 2).Windows.RemoveAt(0)
                Cells(aw.Row, aw.Col + 2).IsUsed = False
            ElseIf aw.Col < MaxCol - 1 AndAlso aw.Row > 0 AndAlso
                    Cells(aw.Row - 1, aw.Col + 1).Windows.Count = 1 AndAlso Cells(aw.Row - 1, aw.Col + 1).Windows(0).Right < Columns(aw.Col + 2).Left + MinWidth AndAlso
                    Cells(aw.Row - 1, aw.Col + 1).Windows(0).Bottom < Rows(aw.Row).Top + MinHeight Then
                ' if single small cell top-right to active window increase cell down and set overlapped
                Cells(aw.Row - 1, aw.Col + 1).Windows(0).Bottom = Rows(aw.Row + 1).Top - vSpace
            ElseIf aw.Col < MaxCol - 1 AndAlso aw.Row < MaxRow AndAlso
                   Cells(aw.Row + 1, aw.Col + 1).Windows.Count = 1 AndAlso Cells(aw.Row + 1, aw.Col + 1).Windows(0).Right < Columns(aw.Col + 2).Left + MinWidth Then
                ' if single small cell right-bottom to active window increase cell up and set overlapped
                Dim dw As DvWindow = Cells(aw.Row + 1, aw.Col + 1).Windows(0)
                dw.Row = aw.Row
                dw.Top = Rows(aw.Row).Top
                dw.Height = dw.Height + Rows(aw.Row + 1).Top - Rows(aw.Row).Top
                Cells(aw.Row, aw.Col + 1).IsUsed = True
                Cells(aw.Row, aw.Col + 1).Windows.Add(dw)
                Cells(aw.Row + 1, aw.Col + 1).Windows.RemoveAt(0)
                Cells(aw.Row + 1, aw.Col + 1).IsUsed = False
            End If
        End If

        ' Move prev row to active
        If aw.Row > 0 AndAlso Not Cells(aw.Row - 1, aw.Col).IsUsed Then
            ' Check row-2 col multiwindow case
            If aw.Row > 1 AndAlso Cells(aw.Row - 2, aw.Col).Windows.Count = 1 AndAlso Cells(aw.Row - 2, aw.Col).Windows(0).Right < Columns(aw.Col + 1).Left + MinHeight Then
                ' If prev-2 row window does not overlap next col change it to continue splitting - increase bottom of the possible large window to prev row bottom
                Cells(aw.Row - 2, aw.Col).Windows(0).Bottom = Rows(aw.Row).Top - vSpace
            ElseIf aw.Row > 0 AndAlso aw.Col > 0 AndAlso Cells(aw.Row - 1, aw.Col - 1).Windows.Count = 1 AndAlso Cells(aw.Row - 1, aw.Col - 1).Windows(0).Right < Columns(aw.Col).Left + MinWidth AndAlso
                        Cells(aw.Row - 1, aw.Col - 1).Windows(0).Bottom < Rows(aw.Row).Top + MinHeight Then
                ' if single small cell top-left to active window increase cell right and set overlapped
                Cells(aw.Row - 1, aw.Col - 1).Windows(0).Right = Columns(aw.Col + 1).Left - vSpace
            ElseIf aw.Row > 0 AndAlso aw.Col < MaxCol AndAlso
                  Cells(aw.Row - 1, aw.Col + 1).Windows.Count = 1 AndAlso Cells(aw.Row - 1, aw.Col + 1).Windows(0).Bottom < Rows(aw.Row).Top + MinHeight Then
                ' if single small cell top-right to active window increase cell left and set overlapped
                Dim dw As DvWindow = Cells(aw.Row - 1, aw.Col + 1).Windows(0)
                dw.Col = aw.Col
                dw.Left = Columns(aw.Col).Left
                dw.Width = dw.Width + Columns(aw.Col + 1).Left - Columns(aw.Col).Left
                Cells(aw.Row - 1, aw.Col).IsUsed = True
                Cells(aw.Row - 1, aw.Col).Windows.Add(dw)
                Cells(aw.Row - 1, aw.Col + 1).Windows.RemoveAt(0)
                Cells(aw.Row - 1, aw.Col + 1).IsUsed = False
            End If
        End If

        ' Move next row to active
        If aw.Row < MaxRow AndAlso Not Cells(aw.Row + 1, aw.Col).IsUsed AndAlso
                aw.Bottom < Rows(aw.Row + 1).Top + MinHeight Then
            ' Check row+2 col multiwindow case
            If aw.Row < MaxRow - 1 AndAlso Cells(aw.Row + 2, aw.Col).Windows.Count = 1 AndAlso Cells(aw.Row + 2, aw.Col).Windows(0).Right < Columns(aw.Col + 1).Left + MinHeight Then
                ' If next row window does not overlap next col change it to continue splitting
                Dim dw As DvWindow = Cells(aw.Row + 2, aw.Col).Windows(0)
                dw.Row = aw.Row + 1
                dw.Top = Rows(aw.Row + 1).Top
                dw.Height = dw.Height + Rows(aw.Row + 2).Top - Rows(aw.Row + 1).Top
                Cells(aw.Row + 1, aw.Col).IsUsed = True
                Cells(aw.Row + 1, aw.Col).Windows.Add(dw)
                Cells(aw.Row + 2, aw.Col).Windows.RemoveAt(0)
                Cells(aw.Row + 2, aw.Col).IsUsed = False
            ElseIf aw.Row < MaxRow AndAlso aw.Col > 0 AndAlso
                    Cells(aw.Row + 1, aw.Col - 1).Windows.Count = 1 AndAlso Cells(aw.Row + 1, aw.Col - 1).Windows(0).Right < Columns(aw.Col).Left + MinWidth AndAlso
                    Cells(aw.Row + 1, aw.Col - 1).Windows(0).Bottom < Rows(aw.Row + 2).Top + MinHeight Then
                ' if single small cell bottom-left to active window increase cell up and set overlapped
                Cells(aw.Row + 1, aw.Col - 1).Windows(0).Right = Columns(aw.Col + 1).Left - vSpace
            ElseIf aw.Row < MaxRow AndAlso aw.Col < MaxCol AndAlso
                  Cells(aw.Row + 1, aw.Col + 1).Windows.Count = 1 AndAlso Cells(aw.Row + 1, aw.Col + 1).Windows(0).Bottom < Rows(aw.Row + 2).Top + MinHeight Then
                ' if single small cell bottom-right to active window increase cell left and set overlapped
                Dim dw As DvWindow = Cells(aw.Row + 1, aw.Col + 1).Windows(0)
                dw.Col = aw.Col
                dw.Left = Columns(aw.Col).Left
                dw.Width = dw.Width + Columns(aw.Col + 1).Left - Columns(aw.Col).Left
                Cells(aw.Row + 1, aw.Col).IsUsed = True
                Cells(aw.Row + 1, aw.Col).Windows.Add(dw)
                Cells(aw.Row + 1, aw.Col + 1).Windows.RemoveAt(0)
                Cells(aw.Row + 1, aw.Col + 1).IsUsed = False
            End If
        End If

        ' Test next cols correct splitting
        Dim lastCol As Integer = aw.Col
        ' lastCol ends as the last column the active window reaches in its row. The scan stops at
        ' a cell with several windows, or at a window that cannot be pushed on.
        For col As Integer = aw.Col + 1 To MaxCol
            If aw.Right < Columns(col).Left OrElse Cells(aw.Row, col).Windows.Count > 1 Then
                ' If next col is multiwindow then current is last one because it already splitted
                Exit For
            ElseIf Cells(aw.Row, col).IsUsed Then
                If col < MaxCol AndAlso Not Cells(aw.Row, col + 1).IsUsed AndAlso
                        Cells(aw.Row, col).Windows(0).Right > Columns(col + 1).Left + MinWidth Then
                    ' Move dw to the right
                    Dim dw As DvWindow = Cells(aw.Row, col).Windows(0)
                    dw.Col = col + 1
                    dw.Left = Columns(col + 1).Left
                    ' The pushed window starts one column later and loses that column's width, so
                    ' its right edge stays put.
                    dw.Width = dw.Width - (Columns(col + 1).Left - Columns(col).Left)
                    Cells(aw.Row, col + 1).IsUsed = True
                    Cells(aw.Row, col + 1).Windows.Add(dw)
                    Cells(aw.Row, col).Windows.RemoveAt(0)
                    Cells(aw.Row, col).IsUsed = False
                Else
                    ' Current col is not multiple or window can not fit into next col so last col is current, so exit
                    Exit For
                End If
            End If
            lastCol = col
        Next

        ' Test next rows correct splitting
        For row As Integer = aw.Row + 1 To MaxRow
            ' For each lower row the active window reaches, windows in its column span are pushed
            ' past lastCol only when all of them can go. b marks a row where any of them cannot,
            ' and that row stops the scan.
            If aw.Bottom < Rows(row).Top + MinHeight Then
                Exit For
            Else
                Dim b As Boolean = False
                For col As Integer = aw.Col To lastCol
                    If Cells(row, col).Windows.Count > 1 Then
                        b = True
                        Exit For
                    ElseIf Cells(row, col).IsUsed Then
                        If lastCol >= MaxCol OrElse Cells(row, lastCol + 1).IsUsed OrElse
                             Cells(row, col).Windows(0).Right <= Columns(lastCol + 1).Left + MinWidth Then
                            b = True
                            Exit For
                        End If
                    End If
                Next
                If b Then
                    Exit For
                Else
                    For col As Integer = aw.Col To lastCol
                        If Cells(row, col).IsUsed AndAlso col < MaxCol AndAlso Cells(row, col).Windows(0).Right > Columns(lastCol + 1).Left + MinWidth Then
                            ' Move dw to the right
                            Dim dw As DvWindow = Cells(row, col).Windows(0)
                            dw.Col = lastCol + 1
                            dw.Left = Columns(lastCol + 1).Left
                            dw.Width = dw.Width - (Columns(lastCol + 1).Left - Columns(col).Left)
                            Cells(row, lastCol + 1).IsUsed = True
                            Cells(row, lastCol + 1).Windows.Add(dw)
                            Cells(row, col).Windows.RemoveAt(0)
                            Cells(row, col).IsUsed = False
                        End If
                    Next
                End If
            End If
        Next

        ' For all windows to the left of the active window column
        '   that are overlaping aw, set them right to aw left position - hSpace
        If aw.Col > 0 Then
            ' Trimming goes through the Right setter, so a window that would drop below MinWidth
            ' keeps MinWidth and is moved left instead.
            For Each dw As DvWindow In windows
                If dw IsNot aw AndAlso dw.Col < aw.Col AndAlso dw.Right > Columns(aw.Col).Left Then
                    dw.Right = Columns(aw.Col).Left - hSpace
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds overlapped (+1 or -1) to every cell covered by dw, starting at its own cell. The span
    ''' runs right and down while cells are unused and the window's right or bottom edge reaches the
    ''' column or row start. It is then cut at the first used cell in the lower rows.
    ''' </summary>
    Private Shared Sub SetOverlapped(ByVal dw As DvWindow, ByVal overlapped As Integer)
        ' Compute window borders in layout table (cells)
        Dim row2 As Integer = dw.Row
        Dim col2 As Integer = dw.Col
        ' Compute windows count the dw is overlaps
        For col1 As Integer = dw.Col + 1 To MaxCol
            If Cells(dw.Row, col1).IsUsed OrElse dw.Right < Columns(col1).Left Then
                Exit For
            Else
                col2 = col1
            End If
        Next
        For row1 As Integer = dw.Row + 1 To MaxRow
            If Cells(row1, dw.Col).IsUsed OrElse dw.Bottom < Rows(row1).Top Then
                Exit For
            Else
                row2 = row1
            End If
        Next
        For row1 As Integer = dw.Row + 1 To row2
            For col1 As Integer = dw.Col + 1 To col2
                If Cells(row1, col1).IsUsed Then
                    ' Cols that contains big window and not overlapped (continious sequence is not checked because algorithm assumes it)
                    col2 = col1 - 1
                    Exit For
                End If
            Next
        Next

        ' Process cells covered with dw, set overlapped or set not overlapped (for big dw or decrement the count)
        For row1 As Integer = dw.Row To row2
            For col1 As Integer = dw.Col To col2
                Cells(row1, col1).OverlappedWindowsCount += overlapped
            Next
        Next
    End Sub

    ''' <summary>
    ''' Snaps each window's top-left to its cell start, so the right and bottom edges move with it,
    ''' then counts the cells it covers. Counts start at zero in the fresh cells made by
    ''' FillLayoutTable.
    ''' </summary>
    Private Shared Sub SetTopLeftOverlapped(ByVal windows As List(Of DvWindow))
        For Each dw In windows
            dw.Left = Columns(dw.Col).Left
            dw.Top = Rows(dw.Row).Top
            SetOverlapped(dw, 1)
        Next
    End Sub

    ''' <summary>
    ''' Runs after SetTopLeftOverlapped has counted every window once. A cell is free only when it
    ''' is neither used nor covered.
    ''' </summary>
    Private Shared Sub SplitMultipleWindowsToFreeCells()
        ' If multi-window has empty space around then decrease it and make splitted smaller windows separated on free fields
        For row As Integer = 0 To MaxRow
            For col As Integer = 0 To MaxCol
                If Cells(row, col).Windows.Count >= 2 Then
                    ' If there are some splits, try to find free space

                    ' Find left and right empty cols (not used and not overlapped)
                    Dim freeCols As New List(Of Integer)
                    ' Left candidates are added nearest first, then the right ones, so extra
                    ' windows go to the left side before the right. A cell that is used or covered
                    ' by another window's span ends the scan.
                    For col2 As Integer = col - 1 To 0 Step -1
                        If Cells(row, col2).IsUsed OrElse Cells(row, col2).OverlappedWindowsCount > 0 Then
                            Exit For
                        Else
                            freeCols.Add(col2)
                        End If
                    Next
                    For col2 As Integer = col + 1 To MaxCol
                        If Cells(row, col2).IsUsed OrElse Cells(row, col2).OverlappedWindowsCount > 0 Then
                            Exit For
                        Else
                            freeCols.Add(col2)
                        End If
                    Next

                    ' Try to put window extra into left or right cols
                    For i As Integer = Cells(row, col).Windows.Count - 1 To 1 Step -1
                        If freeCols.Count = 0 Then Exit For
                        Dim col2 As Integer = freeCols(0)
                        freeCols.RemoveAt(0)
                        Dim dw = Cells(row, col).Windows(i)
                        ' SetOverlapped measures the span from the window's current edges, Row and
                        ' Col. The -1 must therefore come before Left and Col change and the +1
                        ' after, or the counts drift.
                        SetOverlapped(dw, -1)
                        dw.Left = Columns(col2).Left
                        dw.Col = col2
                        Cells(row, col2).Windows.Add(dw)
                        Cells(row, col).Windows.RemoveAt(i)
                        ' Marking the new cell used makes later scans in this pass treat it as
                        ' occupied.
                        Cells(row, col2).IsUsed = True
                        SetOverlapped(dw, 1)
                    Next

                    ' Vertical spreading is tried only for windows that found no free column.
                    If Cells(row, col).Windows.Count >= 2 Then
                        ' If still is multi-window then try to put extra windows into top or bottom cells
                        Dim freeRows As New List(Of Integer)
                        For row2 As Integer = row - 1 To 0 Step -1
                            If Cells(row2, col).IsUsed OrElse Cells(row2, col).OverlappedWindowsCount > 0 Then
                                Exit For
                            Else
                                freeRows.Add(row2)
                            End If
                        Next
                        For row2 As Integer = row + 1 To MaxRow
                            If Cells(row2, col).IsUsed OrElse Cells(row2, col).OverlappedWindowsCount > 0 Then
                                Exit For
                            Else
                                freeRows.Add(row2)
                            End If
                        Next

                        ' Try to put window extra into top or bottom rows
                        For i As Integer = Cells(row, col).Windows.Count - 1 To 1 Step -1
                            If freeRows.Count = 0 Then Exit For
                            Dim row2 As Integer = freeRows(0)
                            freeRows.RemoveAt(0)
                            Dim dw = Cells(row, col).Windows(i)
                            SetOverlapped(dw, -1)
                            dw.Top = Rows(row2).Top
                            dw.Row = row2
                            Cells(row2, col).Windows.Add(dw)
                            Cells(row, col).Windows.RemoveAt(i)
                            Cells(row2, col).IsUsed = True
                            SetOverlapped(dw, 1)
                        Next
                    End If
                End If
            Next
        Next
    End Sub

    Private Shared Sub ExpandWindowByActualSize(ByVal dw As DvWindow)
        ' If there are no overlapped windows or things in cells then try to expand window by actual size

        If Cells(dw.Row, dw.Col).Windows.Count > 1 AndAlso dw IsNot Cells(dw.Row, dw.Col).Windows(0) Then
            Exit Sub
        End If
        ' Set default extend to the last cell, include actual window size almost to next free cell
        dw.LastRow = dw.Row
        dw.LastCol = dw.Col

        ' Count big window right, bottom position
        ' width of the big window will be used for testing if the big window can be placed into the next col
        Dim dwRight As Double
        Dim dwBottom As Double

        ' The span uses the furthest right and bottom edges of all windows in the cell. Both
        ' values start at zero.
        For Each wn As DvWindow In Cells(dw.Row, dw.Col).Windows
            dwRight = Math.Max(dwRight, wn.Right)
            dwBottom = Math.Max(dwBottom, wn.Bottom)
        Next

        For c As Integer = dw.Col + 1 To MaxCol
            ' If col is not used and its left beyond of right window border then it can be used as window right column
            If Cells(dw.Row, c).IsUsed OrElse dwRight < Columns(c).Left Then
                Exit For
            Else
                ' Set window last col to current column
                dw.LastCol = c
            End If
        Next

        ' If there are empty rows just below window to the end of window then increase window bottom to the last empty row
        For r As Integer = dw.Row + 1 To MaxRow
            If Cells(r, dw.Col).IsUsed OrElse dwBottom < Rows(r).Top Then
                Exit For
            Else
                dw.LastRow = r
            End If
        Next

        ' Test maximum last col in the next row
        For row As Integer = dw.Row + 1 To dw.LastRow
            For col As Integer = dw.Col + 1 To dw.LastCol
                If Cells(row, col).IsUsed Then
                    ' Cols that contains big window and not overlapped (continious sequence is not checked because algorithm assumes it)
                    dw.LastCol = col - 1
                    Exit For
                End If
            Next
        Next
        ' Mark window cells as used
        For row As Integer = dw.Row To dw.LastRow
            For col As Integer = dw.Col To dw.LastCol
                Cells(row, col).IsUsed = True
            Next
        Next

        For Each wn As DvWindow In Cells(dw.Row, dw.Col).Windows
            wn.LastRow = dw.LastRow
            wn.LastCol = dw.LastCol
        Next
    End Sub

    Private Shared Sub ExpandWindowsByActualSize(ByVal windows As List(Of DvWindow))
        For Each dw As DvWindow In windows
            ExpandWindowByActualSize(dw)
        Next
    End Sub

    ''' <summary>
    ''' Grows each window over neighbouring columns that are free in every row it spans, first to
    ''' the left, then to the right. Only after all windows have grown sideways are they grown up
    ''' and down. Claimed cells are marked used, so windows earlier in the list win contested space.
    ''' </summary>
    Private Shared Sub ExpandWindowsToFreeCells(ByVal windows As List(Of DvWindow))
        Dim rectangle As Double

        ' Expand left
        For Each dw As DvWindow In windows
            For col As Integer = dw.Col - 1 To 0 Step -1
                Dim b = True
                For row As Integer = dw.Row To dw.LastRow
                    If Cells(row, col).IsUsed Then
                        b = False
                        Exit For
                    End If
                Next
                If Not b Then
                    Exit For
                Else
                    For row As Integer = dw.Row To dw.LastRow
                        Cells(row, col).IsUsed = True
                    Next
                    ' Right is derived from Left + Width, so it is saved before Left moves and
                    ' then written back. Without that the window would shift left instead of
                    ' growing.
                    rectangle = dw.Right
                    dw.Left = Columns(col).Left
                    dw.Right = rectangle
                    ' dw has to be listed in the cell at its Row and Col. The loop stops at the
                    ' match, and the window is then listed again under its new top-left cell.
                    For i As Integer = 0 To Cells(dw.Row, dw.Col).Windows.Count
                        If Cells(dw.Row, dw.Col).Windows(i) Is dw Then
                            Cells(dw.Row, dw.Col).Windows.RemoveAt(i)
                            Exit For
                        End If
                    Next
                    dw.Col = col
                    Cells(dw.Row, dw.Col).Windows.Add(dw)
                End If
            Next
            ' Expand right
            For col As Integer = dw.LastCol + 1 To MaxCol
                Dim b = True
                For row As Integer = dw.Row To dw.LastRow
                    If Cells(row, col).IsUsed Then
                        b = False
                        Exit For
                    End If
                Next
                If Not b Then
                    Exit For
                Else
                    For row As Integer = dw.Row To dw.LastRow
                        Cells(row, col).IsUsed = True
                    Next
                    ' Columns(col + 1) exists even for col = MaxCol because of the sentinel entry
                    ' set in FillLayoutTable.
                    dw.Right = Columns(col + 1).Left - hSpace
                    dw.LastCol = col
                End If
            Next
        Next

        ' Expand up
        For Each dw As DvWindow In windows
            For row As Integer = dw.Row - 1 To 0 Step -1
                Dim b = True
                For col As Integer = dw.Col To dw.LastCol
                    If Cells(row, col).IsUsed Then
                        b = False
                        Exit For
                    End If
                Next
                If Not b Then
                    Exit For
                Else
                    For col As Integer = dw.Col To dw.LastCol
                        Cells(row, col).IsUsed = True
                    Next
                    rectangle = dw.Bottom
                    dw.Top = Rows(row).Top
                    dw.Bottom = rectangle
                    For i As Integer = 0 To Cells(dw.Row, dw.Col).Windows.Count
                        If Cells(dw.Row, dw.Col).Windows(i) Is dw Then
                            Cells(dw.Row, dw.Col).Windows.RemoveAt(i)
                            Exit For
                        End If
                    Next
                    dw.Row = row
                    Cells(dw.Row, dw.Col).Windows.Add(dw)
                End If
            Next
            ' Expand down
            For row As Integer = dw.LastRow + 1 To MaxRow
                Dim b = True
                For col As Integer = dw.Col To dw.LastCol
                    If Cells(row, col).IsUsed Then
                        b = False
                        Exit For
                    End If
                Next
                If Not b Then
                    Exit For
                Else
                    For col As Integer = dw.Col To dw.LastCol
                        Cells(row, col).IsUsed = True
                    Next
                    dw.Bottom = Rows(row + 1).Top - vSpace
                    dw.LastRow = row
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Windows alone in their cell are stretched to the end of their span, less one gap. A next
    ''' boundary at 600 with hSpace 1.5 gives Right 598.5. Shared cells are sized later by
    ''' SplitCellMultipleWindows.
    ''' </summary>
    Private Shared Sub SetReadyBottomRights(ByVal windows As List(Of DvWindow))
        For Each dw As DvWindow In windows
            If Cells(dw.Row, dw.Col).Windows.Count <= 1 Then
                ' If for single window set maximum right and bottom position
                dw.Right = Columns(dw.LastCol + 1).Left - hSpace
                dw.Bottom = Rows(dw.LastRow + 1).Top - vSpace
            End If
        Next
    End Sub

    Private Shared Sub SplitCellMultipleWindows()
        ' Split small multi-windows to fit into free cells, each window width and height can not be less than minimum
        Dim row As Integer
        Dim col As Integer
        For row = 0 To MaxRow
            For col = 0 To MaxCol
                Dim count As Integer = Cells(row, col).Windows.Count
                If count >= 2 Then
                    ' First try to increase windows by decreasing empty space around
                    Dim hs As Double = 0, ws As Double = 0
                    For Each dw As DvWindow In Cells(row, col).Windows
                        hs += dw.Height
                        ws += dw.Width
                    Next
                    ' The first window's LastRow and LastCol stand for the whole cell, since
                    ' ExpandWindowByActualSize copied its span to every window in the cell.
                    Dim aw = Cells(row, col).Windows(0)
                    ' For a span from 1 to 601, two windows and hSpace 1.5, (600 - 3) / 2 = 298.5.
                    ' Math.Round rounds that to even, giving 298. The last window's right is then
                    ' stretched to 599.5, so it ends up 299 wide.
                    Dim wc As Double = Math.Round((Columns(aw.LastCol + 1).Left - Columns(col).Left - count * hSpace) / count, 0)
                    Dim hc As Double = Math.Round((Rows(aw.LastRow + 1).Top - Rows(row).Top - count * vSpace) / count, 0)
                    ' The summed widths may exceed the span by up to MinWidth. The last window's
                    ' Right is then pulled back, and the Right setter keeps that window at least
                    ' MinWidth wide.
                    If ws < Columns(aw.LastCol + 1).Left - Columns(col).Left + MinWidth Then
                        ' Place windows horizontally and set overlapped
                        Dim left As Double = Columns(col).Left
                        Dim bottom As Double = Rows(aw.LastRow + 1).Top - vSpace
                        For Each dw In Cells(row, col).Windows
                            dw.Bottom = bottom
                            dw.Left = left
                            left += dw.Width + hSpace
                        Next
                        Cells(row, col).Windows(count - 1).Right = Columns(aw.LastCol + 1).Left - hSpace
                    ElseIf hs < Rows(aw.LastRow + 1).Top - Rows(row).Top + MinHeight Then
                        ' Place windows vertically and set overlapped
                        Dim top As Double = Rows(row).Top
                        Dim right As Double = Columns(aw.LastCol + 1).Left - hSpace
                        For Each dw In Cells(row, col).Windows
                            dw.Right = right
                            dw.Top = top
                            top += dw.Height + vSpace
                        Next
                        Cells(row, col).Windows(count - 1).Bottom = Rows(aw.LastRow + 1).Top - vSpace
                    ElseIf wc > MinWidth Then
                        ' Place windows horizontally and set overlapped
                        Dim left As Double = Columns(col).Left
                        Dim bottom As Double = Rows(aw.LastRow + 1).Top - vSpace
                        For Each dw In Cells(row, col).Windows
                            dw.Bottom = bottom
                            dw.Left = left
                            dw.Width = wc
                            left += dw.Width + hSpace
                        Next
                        Cells(row, col).Windows(count - 1).Right = Columns(aw.LastCol + 1).Left - hSpace
                    ElseIf hc > MinHeight Then
                        ' Place windows vertically and set overlapped
                        Dim top As Double = Rows(row).Top
                        Dim right As Double = Columns(aw.LastCol + 1).Left - hSpace
                        For Each dw In Cells(row, col).Windows
                            dw.Right = right
                            dw.Top = top
                            dw.Height = hc
                            top += dw.Height + vSpace
                        Next
                        Cells(row, col).Windows(count - 1).Bottom = Rows(aw.LastRow + 1).Top - vSpace
                    Else
                        ' Place windows horizontally and set overlapped
                        Dim left As Double = Columns(col).Left
                        Dim bottom As Double = Rows(aw.LastRow + 1).Top - vSpace
                        For Each dw In Cells(row, col).Windows
                            dw.Bottom = bottom
                            dw.Left = left
                            dw.Width = MinWidth
                            ' This is the fallback when even equal shares would fall below the
                            ' minimum. Each window gets MinWidth and starts 15 + hSpace after the
                            ' previous one, so they overlap like a cascade. Three windows at
                            ' column start 1 sit at 1, 17.5 and 34.
                            left += 15 + hSpace
                        Next
                    End If
                End If
            Next
        Next
    End Sub

    ' Public methods

    Friend Shared Sub ArrangeWindows(ByVal wb As Workbook, ByVal wn As Window)
        Dim app As Application = wb.Application
        Dim oldEnableEvents As Boolean = app.EnableEvents
        Dim updated As Boolean = False

        Try
            Dim windows As List(Of DvWindow) = GetWindows(wb)
            AdjustMultipleWindows(windows, wn.WindowNumber)

            ' Update windows
            For Each dw As DvWindow In windows
                If dw.UpdateWindow Then
                    updated = True
                End If
            Next
        Catch ex As System.Runtime.InteropServices.COMException
            ' Продолжаем
        Catch ex As System.ComponentModel.Win32Exception
            ' Продолжаем
        Finally
            ' Events and screen updating are restored only when some window changed, because only
            ' UpdateWindow turns them off. EnableEvents is set back only if it was on before. COM
            ' and Win32 errors above end the run and keep whatever windows were already written.
            If updated Then
                If oldEnableEvents Then app.EnableEvents = oldEnableEvents
                app.ScreenUpdatingLogged("DvWindowManager.ArrangeWindows", True)
            End If
        End Try
    End Sub

    ''' <summary>Size down windows if App is reducing</summary>
    Friend Shared Sub ResizeAppWindows(ByVal app As Application)
        ' There is nothing to scale against until AdjustMultipleWindows has stored a usable size.
        ' This check also keeps the factors below from dividing by zero.
        If UsableHeight = 0 OrElse UsableWidth = 0 Then Return
        Dim oldEnableEvents As Boolean = app.EnableEvents
        Dim updated As Boolean = False
        Try
            ' The factors compare the new usable area with the one stored by the last arrangement;
            ' 800 after 1000 gives 0.8.
            Dim hFactor As Double = app.AppUsableHeight / UsableHeight
            Dim wFactor As Double = app.AppUsableWidth / UsableWidth
            UsableHeight = app.AppUsableHeight
            UsableWidth = app.AppUsableWidth
            Dim windows As List(Of DvWindow)
            For Each wb As Workbook In app.Workbooks
                ' Workbooks with a single window keep their layout.
                If wb.Windows.Count <> 1 Then
                    windows = GetWindows(wb)
                    For Each dv As DvWindow In windows
                        ' Hidden windows keep their geometry.
                        If dv.Window.Visible Then

                            ' Adjusting windows width, height, left and top

                            ' Adjust older width
                            If wFactor <> 1 Then
                                If dv.Width * wFactor < MinWidth Then
                                    ' Change width not less than minimum
                                    dv.Width = MinWidth
                                Else
                                    ' Keep right side position unchanged
                                    dv.Width = Math.Round((dv.Left + dv.Width + hSpace) * wFactor, 0) - hSpace - If(dv.Left > UsableLeft, Math.Round(dv.Left * wFactor, 0), dv.Left)
                                End If
                            End If

                            ' Adjust olders height
                            If hFactor <> 1 Then
                                If dv.Height * hFactor < MinHeight Then
                                    ' Change height not less than minimum
                                    dv.Height = MinHeight
                                Else
                                    ' Keep bottom side unchanged
                                    dv.Height = Math.Round((dv.Top + dv.Height + vSpace) * hFactor, 0) - vSpace - If(dv.Top > UsableTop, Math.Round(dv.Top * hFactor, 0), dv.Top)
                                End If
                            End If

                            ' Measure left and top

                            ' Adjusting left
                            If dv.Left <> UsableLeft AndAlso wFactor <> 1 Then
                                ' A window at the usable left edge is not scaled, matching the If
                                ' in the width formula, so it stays pinned to that edge.
                                dv.Left = Math.Round(dv.Left * wFactor, 0)
                            End If
                            ' Adjusting top - if top is not 1 then multiply to factor 
                            If dv.Top <> UsableTop AndAlso hFactor <> 1 Then
                                dv.Top = Math.Round(dv.Top * hFactor, 0)
                            End If

                            ' Fitting window size to visible screen
                            AdjustSize(dv)

                            ' Update windows
                            If dv.UpdateWindow Then
                                updated = True
                            End If
                        End If
                    Next
                End If
            Next
        Finally
            If updated Then
                If oldEnableEvents Then app.EnableEvents = oldEnableEvents
                app.ScreenUpdatingLogged("ResizeAppWindows.AppWindowMoveSize", True)
            End If
        End Try
    End Sub

    ''' <summary>Распределяет окна приложения по таблице, если найдены окна строки или столбцы то пытаемся их расширить</summary>
    ''' <remarks></remarks>
    Private Shared Sub AdjustMultipleWindows(ByVal windows As List(Of DvWindow), ByVal activeWindowNumber As Integer)
        ' Nothing is arranged for an empty list, since later steps index windows(0). The step
        ' order below matters. Boundaries are adjusted before any window is snapped, and overlap
        ' counts must exist before SplitMultipleWindowsToFreeCells reads them. Spans from
        ' ExpandWindowsByActualSize feed the later expansion and sizing.
        If windows.Count = 0 Then Return

        ' Инициализация допустимой границы для окон
        Dim app As Application = windows(0).Window.Application
        UsableHeight = app.AppUsableHeight
        UsableWidth = app.AppUsableWidth

        ' Инициализация обрабатываемых перед расстановкой окон
        Dim aw As DvWindow = windows(0)
        PrepareWindows(windows, activeWindowNumber, aw)

        ' Инициализация таблицы окон
        ReDim Cells(windows.Count - 1, windows.Count - 1)
        ReDim Rows(windows.Count)
        ReDim Columns(windows.Count)

        ' Вычисление структуры стоблцов и строк
        MaxCol = 0
        MaxRow = 0

        ' Записать окна по строкам и столбцам в таблицу
        FillLayoutTable(windows)

        ' Если Активное окно увеличивается в таблице то уменьшаем его предыдущую строку или столбец в зависимости от перемещения 
        ' либо заполняем пустые столбцы не уменьшая окна (так как окно перемещения окна привело к уменьшению размера таблицы)
        ProcessActiveWindowMove(aw)

        ' Try keep active window position
        TryPreserveActiveWindowPosition(aw)

        ' Если активное окно увеличивается в таблице то у окон что находятся сверху и слева от активного окна уменьшаем правую и нижнюю его границу
        ProcessActiveWindowResize(aw, windows)

        ' Set window top-left overlapped
        SetTopLeftOverlapped(windows)

        ' Если группа окон активной ячейки изменилась то пробуем расширить их в соответствующем направлении
        ' Разделяем окна ячейки на отдельные если это возможно, давая больший размер каждому, таким образов делая оставшиеся окна незаполненные ячейки
        SplitMultipleWindowsToFreeCells()

        ' Увеличиваем все окна до размеров окон ограниченных следующей строкой и следующим столбцом
        ExpandWindowsByActualSize(windows)

        ' Увеличение окон до свободной ячейки
        ' Setting in the all windows left and top position to left and top windows edges
        ExpandWindowsToFreeCells(windows)

        ' Set windows biggest right and bottom position according to free or full cells
        SetReadyBottomRights(windows)

        ' Split cell multiple windows for parts of big window to increase whole group window size as possible
        SplitCellMultipleWindows()

    End Sub

    ''' <summary>Adds new window to the workbook window at the side</summary>
    ''' <remarks></remarks>
    Friend Shared Sub AddWindow(ByVal wb As Workbook, ByVal curWindow As Window, ByVal newWindow As Window, ByVal side As WindowSide)
        ' Do not move small windows to new position, they placed in the arrange windows, but resize it to the new place only
        Dim width As Double = curWindow.Width
        ' Splits curWindow in two along the chosen side and places newWindow in the freed half.
        ' Other windows are left for ArrangeWindows.
        Dim height As Double = curWindow.Height

        Select Case side ' place new window to proper place
            Case WindowSide.Right
                ' Optimize new window rectangle
                newWindow.Top = curWindow.Top
                newWindow.Height = curWindow.Height
                ' ⇒ Adjust new window rectangle size proportionally 1/2 and to right at least minimal
                If width < MinWidth * 2 + hSpace Then
                    ' A window narrower than two minimum widths plus a gap (115.5 by default) is
                    ' widened to that first, so both halves can reach MinWidth.
                    width = MinWidth * 2 + hSpace
                End If
                ' Optimize current resized window rectangle - adjust it size proportionally 1/2 and to left at least minimal
                curWindow.Width = (width - hSpace) / 2
                ' The new window gets (width + hSpace) / 2. Width 300 with hSpace 1.5 gives the
                ' current window 149.25 and the new one 150.75.
                newWindow.Width = width - (width - hSpace) / 2
                newWindow.Left = curWindow.Left + curWindow.Width + hSpace
            Case WindowSide.Left
                ' ⇒ Optimize new window rectangle
                newWindow.Top = curWindow.Top
                newWindow.Height = curWindow.Height
                newWindow.Left = curWindow.Left
                ' ⇒ Adjust new window rectangle size proportionally 1/2 and to left at least minimal
                If width < MinWidth * 2 + hSpace Then
                    width = MinWidth * 2 + hSpace
                End If
                ' Optimize current resized window rectangle - adjust it size proportionally 1/2 and to right at least minimal
                newWindow.Width = width - (width - hSpace) / 2
                curWindow.Width = (width - hSpace) / 2
                ' The new window takes the current window's left, and the current window moves
                ' right past it.
                curWindow.Left = newWindow.Left + newWindow.Width + hSpace

            Case WindowSide.Top
                ' ⇒ Optimize new window rectangle
                newWindow.Left = curWindow.Left
                newWindow.Width = curWindow.Width
                newWindow.Top = curWindow.Top
                ' ⇒ Adjust new window rectangle size proportionally 1/2 and to top at least minimal
                If height < MinHeight * 2 + hSpace Then
                    height = MinHeight * 2 + vSpace
                End If
                ' Optimize current resized window rectangle - adjust it size proportionally 1/2 and to bottom at least minimal
                newWindow.Height = height - (height - vSpace) / 2
                curWindow.Height = (height - vSpace) / 2
                curWindow.Top = newWindow.Top + newWindow.Height + vSpace

            Case WindowSide.Bottom
                ' ⇒ Optimize new window rectangle
                newWindow.Left = curWindow.Left
                newWindow.Width = curWindow.Width
                ' ⇒ Adjust new window rectangle size proportionally 1/2 and to bottom at least minimal
                If height < MinHeight * 2 + hSpace Then
                    height = MinHeight * 2 + vSpace
                End If
                ' Optimize current resized window rectangle - adjust it size proportionally 1/2 and to top at least minimal
                newWindow.Height = height - (height - vSpace) / 2
                curWindow.Height = (height - vSpace) / 2
                newWindow.Top = curWindow.Top + curWindow.Height + vSpace
        End Select
    End Sub

    Private Shared DebugFixed As Boolean
    ''' <summary>
    ''' Does its work at most once per process, and only while the switch is enabled.
    ''' </summary>
    Friend Shared Sub FixDebug()
        If Not DebugFixed AndAlso DebugWindowArrange.Enabled Then
            DebugFixed = True
            GetLogFilesize()
        End If
    End Sub
    ''' <summary>
    ''' Returns the size in bytes of the log file beside the assembly, or -1 when that file does not
    ''' exist.
    ''' </summary>
    Private Shared Function GetLogFilesize() As Long
        Dim folderPath As String = System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath)
        Dim logFileName As String = folderPath + "\" + "SaveToDB.log"
        Dim result As Long
        If System.IO.File.Exists(logFileName) Then
            result = New System.IO.FileInfo(logFileName).Length
        Else
            result = -1
        End If
        Return result
    End Function

#Region " Пригодные процедуры "

#Region " Тестирование"

#Region " Отладка"

    ''' <summary>
    ''' Calls to these methods are removed from builds compiled without the DEBUG symbol.
    ''' </summary>
    <Diagnostics.Conditional("DEBUG")>
    Private Shared Sub WriteDebugCells()
        If DebugWindowArrange.Enabled Then
            With New System.Text.StringBuilder
                .AppendLine("Window Cells")
                .Append("       ")
                For c As Integer = 0 To MaxCol
                    .AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0,-7}", Columns(c).Left)
                Next
                .AppendLine()
                For r As Integer = 0 To MaxRow
                    .AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0,-7}", Rows(r).Top)
                    For c As Integer = 0 To MaxCol
                        For Each win As DvWindow In Cells(r, c).Windows
                            .AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0}", win.WindowNumber)
                        Next
                        ' Pads each cell to seven characters; Substring needs at most seven
                        ' windows in one cell.
                        .Append("       ".Substring(0, 7 - Cells(r, c).Windows.Count))
                    Next
                    .AppendLine()
                Next
            End With
        End If
    End Sub

    <Diagnostics.Conditional("DEBUG")>
    Private Shared Sub WriteDebugWindowSizes(ByVal windows As List(Of DvWindow), ByVal caption As String)
        If DebugWindowArrange.Enabled Then
            For Each dw In windows
            Next
        End If
    End Sub

    <Diagnostics.Conditional("DEBUG")>
    Private Shared Sub WriteDebugWindowSize(ByVal dw As DvWindow)
    End Sub

    <Diagnostics.Conditional("DEBUG")>
    Private Shared Sub WriteDebugRealWindowSizes(ByVal wb As Workbook, ByVal caption As String)
        If DebugWindowArrange.Enabled Then
            For Each wn As Window In wb.Windows
            Next
        End If
    End Sub

    <Diagnostics.Conditional("DEBUG")>
    Private Shared Sub WriteDebugRealWindowSize(ByVal wn As Window)
    End Sub

#End Region

#End Region

#Region " Поля класса"

    ''' <summary>
    ''' A working copy of one window's geometry and grid position. The Source values hold what was
    ''' last written to the real window, so UpdateWindow writes only what changed.
    ''' </summary>
    Private Class DvWindow
        ' Window

        ''' <summary>Hold window object</summary>
        ''' <remarks></remarks>
        Friend Property Window() As Window
        ''' <summary>Shows active window is</summary>
        ''' <remarks></remarks>
        Friend Property IsActiveWindow As Boolean
        ''' <summary>Hold window number from the wn.WindowNumber</summary>
        ''' <remarks></remarks>
        Friend Property WindowNumber() As Integer
        ''' <summary>Hold window state from the wn.WindowState</summary>
        ''' <remarks></remarks>
        Friend Property WindowState() As XlWindowState
        ''' <summary>Hold window visibility from the wn.Visible</summary>
        ''' <remarks></remarks>
        Friend Property Visible() As Boolean


        ' Current position and size of the window

        ''' <summary>Active window left popsition may be evaluated, maximized (different from moving by click)</summary>
        ''' <remarks></remarks>
        Friend Property Left() As Double

        ''' <summary>Active window top popsition may be evaluated, maximized (different from moving by click)</summary>
        ''' <remarks></remarks>
        Friend Property Top() As Double

        ''' <summary>Active window height may be evaluated, maximized (double click when near top</summary>
        ''' <remarks></remarks>
        Friend Property Height() As Double

        ''' <summary>Active window width may be evaluated, maximized (double click when near top</summary>
        ''' <remarks></remarks>
        Friend Property Width() As Double

        ' Original position and size of the window

        ''' <summary>Hold window original left popsition as it was before the AdjustWindow procedure performed</summary>
        ''' <remarks></remarks>
        Private Property SourceLeft() As Double

        ''' <summary>Hold window original top popsition as it was before the AdjustWindow procedure performed</summary>
        ''' <remarks></remarks>
        Private Property SourceTop() As Double

        ''' <summary>Hold window original height as it was before the AdjustWindow procedure performed</summary>
        ''' <remarks></remarks>
        Private Property SourceHeight() As Double

        ''' <summary>Hold window original width as it was before the AdjustWindow procedure performed</summary>
        ''' <remarks></remarks>
        Private Property SourceWidth() As Double

        ' Displayed window rectangle

        ''' <summary>Window right position</summary>
        ''' <remarks>Is calculatesd from Left and Width</remarks>
        Friend Property Right() As Double
            Get
                Return Left + Width
            End Get
            Set(ByVal value As Double)
                ' Right keeps Left and changes Width. Below MinWidth the width is clamped and Left
                ' moves instead, so the right edge still lands on value. For example, Left 100
                ' with Right set to 130 gives Width 57 and Left 73.
                Width = value - Left
                If Width < MinWidth Then
                    Width = MinWidth
                    Left = value - Width
                End If
            End Set
        End Property

        ''' <summary>Window bottom position</summary>
        ''' <remarks>Is calculated from Top and Height</remarks>
        Friend Property Bottom() As Double
            Get
                Return Top + Height
            End Get
            Set(ByVal value As Double)
                ' Bottom works the same way. Top 100 with Bottom set to 150 gives Height 97.5 and
                ' Top 52.5.
                Height = value - Top
                If Height < MinHeight Then
                    Height = MinHeight
                    Top = value - Height
                End If
            End Set
        End Property


        ' Cells layout indexes

        ''' <summary>When evaluated displays active window row in rows (vertical positions) table, may be evaluated with max row get if the window is underlaying or overlapping or with other max row</summary>
        ''' <remarks></remarks>
        Friend Property Row As Integer

        ''' <summary>When evaluated displays active window column in columns (horizontal positions) table, may be evaluated with max column get if the window is underlaying or overlapping or with other max column</summary>
        ''' <remarks></remarks>
        Friend Property Col As Integer

        ''' <summary>When active window evaluated, displays active window last row in rows table, get if the window is underlaying or overlapping or have other free right</summary>
        ''' <remarks></remarks>
        Friend Property LastRow As Integer

        ''' <summary>When active window evaluated, displays active window last column in columns table, get if the window is underlaying or overlapping or have other free botton</summary>
        ''' <remarks></remarks>
        Friend Property LastCol As Integer

        Private Shared EventsDisabled As Boolean = False
        Public Sub New(ByVal wn As Window)
            Me.Window = wn
            Me.WindowNumber = wn.WindowNumber
            Me.WindowState = wn.WindowState
            Me.Visible = wn.Visible
            Me.Left = wn.Left
            Me.Top = wn.Top
            Me.Height = wn.Height
            Me.Width = wn.Width
            SourceLeft = Me.Left
            SourceTop = Me.Top
            SourceHeight = Me.Height
            SourceWidth = Me.Width
            ' EventsDisabled is shared by all instances, and every constructor clears it, so
            ' building a fresh list re-arms the one-time switch-off in UpdateWindow.
            EventsDisabled = False
        End Sub

        ''' <summary>
        ''' Writes the computed geometry to the real window only when it differs from the last
        ''' written values. Returns True when it wrote anything, and callers use that to decide
        ''' whether events and screen updating must be turned back on.
        ''' </summary>
        Public Function UpdateWindow() As Boolean

            ' Set new window space if it is changed
            ' Change window size in two phases: if start less move left or top before change its size else increase some dimention after to prevent from overlapping adjacent windows
            If SourceLeft = Me.Left AndAlso SourceTop = Me.Top AndAlso SourceHeight = Me.Height AndAlso SourceWidth = Me.Width Then
                Return False
            End If

            ' Save events state if it should be changed
            If Not EventsDisabled Then
                EventsDisabled = True
                Dim app As Application = Me.Window.Application
                app.EnableEvents = False
                app.ScreenUpdatingLogged("DvWindow.UpdateWindow", False)
            End If

            ' If workbook window is maximized as from the Chart then he cannot change size
            If Me.Window.WindowState <> XlWindowState.xlNormal Then Me.Window.WindowState = XlWindowState.xlNormal

            ' Change size first then move left first
            Try
                If Me.Left <= SourceLeft Then
                    ' If new Left is less then change popsition first and then size
                    ' Phase 1: If the window is moved if  SourceLeft <> Left, increase or decrease to left must be done first
                    If SourceLeft <> Me.Left Then Me.Window.Left = Me.Left
                    ' Phase 2: due change of the Left position for moving no change Width, but if size is changed increase to the ned of size, maybe after right side to prevent from windows overlapping
                    If SourceWidth <> Me.Width Then Me.Window.Width = Me.Width
                Else
                    ' If new Left is more then change size first and then position
                    ' Phase 1: due change of the Left position for moving no change Width, but if size is changed increase to the ned of size, maybe left side is changed to right to prevent from windows overlapping
                    If SourceWidth <> Me.Width Then Me.Window.Width = Me.Width
                    ' Phase 2: If the window is moved if  SourceLeft <> Left, increase or decrease to left must be done first
                    If SourceLeft <> Me.Left Then Me.Window.Left = Me.Left
                End If
            Catch ex As System.Runtime.InteropServices.COMException
                ' If window position cannot be set to out of screen then just ignore this property setting
            End Try


            Try
                If Me.Top <= SourceTop Then
                    ' If new Top is less then change popsition first and then size
                    ' Phase 3: If the window is moved if  SourceTop <> Top, increase or decrease to top must be done first
                    If SourceTop <> Me.Top Then Me.Window.Top = Me.Top
                    ' Phase 4: due change of the Top position for moving no change Height, but if size is changed increase to the ned of size, maybe after bottom side to prevent from windows overlapping
                    If SourceHeight <> Me.Height Then Me.Window.Height = Me.Height
                Else
                    ' If new Top is more then change size first and then position
                    ' Phase 3: due change of the Top position for moving no change Height, but if size is changed increase to the ned of size, maybe top side is changed to bottom to prevent from windows overlapping
                    If SourceHeight <> Me.Height Then Me.Window.Height = Me.Height
                    ' Phase 4: If the window is moved if  SourceTop <> Top, increase or decrease to top must be done first
                    If SourceTop <> Me.Top Then Me.Window.Top = Me.Top
                End If
            Catch ex As System.Runtime.InteropServices.COMException
                ' If window position cannot be set to out of screen then just ignore this property setting
            End Try

            ' Save changed size or position
            SourceLeft = Me.Left
            SourceTop = Me.Top
            SourceHeight = Me.Height
            SourceWidth = Me.Width
            Return True
        End Function
    End Class

    ' Sorting attributes for sorting of the window list

    Private Class DvWindowTopLeftComparer : Inherits Comparer(Of DvWindow)
        ''' <summary>
        ''' Tops within MinHeight + vSpace of each other count as one band and are then ordered by
        ''' left, with a tolerance of MinWidth + hSpace. Tops 10 and 100 are one band because 10 +
        ''' 99 is not below 100. Among near-equal windows the active one is placed first.
        ''' </summary>
        Public Overrides Function Compare(ByVal x As DvWindow, ByVal y As DvWindow) As Integer
            ' Sort by vertical and then top window is top whereas neigthbour window is left
            If x.WindowNumber = y.WindowNumber Then
                Return 0 ' x is equal y
            ElseIf x.Top + MinHeight + vSpace < y.Top Then
                Return -1 ' x is before y
            ElseIf y.Top + MinHeight + vSpace < x.Top Then
                Return 1 ' x is after y
            ElseIf x.Left + MinWidth + hSpace < y.Left Then
                Return -1 ' x is before y
            ElseIf y.Left + MinWidth + hSpace < x.Left Then
                Return 1 ' x is after y
            ElseIf x.IsActiveWindow Then
                Return -1 ' x is before y
            ElseIf y.IsActiveWindow Then
                Return 1 ' x is after y
            Else
                Return 0 ' x is equal y
            End If
        End Function
    End Class

    Private Class DvWindowLeftTopComparer : Inherits Comparer(Of DvWindow)
        ''' <summary>
        ''' Uses the same tolerances with left compared before top. FillLayoutTable fills cells in
        ''' this order, so it decides which window becomes Windows(0) of each cell.
        ''' </summary>
        Public Overrides Function Compare(ByVal x As DvWindow, ByVal y As DvWindow) As Integer
            ' Sort by horizontal and then left window is leftest whereas neigthbour window is top
            If x.WindowNumber = y.WindowNumber Then
                Return 0 ' x is equal y
            ElseIf x.Left + MinWidth + hSpace < y.Left Then
                Return -1 ' x is before y
            ElseIf y.Left + MinWidth + hSpace < x.Left Then
                Return 1 ' x is after y
            ElseIf x.Top + MinHeight + vSpace < y.Top Then
                Return -1 ' x is before y
            ElseIf y.Top + MinHeight + vSpace < x.Top Then
                Return 1 ' x is after y
            ElseIf x.IsActiveWindow Then
                Return -1 ' x is before y
            ElseIf y.IsActiveWindow Then
                Return 1 ' x is after y
            Else
                Return 0 ' x is equal y
            End If
        End Function
    End Class

    ' Window arrangement map classes

    ''' <summary>This structure supports map of the workbook windows, that window left position</summary>
    ''' <remarks>List contains windows arranged by v and then by h minimum constraints</remarks>
    Private Class TableCell
        ''' <summary>Contains windows that layouted into cell changed row or column</summary>
        Friend Property Windows() As New List(Of DvWindow)

        ' Cell used status

        ''' <summary>Status cell used by big window  if not empty and not containing big window or not overlapped by big windows border (continious sequence is not checked because algorithm calculated)</summary>
        Friend Property IsUsed As Boolean

        ' Cell overlapping flowhandling

        ''' <summary>Calculated overlapped windows count</summary>
        ''' <remarks></remarks>
        Friend Property OverlappedWindowsCount As Integer

        ' Cell keep windows default size and position flag

        ''' <summary>Keep windows flag of the active window cell</summary>
        ''' <remarks></remarks>
        Friend Property KeepWindows As Boolean
    End Class
    ''' <summary>
    ''' Start position of one row. Rows holds one entry per row plus a sentinel, and Columns does
    ''' the same for columns.
    ''' </summary>
    Private Structure TableRow
        Friend Top As Double
    End Structure
    Private Structure TableColumn
        Friend Left As Double
    End Structure

#End Region

#End Region

End Class
End Namespace
