' Reads an Excel pivot field's items to find out whether the field is grouped, either into numeric
' ranges or by a date/time period, and records the range markers and the grouping step. LoadGroup
' fills the read-only state from the field's items, and the period flags are then set through the
' string-keyed default property. CalculateGroupFields runs LoadGroup over every field of a pivot
' table. It then links each period field whose MemoryUsed is not above zero to a memory-using
' field with the same range markers, records that parent's source name and marks the matched
' period on the parent.
Namespace Galtario.ExcelFormats
Friend Class GroupParameters
    Public ReadOnly Property IsGroup As Boolean
        Get
            ' GroupBy is set only from a numeric range label, and _GroupByPeriod only from '/' in
            ' both markers or from a True write through the indexer.
            Return _GroupBy > 0 OrElse _GroupByPeriod
        End Get
    End Property
    Public Property GroupParent As String
    Public Property GroupByYears As Boolean
    Public Property GroupByQuarters As Boolean
    Public Property GroupByMonths As Boolean
    Public Property GroupByDays As Boolean
    Public Property GroupByHours As Boolean
    Public Property GroupByMinutes As Boolean
    Public Property GroupBySeconds As Boolean
    ''' <summary>
    ''' Maps the period names stored in GroupPeriod to their flags; an unknown name reads as False
    ''' and is ignored when written.
    ''' </summary>
    Default Public Property GroupPeriods(period As String) As Boolean
        Get
            Select Case period
                Case "Years"
                    Return GroupByYears
                Case "Quarters"
                    Return GroupByQuarters
                Case "Months"
                    Return GroupByMonths
                Case "Days"
                    Return GroupByDays
                Case "Hours"
                    Return GroupByHours
                Case "Minutes"
                    Return GroupByMinutes
                Case "Seconds"
                    Return GroupBySeconds
                Case Else
                    Return False
            End Select
        End Get
        Set(value As Boolean)
            ' Any True write, even under an unknown name, marks the instance as period-grouped so
            ' IsGroup becomes True; a False write never clears it.
            If value Then _GroupByPeriod = True
            Select Case period
                Case "Years"
                    GroupByYears = value
                Case "Quarters"
                    GroupByQuarters = value
                Case "Months"
                    GroupByMonths = value
                Case "Days"
                    GroupByDays = value
                Case "Hours"
                    GroupByHours = value
                Case "Minutes"
                    GroupByMinutes = value
                Case "Seconds"
                    GroupBySeconds = value
            End Select
        End Set
    End Property
    Public Property GroupBy As Double
    Private _GroupByPeriod As Boolean
    Public Property GroupByPeriod As Boolean
        Get
            Return _GroupByPeriod
        End Get
        Private Set(value As Boolean)
            _GroupByPeriod = value
        End Set
    End Property
    Public Property GroupPeriod As String
    Private _StartString As String
    Public Property StartString As String
        Get
            Return _StartString
        End Get
        Private Set(value As String)
            _StartString = value
        End Set
    End Property
    Private _EndString As String
    Public Property EndString As String
        Get
            Return _EndString
        End Get
        Private Set(value As String)
            _EndString = value
        End Set
    End Property
    Private _FirstIndex As Integer
    Public Property FirstIndex As Integer
        Get
            Return _FirstIndex
        End Get
        Private Set(value As Integer)
            _FirstIndex = value
        End Set
    End Property
    Private _PivotField As Microsoft.Office.Interop.Excel.PivotField
    Public ReadOnly Property PivotField As Microsoft.Office.Interop.Excel.PivotField
        Get
            Return _PivotField
        End Get
    End Property
    Sub New()
    End Sub
    Sub New(pf As Microsoft.Office.Interop.Excel.PivotField)
        LoadGroup(pf)
    End Sub
    Sub LoadGroup(f As Microsoft.Office.Interop.Excel.PivotField)
        Me._PivotField = f
        Dim items As Microsoft.Office.Interop.Excel.PivotItems = f.PivotItems
        Dim cnt As Integer = items.Count
        ' With fewer than three items every property keeps its default, so IsGroup stays False.
        If cnt > 2 Then
            Dim it As Microsoft.Office.Interop.Excel.PivotItem = items.Item(cnt)
            Try
                ' A COMException from SourceNameStandard on this item is treated like a missing
                ' end marker.
                EndString = it.SourceNameStandard
            Catch ex As System.Runtime.InteropServices.COMException
                EndString = Nothing
            End Try
            ' The last item must begin with '>'; otherwise the method stops and the field counts
            ' as ungrouped.
            If String.IsNullOrEmpty(EndString) OrElse EndString(0) <> ">"c Then
                EndString = Nothing
                Exit Sub
            End If
            ' The '<' marker is looked for in item 1, then in item cnt-1. FirstIndex is the
            ' position of the first real group item: 2 when the marker comes first, 1 when it sits
            ' just before the end marker.
            StartString = CType(items.Item(1), Microsoft.Office.Interop.Excel.PivotItem).SourceNameStandard
            If String.IsNullOrEmpty(StartString) OrElse StartString(0) <> "<"c Then
                StartString = CType(items.Item(cnt - 1), Microsoft.Office.Interop.Excel.PivotItem).SourceNameStandard
                If String.IsNullOrEmpty(StartString) OrElse StartString(0) <> "<"c Then
                    StartString = Nothing
                    Exit Sub
                Else
                    FirstIndex = 1
                End If
            Else
                FirstIndex = 2
            End If
            ' Both markers must contain '/' after their first character to count as date/time
            ' grouping; StartString and EndString stay set either way, because Equals compares
            ' them.
            GroupByPeriod = StartString.IndexOf("/"c) > 0 AndAlso EndString.IndexOf("/"c) > 0
            Dim firstGroupItem As String = CType(items.Item(FirstIndex), Microsoft.Office.Interop.Excel.PivotItem).SourceNameStandard
            If GroupByPeriod Then
                ' The period is chosen from the first group item's label, e.g. 'Qtr1' gives
                ' Quarters and any four-character label gives Years; an unrecognised label leaves
                ' GroupPeriod Nothing.
                Select Case firstGroupItem
                    Case "Qtr1"
                        GroupPeriod = "Quarters"
                    Case "Jan"
                        GroupPeriod = "Months"
                    Case "1/Jan"
                        GroupPeriod = "Days"
                    Case ":00"
                        GroupPeriod = "Minutes"
                    Case "0"
                        GroupPeriod = "Hours"
                    Case Else
                        If firstGroupItem.Length = 4 Then
                            GroupPeriod = "Years"
                        End If
                End Select
            Else
                ' Numeric group labels have the form 'a-b'. A label starting with '-' has its
                ' first '-' at index 0, so it is skipped here.
                Dim n As Integer = firstGroupItem.IndexOf("-"c)
                If n > 0 Then
                    Dim s As String() = firstGroupItem.Split({"-"c}, StringSplitOptions.None)
                    Dim a As Double, b As Double
                    If s.Length = 2 _
                        AndAlso Double.TryParse(s(0), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, a) _
                        AndAlso Double.TryParse(s(1), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, b) Then
                        ' The step is the difference between the bounds, e.g. '10-19' gives 9; a
                        ' zero width such as '5-5' becomes 1 so IsGroup stays True.
                        GroupBy = b - a
                        If GroupBy = 0 Then GroupBy = 1
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Two instances match when they share FirstIndex and both marker strings under ordinal
    ''' comparison, i.e. they were grouped over the same range.
    ''' </summary>
    Public Overloads Shared Function Equals(a As GroupParameters, b As GroupParameters) As Boolean
        If a.FirstIndex <> b.FirstIndex OrElse _
           Not String.Equals(a.StartString, b.StartString, StringComparison.Ordinal) OrElse _
           Not String.Equals(a.EndString, b.EndString, StringComparison.Ordinal) Then Return False
        Return True
    End Function
    Friend Shared Sub CalculateGroupFields(pt As Microsoft.Office.Interop.Excel.PivotTable, groupFields As System.Collections.Generic.IList(Of GroupParameters))
        ' Period fields are split by MemoryUsed: those above zero act as parents, and the rest are
        ' matched to a parent afterwards.
        Dim yearsGroupCalculated As New List(Of GroupParameters)
        Dim yearsGroupNotCalculated As New List(Of GroupParameters)
        Dim fields As Microsoft.Office.Interop.Excel.PivotFields = pt.PivotFields
        For Each f As Microsoft.Office.Interop.Excel.PivotField In fields
            Dim gp As New GroupParameters(f)
            If gp.IsGroup Then
                groupFields.Add(gp)
                If gp.GroupByPeriod Then
                    If f.MemoryUsed > 0 Then
                        yearsGroupCalculated.Add(gp)
                        ' A parent flags its own period so that the matching below treats that
                        ' period as taken.
                        gp.GroupPeriods(gp.GroupPeriod) = True
                    Else
                        yearsGroupNotCalculated.Add(gp)
                    End If
                End If
            End If
        Next f
        ' Each remaining period field attaches to the first parent with equal markers that can
        ' take its period.
        For Each yearField In yearsGroupNotCalculated
            For Each frag In yearsGroupCalculated
                If Equals(frag, yearField) Then
                    ' For a Minutes field, a parent with no Seconds flag is relabelled Seconds and
                    ' still takes the field. Otherwise a parent that already has the field's
                    ' period flagged is skipped.
                    If frag.GroupPeriod = frag.GroupPeriod AndAlso yearField.GroupPeriod = "Minutes" AndAlso Not frag.GroupBySeconds Then
                        frag.GroupPeriod = "Seconds"
                        frag.GroupPeriods(frag.GroupPeriod) = True
                    ElseIf frag.GroupPeriods(yearField.GroupPeriod) Then
                        Continue For
                    End If
                    ' Links the child by the parent field's source name, then flags the period on
                    ' the parent so that a later field with the same period goes to another
                    ' parent.
                    yearField.GroupParent = frag.PivotField.SourceName
                    frag.GroupPeriods(yearField.GroupPeriod) = True
                    ' Leaves the inner loop once the field is attached, so each field gets at most
                    ' one parent.
                    GoTo NextField
                End If
            Next
NextField:
        Next
    End Sub
End Class
End Namespace
