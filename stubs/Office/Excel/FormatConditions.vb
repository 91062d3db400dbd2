' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the FormatConditions object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The sheet's format conditions that touch a range; Add applies a new one to the range.</summary>
    Public Class FormatConditions
        Implements IEnumerable

        Friend _Owner As Range

        Private Function Place(condition As FormatCondition, kind As XlFormatConditionType) As FormatCondition
            condition._Sheet = _Owner._Sheet
            ' A condition keeps a single Area from its range, so one added to a multi-area range
            ' applies to one rectangle in this stub, unlike Excel, where it covers every area.
            condition._Area = _Owner.First
            condition.Type = kind
            _Owner._Sheet.FormatConditionList.Add(condition)
            Return condition
        End Function

        ''' <summary>
        ''' String, TextOperator, DateOperator and ScopeType are ignored in this stub, unlike Excel,
        ''' which uses them for text and date-period conditions.
        ''' </summary>
        Public Function Add([Type] As XlFormatConditionType, Optional [Operator] As Object = Nothing, Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing, Optional [String] As Object = Nothing, Optional TextOperator As Object = Nothing, Optional DateOperator As Object = Nothing, Optional ScopeType As Object = Nothing) As Object
            Return Place(New FormatCondition With {.Operator = If(IsMissing([Operator]), 0, CInt([Operator])), .Formula1 = If(IsMissing(Formula1), Nothing, CStr(Formula1)), .Formula2 = If(IsMissing(Formula2), Nothing, CStr(Formula2))}, [Type])
        End Function

        Public Function AddAboveAverage() As Object
            Return Place(New FormatCondition, XlFormatConditionType.xlAboveAverageCondition)
        End Function

        Public Function AddColorScale(ColorScaleType As Integer) As Object
            Dim result As New ColorScale
            For i As Integer = 1 To ColorScaleType
                result.ColorScaleCriteria.Items.Add(New ColorScaleCriterion)
            Next
            Return Place(result, XlFormatConditionType.xlColorScale)
        End Function

        Public Function AddDatabar() As Object
            Return Place(New Databar, XlFormatConditionType.xlDatabar)
        End Function

        Public Function AddIconSetCondition() As Object
            Return Place(New IconSetCondition, XlFormatConditionType.xlIconSets)
        End Function

        Public Function AddTop10() As Object
            Return Place(New FormatCondition, XlFormatConditionType.xlTop10)
        End Function

        Public Function AddUniqueValues() As Object
            Return Place(New FormatCondition, XlFormatConditionType.xlUniqueValues)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Sub Delete()
            For Each condition As FormatCondition In Items
                condition.Delete()
            Next
        End Sub

        Public Function Item(Index As Object) As Object
            Return ItemAt(Index)
        End Function

        Friend ReadOnly Property Items As List(Of Object)
            Get
                Return _Owner._Sheet.FormatConditionList.Where(Function(f) _Owner._Areas.Any(Function(a) a.Intersects(f._Area))).Cast(Of Object).ToList()
            End Get
        End Property

        Friend Function ItemAt(index As Object) As Object
            Return FindItem(Items, index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

End Namespace
