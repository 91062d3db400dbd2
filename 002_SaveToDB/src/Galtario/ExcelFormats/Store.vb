' Saves and restores per-column object property settings in a workbook through WorkbookAsDB, with
' one block per set name. To save, ResetSaveArray sizes a shared array. The Save and Add methods
' then read properties by late binding and append (column, property name, value) rows, skipping
' empty, zero, reference-type or default values. SaveSaveArray writes the filled rows. To load,
' LoadPropertiesCache fills a shared case-insensitive dictionary keyed "column_property", which
' the Get methods and LoadObjectProperties read, with SetObjectProperty applying values to
' objects. The save array, its row counter and the cache are shared by every caller, so
' interleaved save or load sequences would mix their rows.
Imports Galtario.ExcelStorage


Namespace Galtario.ExcelFormats
Friend NotInheritable Class Store
    Private Sub New()
        ' This class should only contain Shared methods
        ' and no properties. So no need for constructor
    End Sub

#Region " Data Handling "


    ''' <summary>
    ''' Builds the key naming this set's block in the data sheet, culture-invariant so a name always
    ''' maps to the same key, e.g. "Sales" gives "Column Properties of object [Sales]".
    ''' </summary>
    Friend Shared Function DataKey(ByVal setName As String) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "Column Properties of object [{0}]", setName)
    End Function

    Friend Shared Sub ClearFormat(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, ByVal setName As String, _
                            ByVal dataSheetName As String)
        WorkbookAsDB.ClearData(wb, dataSheetName, DataKey(setName))
    End Sub

    Friend Shared Function HasFormat(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, ByVal setName As String, _
                            ByVal dataSheetName As String) As Boolean
        Return WorkbookAsDB.HasData(wb, dataSheetName, DataKey(setName))
    End Function


    ''' <summary>
    ''' Each row holds column name (prefixed with an apostrophe), property name and value in slots 0
    ''' to 2; SaveArrayRow is the last filled row, -1 when empty.
    ''' </summary>
    Private Shared SaveArray(,) As Object
    Private Shared SaveArrayRow As Int32 = -1

    Friend Shared Sub SaveSaveArray(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, ByVal setName As String, _
                            ByVal dataSheetName As String)

        ' SaveArrayRow + 1 is the filled row count: after three AddSaveValue calls SaveArrayRow is
        ' 2, so 3 rows are passed.
        WorkbookAsDB.SaveArray(wb, dataSheetName, DataKey(setName), SaveArray, SaveArrayRow + 1)
    End Sub

    ''' <summary>
    ''' Walks a dotted path with late-bound Gets, each part but the last selecting the next object;
    ''' a part such as Item(2) passes 2 as an argument. Any error jumps to ExitFunc, so failures
    ''' return Nothing instead of throwing.
    ''' </summary>
    Friend Shared Function GetObjectProperty(ByVal obj As Object, ByVal prop As String) As Object

        On Error GoTo ExitFunc

        Dim value As Object = Nothing
        Dim parts() As String = Microsoft.VisualBasic.Split(prop, ".")
        For i As Integer = LBound(parts) To UBound(parts) - 1
            Dim n As Integer = InStr(1, parts(i), "(")
            If n > 0 Then
                Dim m As Integer = InStr(1, parts(i), ")")
                ' Without a closing bracket the walk stops early and the last part is read from
                ' the object reached so far.
                If m = 0 Then Exit For
                ' For "Item(12)", n is 5 and m is 8, so Mid takes 2 characters from position 6,
                ' giving "12"; numeric text becomes Long, other text has its quotes removed.
                Dim p As Object = Mid(parts(i), n + 1, m - n - 1)
                If IsNumeric(p) Then
                    p = CLng(p)
                Else
                    p = Replace(CStr(p), """", "")
                End If
                obj = CallByName(obj, Mid(parts(i), 1, n - 1), CallType.Get, p)
            Else
                obj = CallByName(obj, parts(i), CallType.Get)
            End If
        Next
        If obj IsNot Nothing Then
            value = CallByName(obj, parts(UBound(parts)), CallType.Get)
        End If

ExitFunc:
        Return value
    End Function

    ''' <summary>
    ''' Same path walk as GetObjectProperty, but Resume Next skips any failing call, and the walk
    ''' stops quietly when a step yields Nothing.
    ''' </summary>
    Friend Shared Sub SetObjectProperty(ByVal obj As Object, ByVal prop As String, ByVal value As Object)
        If obj Is Nothing Then Exit Sub
        On Error Resume Next
        Dim parts() As String = Microsoft.VisualBasic.Split(prop, ".")

        For i As Integer = LBound(parts) To UBound(parts) - 1
            Dim n As Integer = InStr(1, parts(i), "(")
            If n > 0 Then
                Dim m As Integer = InStr(1, parts(i), ")")
                If m = 0 Then Exit For
                Dim p As Object = Mid(parts(i), n + 1, m - n - 1)
                If IsNumeric(p) Then
                    p = CLng(p)
                Else
                    p = Replace(CStr(p), """", "")
                End If
                Dim o As Object = Nothing
                ' If the indexed Get fails or returns Nothing, the member is read again without
                ' the argument before giving up.
                o = CallByName(obj, Mid(parts(i), 1, n - 1), CallType.Get, p)
                If o Is Nothing Then
                    o = CallByName(obj, Mid(parts(i), 1, n - 1), CallType.Get)
                End If
                If o Is Nothing Then
                    Exit Sub
                Else
                    obj = o
                End If
            Else
                obj = CallByName(obj, parts(i), CallType.Get)
            End If
            If obj Is Nothing Then
                Exit Sub
            End If
        Next

        ' The current value is read so an unchanged property is not written again.
        Dim old As Object = CallByName(obj, parts(UBound(parts)), CallType.Get)

        ' DBNull is turned into Nothing on both sides, so DBNull against Nothing counts as
        ' unchanged.
        If value IsNot Nothing AndAlso IsDBNull(value) Then
            value = Nothing
        End If
        If old IsNot Nothing AndAlso IsDBNull(old) Then
            old = Nothing
        End If

        ' Object.Equals is type-sensitive: an old Integer 3 and a new Double 3.0 are unequal, so
        ' the write still happens.
        If Not Equals(old, value) Then
            CallByName(obj, parts(UBound(parts)), CallType.Let, value)
        End If
    End Sub

    ''' <summary>
    ''' Nothing values add no row. There is no capacity check, so more rows than ResetSaveArray
    ''' allowed raises IndexOutOfRangeException.
    ''' </summary>
    Friend Shared Sub AddSaveValue(ByVal columnName As String, _
                                  ByVal fieldName As String, ByVal value As Object)
        If value Is Nothing Then
            Exit Sub
        End If

        ' The counter moves before writing, so the first row after a reset lands at index 0.
        SaveArrayRow = SaveArrayRow + 1

        ' A leading apostrophe makes Excel keep the cell as literal text; LoadPropertiesCache
        ' strips it from the column name.
        SaveArray(SaveArrayRow, 0) = "'" & columnName
        SaveArray(SaveArrayRow, 1) = fieldName
        ' Strings are reference types, so text values also get the apostrophe, e.g. "=A1" is
        ' stored as "'=A1" and is not evaluated; numbers and Booleans are stored as they are.
        If IsReference(value) Then
            SaveArray(SaveArrayRow, 2) = "'" & CStr(value)
        Else
            SaveArray(SaveArrayRow, 2) = value
        End If
    End Sub

    Friend Shared Sub ResetSaveArray(ByVal capacity As Int32)
        ' ReDim gives rows 0 through capacity, so a capacity of 9 holds 10 rows; earlier contents
        ' are discarded.
        ReDim SaveArray(capacity, 2)
        SaveArrayRow = -1
    End Sub

    ''' <summary>
    ''' Returns True only when the property is worth saving. Read failures, Nothing, DBNull, empty
    ''' strings, a Double zero and any non-string object all return False.
    ''' </summary>
    Private Shared Function ReadValue(ByVal obj As Object, ByVal prop As String, ByRef value As Object) As Boolean
        Try
            ' CallByName takes a single member name, so no dotted path is resolved here.
            value = CallByName(obj, prop, CallType.Get)

        Catch comException As System.Runtime.InteropServices.COMException
            Return False

        Catch asException As System.Reflection.TargetInvocationException
            Return False

        Catch argException As ArgumentException
            Return False

        Catch memberException As MissingMemberException
            Return False
        End Try

        If value Is Nothing Then Return False
        If IsDBNull(value) Then Return False
        ' Strings are tested first because the IsReference branch would otherwise reject them.
        If TypeOf value Is String Then
            If String.IsNullOrEmpty(CStr(value)) Then Return False
        ElseIf TypeOf value Is Boolean Then
        ElseIf (0.0).Equals(value) Then
            Return False
        ElseIf IsReference(value) Then
            Return False
        End If

        Return True
    End Function

    Friend Shared Sub SaveObjectProperty(ByVal obj As Object, ByVal columnName As String, _
                                         ByVal propParent As String, ByVal prop As String)
        SaveObjectProperty(obj, columnName, propParent, prop, Nothing)
    End Sub

    ''' <summary>
    ''' The row is stored under propParent &amp; prop, so a prefix "Font." with "Bold" gives
    ''' "Font.Bold".
    ''' </summary>
    Friend Shared Sub SaveObjectProperty(ByVal obj As Object, ByVal columnName As String, _
                                         ByVal propParent As String, ByVal prop As String, ByVal defaultValues As IDictionary(Of String, Object))
        Dim propvalue As Object = Nothing
        If ReadValue(obj, prop, propvalue) Then
            AddNonDefaultSaveValue(columnName, propParent & prop, propvalue, defaultValues)
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when a default exists for prop and equals the value; otherwise True, even
    ''' when AddSaveValue drops a Nothing value.
    ''' </summary>
    Friend Shared Function AddNonDefaultSaveValue(ByVal columnName As String, ByVal prop As String, _
                                ByVal value As Object, ByVal defaultValues As IDictionary(Of String, Object)) As Boolean
        Dim valueDefault As Object = Nothing

        If defaultValues Is Nothing Then
            AddSaveValue(columnName, prop, value)
        ElseIf Not defaultValues.TryGetValue(prop, valueDefault) Then
            AddSaveValue(columnName, prop, value)
        Else
            If Not Equals(valueDefault, value) Then
                AddSaveValue(columnName, prop, value)
            Else
                Return False
            End If
        End If

        Return True
    End Function

    Friend Shared Sub SaveObjectProperties(ByVal obj As Object, ByVal columnName As String, _
                            ByVal propParent As String, ByVal properties() As String)
        SaveObjectProperties(obj, columnName, propParent, properties, Nothing, False)
    End Sub

    Friend Shared Sub SaveObjectProperties(ByVal obj As Object, ByVal columnName As String, _
                            ByVal propParent As String, ByVal properties() As String, ByVal saveFalse As Boolean)
        SaveObjectProperties(obj, columnName, propParent, properties, Nothing, saveFalse)
    End Sub

    Friend Shared Sub SaveObjectProperties(ByVal obj As Object, ByVal columnName As String, _
                            ByVal propParent As String, ByVal properties() As String, ByVal defaultValues As IDictionary(Of String, Object))
        SaveObjectProperties(obj, columnName, propParent, properties, defaultValues, False)
    End Sub

    ''' <summary>
    ''' A Nothing object adds nothing. Boolean False is skipped unless saveFalse is set, so an unset
    ''' flag is never written by default.
    ''' </summary>
    Friend Shared Sub SaveObjectProperties(ByVal obj As Object, ByVal columnName As String, _
                            ByVal propParent As String, ByVal properties() As String, ByVal defaultValues As IDictionary(Of String, Object), _
                            ByVal saveFalse As Boolean)
        If obj IsNot Nothing Then
            Dim propvalue As Object = Nothing
            For Each prop As String In properties
                If ReadValue(obj, prop, propvalue) Then
                    If Not False.Equals(propvalue) OrElse saveFalse Then
                        AddNonDefaultSaveValue(columnName, propParent & prop, propvalue, defaultValues)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Records the object's current values as defaults under propParent &amp; prop, overwriting
    ''' existing entries. Unlike ReadValue, empty strings, zeros and objects are kept, so a later
    ''' save with this dictionary skips any value left unchanged.
    ''' </summary>
    Friend Shared Sub LoadObjectPropertiesDefault(ByVal obj As Object, ByVal propParent As String, _
                            ByVal properties() As String, ByVal defaultValues As IDictionary(Of String, Object))
        If obj IsNot Nothing Then
            Dim propvalue As Object

            For Each prop As String In properties
                ' Each property's read errors are caught on their own, so one missing member does
                ' not stop the rest.
                Try
                    propvalue = CallByName(obj, prop, CallType.Get)
                    If Not IsDBNull(propvalue) AndAlso propvalue IsNot Nothing Then
                        defaultValues(propParent & prop) = propvalue
                    End If

                Catch comException As System.Runtime.InteropServices.COMException
                Catch asException As System.Reflection.TargetInvocationException
                Catch argException As ArgumentException
                Catch memberException As MissingMemberException
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Keys are column &amp; "_" &amp; property, compared ordinally ignoring case, so "A_Width" and
    ''' "a_width" are the same entry.
    ''' </summary>
    Private Shared PropertiesCache As New Dictionary(Of String, Object)(System.StringComparer.OrdinalIgnoreCase)

    Friend Shared Sub ResetPropertiesCache()
        PropertiesCache.Clear()
    End Sub

    Friend Shared Function HasLoadedProperties() As Boolean
        Return PropertiesCache.Count > 0
    End Function

    Friend Shared Sub LoadPropertiesCache(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, ByVal setName As String, _
                                          ByVal dataSheetName As String, _
                          ByVal loadedColumns As IList(Of String))
        PropertiesCache.Clear()
        loadedColumns.Clear()
        ' Columns 1 to 3 of the loaded array are column name, property name and value, and data
        ' starts at row 1.
        Dim myData As Object(,) = WorkbookAsDB.LoadArray(wb, dataSheetName, DataKey(setName), 3)
        If myData IsNot Nothing Then
            Dim lastColumn As String = String.Empty
            Dim setLoadedColumns As New HashSet(Of String)
            For row As Integer = 1 To myData.GetUpperBound(0)
                If myData(row, 1) IsNot Nothing AndAlso CStr(myData(row, 1)).StartsWith("'", StringComparison.Ordinal) Then
                    myData(row, 1) = CStr(myData(row, 1)).Substring(1)
                End If
                ' A repeated column and property pair keeps the value from the later row.
                PropertiesCache(CStr(myData(row, 1)) & "_" & CStr(myData(row, 2))) = myData(row, 3)
                ' Comparing with the previous row skips the set lookup for runs of one column; the
                ' HashSet still stops a column that reappears later from being listed twice, so
                ' loadedColumns holds distinct non-empty names in first-seen order.
                If lastColumn <> CStr(myData(row, 1)) Then
                    lastColumn = CStr(myData(row, 1))
                    If Not String.IsNullOrEmpty(lastColumn) AndAlso Not setLoadedColumns.Contains(lastColumn) Then
                        setLoadedColumns.Add(lastColumn)
                        loadedColumns.Add(lastColumn)
                    End If
                End If
            Next
        End If
    End Sub

    ' Used to check if already loaded once
    Friend Shared Sub LoadPropertiesCacheColumns(ByVal wb As Microsoft.Office.Interop.Excel.Workbook, ByVal setName As String, _
                                          ByVal dataSheetName As String, _
                                          ByVal loadedColumns As IList(Of String), ByVal formulaColumns As ISet(Of String))
        ' Reads only the first two columns and leaves the property cache untouched. formulaColumns
        ' is not cleared, so it adds to whatever the caller passes in.
        loadedColumns.Clear()
        Dim myData As Object(,) = WorkbookAsDB.LoadArray(wb, dataSheetName, DataKey(setName), 2)
        If myData IsNot Nothing Then
            Dim lastColumn As String = String.Empty
            Dim setLoadedColumns As New HashSet(Of String)
            For row As Integer = 1 To myData.GetUpperBound(0)
                If myData(row, 1) IsNot Nothing Then
                    If CStr(myData(row, 1)).StartsWith("'", StringComparison.Ordinal) Then
                        myData(row, 1) = CStr(myData(row, 1)).Substring(1)
                    End If
                    If Not String.IsNullOrEmpty(CStr(myData(row, 1))) Then
                        If lastColumn <> CStr(myData(row, 1)) Then
                            lastColumn = CStr(myData(row, 1))
                            If Not setLoadedColumns.Contains(lastColumn) Then
                                setLoadedColumns.Add(lastColumn)
                                loadedColumns.Add(lastColumn)
                            End If
                        End If
                        ' A column gets into formulaColumns when any of its rows holds the
                        ' property name FormulaR1C1.
                        If CStr(myData(row, 2)) = "FormulaR1C1" Then
                            formulaColumns.Add(CStr(myData(row, 1)))
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The key is plain concatenation, while cache keys are column &amp; "_" &amp; property, so a
    ''' hit needs the underscore to come from columnName or propParent. Only prop is used as the
    ''' path on obj, and missing or Nothing values leave the property unchanged.
    ''' </summary>
    Friend Shared Sub LoadObjectProperties(ByVal obj As Object, ByVal columnName As String, _
                            ByVal propParent As String, ByVal properties() As String)
        For Each prop As String In properties
            Dim propValue As Object = GetProperty(columnName & propParent & prop)
            If propValue IsNot Nothing Then
                SetObjectProperty(obj, prop, propValue)
            End If
        Next
    End Sub


    Friend Shared Sub AddCachedProperty(ByVal key As String, ByVal value As Object)
        ' Overwrites any existing entry under the same case-insensitive key.
        PropertiesCache.Item(key) = value
    End Sub

    Friend Shared Function GetProperty(ByVal key As String) As Object
        Dim value As Object = Nothing
        PropertiesCache.TryGetValue(key, value)
        Return value
    End Function

    ''' <summary>
    ''' Returns Nothing when the key is absent; a stored number comes back as its text.
    ''' </summary>
    Friend Shared Function GetStringProperty(ByVal key As String) As String
        Dim value As Object = Nothing
        If Not PropertiesCache.TryGetValue(key, value) Then
            Return Nothing
        Else
            Return CStr(value)
        End If
    End Function

    ''' <summary>
    ''' Only a stored Boolean counts, so a stored string "True" gives False.
    ''' </summary>
    Friend Shared Function GetBooleanProperty(ByVal key As String) As Boolean
        Dim value As Object = Nothing
        If Not PropertiesCache.TryGetValue(key, value) Then
            Return False
        ElseIf Not TypeOf value Is Boolean Then
            Return False
        Else
            Return CBool(value)
        End If
    End Function

    ''' <summary>
    ''' A key stored with the value Nothing returns Nothing, not defaultValue.
    ''' </summary>
    Friend Shared Function GetProperty(ByVal key As String, ByVal defaultValue As Object) As Object
        Dim value As Object = Nothing
        If PropertiesCache.TryGetValue(key, value) Then
            Return value
        Else
            Return defaultValue
        End If
    End Function

#End Region
End Class
End Namespace
