' Keeps the TableViews ribbon controls in step with the tables and pivot tables of the active
' worksheet. UpdateRibbon(ws) picks one table or pivot as MyRibbon.LastListObject, enables the
' table controls and fills the view dropdown from DvApp. RibbonTurnOff clears that choice and
' disables the controls. The shared RibbonState records the last outcome, so turning off does work
' only on a real state change and selection changes can skip refreshes that would change nothing.
' Startup must set MyRibbon before any other member is used.
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Namespace TableViews.DvExcelEvents
Public NotInheritable Class DvRibbonUpdate
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Set once by Startup; every member reads the ribbon through this field.
    ''' </summary>
    Private Shared MyRibbon As RibbonTableViews

    ''' <summary>
    ''' The field starts as Active, so the first turn-off always counts as a state change.
    ''' </summary>
    Private Shared RibbonState As RibbonStates = RibbonStates.Active

    Friend Shared ReadOnly Property Application As Excel.Application
        Get
            ' This throws if Startup has not run yet.
            Return MyRibbon.Application
        End Get
    End Property

    Friend Shared Sub Startup(ribbon As RibbonTableViews)
        MyRibbon = ribbon
    End Sub

    Friend Shared Sub ReloadOptions()
        DvOptions.ExcelVersion = MyRibbon.Application.Version

        With MyRibbon
            ' The data-tab group is also shown, even with its option off, when the ribbon's
            ' IsTableViews() returns True.
            .GroupData.Visible = DvOptions.ShowGroupAtDataTab OrElse .IsTableViews()
            .GroupView.Visible = DvOptions.ShowGroupAtViewTab
            .GroupDesign.Visible = DvOptions.ShowGroupAtDesignTab

            ' The option check boxes show the stored options.
            .CheckBoxShowTableViewsAtDataTab.Pressed = DvOptions.ShowGroupAtDataTab
            .CheckBoxShowTableViewsAtViewTab.Pressed = DvOptions.ShowGroupAtViewTab
            .CheckBoxShowTableViewsAtDesignTab.Pressed = DvOptions.ShowGroupAtDesignTab
            .CheckBoxShowTableViewsUrlMenu.Pressed = DvOptions.ShowUrlMenu
            .CheckBoxShowTableViewsContextMenu.Pressed = DvOptions.ShowContextMenu
            .CheckBoxAutoActivateTableRelatedWindows.Pressed = DvOptions.AutoActivateTableRelatedWindows
            .CheckBoxAutoArrangeWindows.Pressed = DvOptions.AutoArrangeWindows
            .CheckBoxAutoHideTaskbarMdiWindows.Pressed = DvOptions.AutoHideTaskbarMdiWindows
            .CheckBoxDoubleClickCalendar.Pressed = DvOptions.ShowDoubleClickCalendar
            .CheckBoxAutoFilterRow.Pressed = DvOptions.AutoFilterRow
            .CheckBoxAutoOpenLastFile.Pressed = DvOptions.AutoOpenLastFile
        End With
    End Sub

    Friend Shared Sub UpdateRibbonOnSelectionChange(ws As Excel.Worksheet, target As Excel.Range)


        Dim LtObj As Excel.ListObject = Nothing
        ' If reading the selection's ListObject fails with a COM error, the ribbon is left
        ' unchanged.
        Try
            LtObj = target.ListObject
        Catch ex As COMException
            Return
        End Try

        If LtObj IsNot Nothing Then
            ' Inside a table, the ribbon refreshes only when nothing is remembered, when the
            ' remembered object has no ListObject (it was a pivot), or when the table name
            ' differs. Moving within the same table does nothing.
            If (MyRibbon.LastListObject Is Nothing) OrElse
                    (MyRibbon.LastListObject.ListObject Is Nothing) OrElse
                    (LtObj.Name <> MyRibbon.LastListObject.Name) Then

                UpdateRibbon(ws)
            End If

        Else
            ' Outside tables, the counts of tables and pivots decide whether the pivot search
            ' below is needed at all.
            Dim LoCount As Integer = ws.ListObjects.Count

            Dim PvtCount As Integer = 0
            Dim pvts As Excel.PivotTables = Nothing
            Try
                ' Sheets whose PivotTables call fails are treated as having no pivots.
                pvts = CType(ws.PivotTables(), Excel.PivotTables)
            Catch ex As COMException
            End Try

            If pvts IsNot Nothing Then
                PvtCount = pvts.Count
            End If

            ' With one object on the sheet and the state Active, the ribbon keeps pointing at that
            ' single table or pivot even when the selection lies outside it. Several tables and no
            ' pivot, with something remembered, turns the ribbon off.
            If (LoCount = 0) AndAlso (PvtCount = 0) Then
                Return

            ElseIf LoCount + PvtCount = 1 Then
                ' Als er 1 listobject is, dan zit de macro al in de meldingszone
                If RibbonState = RibbonStates.Active Then
                    Return
                End If

            ElseIf (PvtCount = 0) AndAlso (MyRibbon.LastListObject IsNot Nothing) Then
                RibbonTurnOff(ws)
                Return
            End If

            ' controleer als de geselecteerde rng in de tabelrange van een pivot zit
            Dim app As Excel.Application = target.Application
            Dim Pvt As Excel.PivotTable = Nothing
            If pvts IsNot Nothing Then
                ' The first pivot whose TableRange2 (which includes its page fields) overlaps the
                ' selection wins.
                For Each pivot As Excel.PivotTable In pvts
                    If app.Intersect(target, pivot.TableRange2) IsNot Nothing Then
                        Pvt = pivot
                        Exit For
                    End If
                Next
            End If

            ' If the selection is off every pivot, the ribbon turns off only when something is
            ' still remembered. On a pivot, it refreshes when nothing is remembered, when a table
            ' is remembered, or when a different pivot name is remembered.
            If Pvt Is Nothing Then
                If MyRibbon.LastListObject IsNot Nothing Then
                    RibbonTurnOff(ws)
                    Return
                End If
            ElseIf MyRibbon.LastListObject Is Nothing Then
                UpdateRibbon(ws)
            ElseIf MyRibbon.LastListObject.PivotTable Is Nothing Then
                UpdateRibbon(ws)
            ElseIf Pvt.Name <> MyRibbon.LastListObject.Name Then
                UpdateRibbon(ws)
            End If

        End If

    End Sub

    Private Shared Sub RibbonTurnOff(ws As Excel.Worksheet)
        ' Disabled means no worksheet is active and Inactive means a worksheet without a chosen
        ' table. Only a change between these states clears the controls, so repeated calls cost
        ' nothing.
        Dim s As RibbonStates = If(ws Is Nothing, RibbonStates.Disabled, RibbonStates.Inactive)

        If RibbonState <> s Then
            RibbonState = s

            MyRibbon.LastListObject = Nothing

            With MyRibbon
                .DropDownTableView.Items.Clear()
                .LabelTableView.Enabled = False
                .DropDownTableView.Enabled = False
                .ButtonSave.Enabled = False
                .ButtonShowAll.Enabled = False
                ' Copy-and-insert stays enabled as long as a worksheet is present.
                .ButtonCopyAndInsertRows.Enabled = ws IsNot Nothing
                .Invalidate()
            End With

        End If


    End Sub

    ''' <summary>
    ''' Ribbon uitzetten: meldingszone is gesloten.
    ''' </summary>
    Friend Shared Sub DeactivateRibbon()
        With MyRibbon
            .ButtonTableViewsDialog.Enabled = False
            .ButtonOrganizeTableViews.Enabled = False
        End With

        ' Setting Active first guarantees that RibbonTurnOff, reached through
        ' UpdateRibbon(Nothing), sees a change to Disabled and really clears the controls.
        RibbonState = RibbonStates.Active

        UpdateRibbon(Nothing)
    End Sub


    ''' <summary>
    ''' Ribbon aanzetten: meldingszone is geopend.
    ''' </summary>
    Friend Shared Sub UpdateRibbon()
        With MyRibbon
            .ButtonTableViewsDialog.Enabled = True
            .ButtonOrganizeTableViews.Enabled = True
        End With

        Dim ws As Excel.Worksheet = Nothing
        Dim WsObj As Object = MyRibbon.Application.ActiveSheet
        ' A chart sheet or no sheet at all leaves ws as Nothing, which turns the ribbon off as
        ' Disabled.
        If WsObj IsNot Nothing AndAlso
            Galtario.ExcelCore.ExcelFunctions.GetSheetType(WsObj) = Excel.XlSheetType.xlWorksheet Then

            ws = CType(WsObj, Excel.Worksheet)
        End If

        UpdateRibbon(ws)
    End Sub



    ''' <summary>
    ''' Ribbon aanzetten: update de tabbladen.
    ''' </summary>
    Friend Shared Sub UpdateRibbon(ws As Excel.Worksheet)
        If ws Is Nothing Then
            RibbonTurnOff(ws)
            Return
        End If


        Dim LoCount As Integer = ws.ListObjects.Count

        Dim PvtCount As Integer = 0
        Try
            ' A COM failure leaves the pivot count at 0.
            PvtCount = CType(ws.PivotTables(), Excel.PivotTables).Count
        Catch ex As COMException
        End Try

        If (LoCount = 0) AndAlso (PvtCount = 0) Then
            RibbonTurnOff(ws)
            Return
        End If

        ' A lone table or a lone pivot is chosen whatever the selection is; with several objects,
        ' the active cell decides.
        If (LoCount = 1) AndAlso (PvtCount = 0) Then
            MyRibbon.LastListObject = New DvListObject(ws.ListObjects.Item(1))
        ElseIf (LoCount = 0) AndAlso (PvtCount = 1) Then
            Try
                MyRibbon.LastListObject = New DvListObject(CType(ws.PivotTables(), Excel.PivotTables).Item(1))
            Catch e As COMException
                MyRibbon.LastListObject = Nothing
                RibbonTurnOff(ws)
                Return
            End Try
        Else
            MyRibbon.LastListObject = New DvListObject(ws.Application.ActiveCell)
            ' When the active cell lies in no table or pivot, the DvListObject reports IsNothing
            ' and the ribbon turns off.
            If (MyRibbon.LastListObject Is Nothing) OrElse (MyRibbon.LastListObject.IsNothing) Then
                MyRibbon.LastListObject = Nothing
                RibbonTurnOff(ws)
                Return
            End If
        End If

        ' The state becomes Active before the controls are filled, so later selection checks for a
        ' single-object sheet can return early.
        RibbonState = RibbonStates.Active

        With MyRibbon
            .DropDownTableView.Items.Clear()
            .LabelTableView.Enabled = True
            .DropDownTableView.Enabled = True
            .ButtonSave.Enabled = True
            .ButtonShowAll.Enabled = True

            If .LastListObject.PivotTable IsNot Nothing Then
                ' Er kunnen rijen verwijderd worden, dat gaat niet op een pivot
                .ButtonCopyAndInsertRows.Enabled = False
            ElseIf .LastListObject.ListObject Is Nothing Then
                ' Kan niet zonder listobject. Kan wel als de query 1 rij opleverde
                ' Gebruik de detectie van db-lists om te weten of de kolomkeys bekend zijn. 
                .ButtonCopyAndInsertRows.Enabled = True
            Else
                ' Kan niet als de listobject beveiligde rijen heeft
                Dim o As SaveToDB.DbListObject = SaveToDB.DbListObjects.GetDbListObject(.LastListObject.ListObject)
                .ButtonCopyAndInsertRows.Enabled = Not o.HasHandlersOfProtectRows
            End If


            Dim Views As IList(Of String) = DvApp.GetViews(MyRibbon.LastListObject)
            If Views.Count = 0 Then
                ' With no saved views, the dropdown gets one empty item instead of staying empty.
                .DropDownTableView.Items.Add(New Galtario.ExcelRibbon.MyRibbonItem)
            Else

                Dim v As String = DvApp.GetLastView(MyRibbon.LastListObject)
                For Each s As String In Views
                    .DropDownTableView.Items.Add(New Galtario.ExcelRibbon.MyRibbonItem(s))
                Next

                If v Is Nothing Then
                    v = String.Empty
                End If

                ' A last view that is empty or not in the list is inserted at the top and
                ' selected. For example, with views A and B, a last view C gives the items C, A, B
                ' with index 0, while a last view B selects index 1.
                Dim idx As Integer = Views.IndexOf(v)
                If String.IsNullOrEmpty(v) OrElse (idx = -1) Then
                    .DropDownTableView.Items.Insert(0, New Galtario.ExcelRibbon.MyRibbonItem(v))
                    .DropDownTableView.SelectedItemIndex = 0
                Else
                    .DropDownTableView.SelectedItemIndex = idx
                End If
            End If

            ' The ribbon redraws only after Invalidate, so every control change above shows at
            ' once.
            .Invalidate()
        End With

    End Sub

    ''' <summary>
    ''' Active means a table or pivot is chosen, Inactive means a worksheet with none chosen, and
    ''' Disabled means no worksheet.
    ''' </summary>
    Private Enum RibbonStates
        Active
        Inactive
        Disabled
    End Enum

End Class
End Namespace
