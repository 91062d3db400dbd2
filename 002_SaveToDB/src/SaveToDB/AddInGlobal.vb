' Holds add-in-wide constants and helpers. These are the names of the hidden worksheets the add-in
' uses, a workbook check that treats the presence of the data sheet as the sign the add-in is
' enabled, and lookups of a table's save key. The culture property also feeds WebAuthSecurity: an
' assignment while it is still Nothing appends one character each to the shared Salt, IV and
' Password buffers. The contents of those buffers therefore depend on whether, and when, this
' setter runs relative to other appends. DataComplete only forwards to WebAuthSecurity, so both
' names share one flag.
Imports Microsoft.Office.Interop.Excel
Imports Galtario.WebAuth
Imports Galtario.ExcelEvents

Namespace SaveToDB
Friend NotInheritable Class AddInGlobal
    Private Sub New()
    End Sub
    Friend Shared Property ExcelCultureInfo As System.Globalization.CultureInfo
        Get
            Return AddInGlobal._ExcelCultureInfo
        End Get
        Set(value As System.Globalization.CultureInfo)
            ' Any set while the field is Nothing appends, including a set to Nothing itself, so
            ' each reset to Nothing lets the next set append again; later sets of a different
            ' culture append nothing.
            If AddInGlobal._ExcelCultureInfo Is Nothing Then
                WebAuthSecurity.Salt.AppendChar("n"c)
                WebAuthSecurity.IV.AppendChar("B"c)
                WebAuthSecurity.Password.AppendChar("h"c)
            End If
            AddInGlobal._ExcelCultureInfo = value
        End Set
    End Property

    Private Shared _ExcelCultureInfo As System.Globalization.CultureInfo
    ''' <summary>
    ''' AddInEnabled looks for DataSheetName, so changing that constant changes which workbooks
    ''' count as enabled.
    ''' </summary>
    Friend Const TableViewsSheetName As String = "TableViews_Data"
    Friend Const DataSheetName As String = "SaveToDB_Data"
    Friend Const LoadedSheetName As String = "SaveToDB_LoadedID"
    Friend Const UpdatedSheetName As String = "SaveToDB_UpdatedID"
    Friend Const ValidationSheetName As String = "SaveToDB_Lists"
    Friend Const DebugSheetName As String = "SaveToDB_SQLDebug"

    Friend Shared Property DataComplete As Boolean
        Get
            Return WebAuthSecurity.DataComplete
        End Get
        Set(ByVal value As Boolean)
            WebAuthSecurity.DataComplete = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the table's ObjectSaveKey only when its wrapper reports a SaveToDB table, otherwise
    ''' Nothing; the result of GetDbListObject is used without a null check.
    ''' </summary>
    Friend Shared Function GetTableViewSaveKey(ByVal lo As ListObject) As String
        Dim dbLo = DbListObjects.GetDbListObject(lo)
        If dbLo.IsSaveToDbTable Then
            Return dbLo.ObjectSaveKey
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' For pivot tables the key is read from the wrapper's connected object, not from the wrapper
    ''' itself.
    ''' </summary>
    Friend Shared Function GetTableViewSaveKey(ByVal pt As PivotTable) As String
        Dim dbPt = DbListObjects.GetDbListObject(pt)
        If dbPt.IsSaveToDbTable Then
            Return dbPt.ConnectedObject.ObjectSaveKey
        Else
            Return Nothing
        End If
    End Function


    Friend Shared Function AddInEnabled(ByVal wb As Workbook) As Boolean
        Return WorksheetExists(wb, DataSheetName)
    End Function

    Friend Shared Function WorksheetExists(ByVal wb As Workbook, ByVal sheetName As String) As Boolean
        Return ExcelEvents.SheetExists(wb, sheetName)
    End Function

End Class
End Namespace
