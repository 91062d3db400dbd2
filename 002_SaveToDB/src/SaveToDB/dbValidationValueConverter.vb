' Translates display values in a table's validation-list columns into their ids. The constructor
' loads the validation lists and then a map from column index to a dictionary of value text to id.
' UpdateDataValues rewrites one row of a 2D array in place, and GetIdFromName converts a single
' value.
Imports Galtario.ExcelCore
Imports Galtario.WebData
Imports Galtario.ExcelStorage
Imports Galtario.Data

Imports RangeMap = System.Collections.Generic.IDictionary(Of Integer, System.Collections.Generic.IDictionary(Of String, Object))
Imports ValueMap = System.Collections.Generic.IDictionary(Of String, System.Collections.Generic.IDictionary(Of String, Object))

Namespace SaveToDB
    Friend Class dbValidationValueConverter
        ''' <summary>
        ''' Keys are column indices in the second dimension of the tableData arrays passed to
        ''' UpdateDataValues.
        ''' </summary>
        Private ValueToIdTranslation As RangeMap
        Public Sub New(ByVal sd As DbListObject)
            dbValidation.LoadValidationLists(sd)
            ValueToIdTranslation = dbValidation.LoadValueToIdTranslation(sd)
        End Sub

        ''' <summary>
        ''' Only columns in the map are touched, and null cells or texts without an entry keep their
        ''' value. Lookup uses ToString, so a number 5 matches the key "5".
        ''' </summary>
        Friend Sub UpdateDataValues(ByVal tableData As Object(,), ByVal tableRow As Integer)
            Dim val As Object = Nothing
            For Each range_item In ValueToIdTranslation
                Dim cell_value = tableData(tableRow, range_item.Key)
                If (cell_value IsNot Nothing) Then
                    If range_item.Value.TryGetValue(cell_value.ToString, val) Then
                        tableData(tableRow, range_item.Key) = val
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Non-string values, columns without a map and texts without an entry come back unchanged,
        ''' so callers can pass any cell value.
        ''' </summary>
        Friend Function GetIdFromName(ByVal columnIndex As Integer, ByVal value As Object) As Object
            If value Is Nothing OrElse Not (TypeOf value Is String) Then
                Return value
            End If

            Dim columnDictionary As IDictionary(Of String, Object) = Nothing
            If Not ValueToIdTranslation.TryGetValue(columnIndex, columnDictionary) Then
                Return value
            End If

            Dim translated_value As Object = Nothing
            If Not columnDictionary.TryGetValue(CStr(value), translated_value) Then
                Return value
            End If

            Return translated_value
        End Function
    End Class
End Namespace
