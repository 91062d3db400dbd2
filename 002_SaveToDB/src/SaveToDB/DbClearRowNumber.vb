' Clears the row-number column of an Excel table when a change leaves a first-column value
' duplicated. It selects the changed part of that column and runs a built-in command-bar control
' with screen updating and events off. A shared field remembers the range it last handled, so an
' immediate repeat for the same range is skipped once.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Namespace SaveToDB
Friend NotInheritable Class DbClearRowNumber

    ''' <summary>
    ''' Address of the range last cleared; a later call with the same address exits and resets this
    ''' to Nothing, so only one repeat is ignored.
    ''' </summary>
    Private Shared LastClearRowNumberRangeAdress As String = Nothing

    Private Sub New()

    End Sub

#Region " ROW NUMBER CONTROL METHODS "

    Friend Shared Sub ClearRowNumber(ByVal lo As ListObject, ByVal target As Range)
        Dim a As Application = lo.Application
        ' If in a cut&paste operation, dont update
        If a.CutCopyMode = XlCutCopyMode.xlCut Then Return

        ' From here on any COM error is ignored and execution continues with the next statement.
        On Error Resume Next
        If Not lo.HasRowNumbers Then Return

        Dim r1 As Range = lo.ListColumns(1).DataBodyRange
        Dim r2 As Range = a.Intersect(target, r1)
        If r2 Is Nothing Then Exit Sub

        If r2.Address = LastClearRowNumberRangeAdress Then
            LastClearRowNumberRangeAdress = Nothing
            Exit Sub
        End If

        Dim differentValues As Boolean = False
        For Each c As Excel.Range In r2.Cells
            If Not c.Value Is Nothing Then
                If Not differentValues Then
                    ' Only the first non-empty cell is checked. If its value occurs once in the
                    ' column (1 in a column holding 1, 2, 2), nothing is cleared; 2 counts 2 and
                    ' the method goes on.
                    Dim t As Integer = a.WorksheetFunction.CountIf(r1, c.Value)
                    If t = 1 Then Return
                End If
                differentValues = True
            End If
        Next

        If Not differentValues Then Exit Sub

        Dim actCell As Range = a.ActiveCell
        r2.Select()

        ' The flags are switched off and restored only if they were on, so the caller's settings
        ' end as found.
        Dim enableEvents As Boolean = a.EnableEvents
        Dim screenUpdating As Boolean = a.ScreenUpdating
        If screenUpdating Then a.ScreenUpdatingLogged("ClearRowNumber", False)
        If enableEvents Then a.EnableEvents = False
        a.CommandBars.FindControl(Id:=873).Execute()
        a.Goto(actCell)
        If enableEvents Then a.EnableEvents = enableEvents
        If screenUpdating Then a.ScreenUpdatingLogged("ClearRowNumber", screenUpdating)

        LastClearRowNumberRangeAdress = r2.Address

    End Sub

#End Region

End Class
End Namespace
