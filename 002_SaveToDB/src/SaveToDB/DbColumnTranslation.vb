' Adapts an Excel table's header row to its database metadata. It adds comments marking columns
' that have change handlers or are read-only, renames columns to translated names when the
' workbook has a data language, and can rename them back. TranslateAndCommentColumns comments
' before translating. The DbListObject's HeaderTranslations map, from translated name to original
' name, is what RestoreTranslatedColumns later reads. Renames run with Excel events off and
' restore the previous setting in a Finally block.
Imports System.Collections.Generic
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Imports Galtario.Core

Namespace SaveToDB
Friend NotInheritable Class DbColumnTranslation

    Private Sub New()

    End Sub

    ''' <summary>
    ''' The two conditions mirror the work below: handlers can cause header comments, and fields
    ''' plus a data language cause renames.
    ''' </summary>
    Friend Shared Function RequiredScreenUpdatingOff(ByVal sd As DbListObject) As Boolean
        Return sd.Handlers.Count > 0 OrElse (sd.Fields.Count > 0 AndAlso Not String.IsNullOrEmpty(sd.DbWorkbook.DataLanguage))
    End Function

    Friend Shared Sub TranslateAndCommentColumns(ByVal sd As DbListObject)
        ' Order matters: comments are matched against the untranslated header text, and
        ' TranslateColumns then replaces a header's comment with the field's translated
        ' description where one exists.
        AddColumnComments(sd)
        TranslateColumns(sd)
    End Sub

    Private Shared Sub AddColumnComments(ByVal sd As DbListObject)
        Dim appendHandlers As New HashSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
        For Each h As DbHandlerInfo In sd.Handlers
            If h.EventType = DbHandlerInfo.DbEventType.Change Then
                If Not String.IsNullOrEmpty(h.ColumnName) Then
                    appendHandlers.Add(h.ColumnName)
                End If
            End If
        Next

        Dim lockedColumns As New HashSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
        If sd.IsEditable Then
            For Each fld As DbFieldInfo In sd.Fields
                If Not fld.DataTypeProperties Is Nothing AndAlso fld.DataTypeProperties.IsReadOnly Then
                    lockedColumns.Add(fld.Name)
                End If
            Next
        End If

        ' Existing header comments are cleared only past this check, so a table with nothing to
        ' mark keeps its comments.
        If appendHandlers.Count = 0 AndAlso lockedColumns.Count = 0 Then Return

        Dim r As Range = sd.ListObject.HeaderRowRange
        If r Is Nothing Then Exit Sub

        Dim cmmnt As String = "SaveToDB:" & vbLf & LocalizationManager.GetString("The column is updatable")
        Dim rdOnly As String = "SaveToDB:" & vbLf & LocalizationManager.GetString("The column is readonly")
        r.ClearComments()

        Dim values(,) As Object = sd.ListObject.HeaderArray
        Dim i As Integer = 0
        For Each c As Excel.Range In r
            i += 1
            ' HeaderArray is 1-based, so i counts cells left to right to line up with values(1,
            ' i). A column with a change handler gets the updatable note even if it is also
            ' read-only.
            If appendHandlers.Contains(CStr(values(1, i))) Then
                With c
                    .AddComment(cmmnt)
                    With .Comment.Shape.TextFrame
                        .Characters.Font.Bold = False
                        ' Bolds the first 9 characters, which is the "SaveToDB:" prefix.
                        .Characters(1, 9).Font.Bold = True
                    End With
                End With

            ElseIf lockedColumns.Contains(CStr(values(1, i))) Then
                With c
                    .AddComment(rdOnly)
                    With .Comment.Shape.TextFrame
                        .Characters.Font.Bold = False
                        .Characters(1, 9).Font.Bold = True
                    End With
                End With
            End If
        Next
    End Sub

    Friend Shared Sub TranslateColumns(ByVal sd As DbListObject)

        ' The flag is set and the map emptied before any early exit, so with no data language the
        ' map stays empty and RestoreTranslatedColumns does nothing.
        sd.HeaderTranslationsLoaded = True
        sd.HeaderTranslations.Clear()
        If String.IsNullOrEmpty(sd.DbWorkbook.DataLanguage) Then
            Return
        End If

        Dim lo As ListObject = sd.ListObject
        If lo Is Nothing Then Return

        ' Without a header row nothing is renamed, but the empty map is still saved.
        If Not lo.ShowHeaders Then
            sd.SaveHeaderTranslations()
            Return
        End If

        Dim r As Range = lo.HeaderRowRange

        ' read current sheet information
        Dim curColNumbers As IDictionary(Of String, Integer) = lo.GetColumnNumbers()

        ' changing columns names
        Dim app As Application = lo.Application
        Dim eevents As Boolean = app.EnableEvents
        If eevents Then app.EnableEvents = False
        Try
            Dim colnum As Integer
            For Each fld As DbFieldInfo In sd.Fields
                ' The column is in the current range?
                curColNumbers.TryGetValue(fld.Name, colnum)
                If colnum > 0 Then
                    If fld.TranslatedName <> fld.Name Then
                        lo.ListColumns(colnum).Name = fld.TranslatedName
                        ' Displayed name maps to original name, which RestoreTranslatedColumns
                        ' uses to rename back.
                        sd.HeaderTranslations(fld.TranslatedName) = fld.Name
                        ' Keeps formula-column tracking in step with the new header name.
                        If sd.FormulaColumns.Contains(fld.Name) Then
                            sd.FormulaColumns.Add(fld.TranslatedName)
                            sd.FormulaColumns.Remove(fld.Name)
                        End If
                    End If
                    If Not String.IsNullOrEmpty(fld.TranslatedDescription) Then
                        Dim c As Excel.Range = r.Cells(1, colnum)
                        c.ClearComments()
                        c.AddComment(fld.TranslatedDescription)
                        c.Comment.Shape.TextFrame.Characters.Font.Bold = False
                    End If
                End If
            Next
        Finally
            If eevents Then app.EnableEvents = eevents
        End Try

        sd.SaveHeaderTranslations()

    End Sub

    Friend Shared Sub RestoreTranslatedColumns(ByVal sd As DbListObject)
        Dim lo As ListObject = sd.ListObject
        If Not lo.ShowHeaders Then Return
        If sd.HeaderTranslations.Count = 0 Then Return

        Dim values(,) As Object = lo.HeaderArray
        Dim originalName As String = Nothing

        Dim app As Application = lo.Application
        Dim eevents As Boolean = app.EnableEvents
        If eevents Then app.EnableEvents = False
        Try
            ' GetUpperBound(1) is the column count because the array is 1-based. Headers not in
            ' the map stay as they are, and the map itself is not cleared here.
            For i As Integer = 1 To values.GetUpperBound(1)
                If sd.HeaderTranslations.TryGetValue(CStr(values(1, i)), originalName) Then
                    lo.ListColumns(i).Name = originalName
                End If
            Next
        Finally
            If eevents Then app.EnableEvents = eevents
        End Try
    End Sub

End Class
End Namespace
