' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Range object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Range
        Implements IEnumerable

        Default Public ReadOnly Property _Default(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Return ItemAt(RowIndex)
            End Get
        End Property

        Public Function Activate() As Object
            Return Nothing
        End Function

        Public Function AddComment(Optional Text As Object = Nothing) As Comment
            Return Nothing
        End Function

        Public ReadOnly Property Address(Optional RowAbsolute As Object = Nothing, Optional ColumnAbsolute As Object = Nothing, Optional ReferenceStyle As XlReferenceStyle = Nothing, Optional External As Object = Nothing, Optional RelativeTo As Object = Nothing) As String
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property AddressLocal(Optional RowAbsolute As Object = Nothing, Optional ColumnAbsolute As Object = Nothing, Optional ReferenceStyle As XlReferenceStyle = Nothing, Optional External As Object = Nothing, Optional RelativeTo As Object = Nothing) As String
            Get
                Return Nothing
            End Get
        End Property

        Public Property Application As Application

        Public Property Areas As Areas

        Public Function AutoFilter(Optional Field As Object = Nothing, Optional Criteria1 As Object = Nothing, Optional [Operator] As XlAutoFilterOperator = Nothing, Optional Criteria2 As Object = Nothing, Optional VisibleDropDown As Object = Nothing) As Object
            Return Nothing
        End Function

        Public Function AutoFit() As Object
            Return Nothing
        End Function

        Public Property Borders As Borders

        Public Property Cells As Range

        Public Function Clear() As Object
            Return Nothing
        End Function

        Public Sub ClearComments()
        End Sub

        Public Function ClearContents() As Object
            Return Nothing
        End Function

        Public Function ClearFormats() As Object
            Return Nothing
        End Function

        Public Property Column As Integer

        Public Property Columns As Range

        Public Property ColumnWidth As Object

        Public Property Comment As Comment

        Public Function Copy(Optional Destination As Object = Nothing) As Object
            Return Nothing
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Property CurrentRegion As Range

        Public Function Cut(Optional Destination As Object = Nothing) As Object
            Return Nothing
        End Function

        Public Function Delete(Optional Shift As Object = Nothing) As Object
            Return Nothing
        End Function

        Public Property DirectDependents As Range

        Public Property DirectPrecedents As Range

        Public Property EntireColumn As Range

        Public Property EntireRow As Range

        Public Function Find(What As Object, Optional After As Object = Nothing, Optional LookIn As Object = Nothing, Optional LookAt As Object = Nothing, Optional SearchOrder As Object = Nothing, Optional SearchDirection As XlSearchDirection = Nothing, Optional MatchCase As Object = Nothing, Optional MatchByte As Object = Nothing, Optional SearchFormat As Object = Nothing) As Range
            Return Nothing
        End Function

        Public Function FindNext(Optional After As Object = Nothing) As Range
            Return Nothing
        End Function

        Public Property Font As Font

        Public Property FormatConditions As FormatConditions

        Public Property Formula As Object

        Public Property FormulaLocal As Object

        Public Property FormulaR1C1 As Object

        Public Property FormulaR1C1Local As Object

        Public Function Group(Optional Start As Object = Nothing, Optional [End] As Object = Nothing, Optional [By] As Object = Nothing, Optional Periods As Object = Nothing) As Object
            Return Nothing
        End Function

        Public Property HasFormula As Object

        Public Property Hidden As Object

        Public Property HorizontalAlignment As Object

        Public Function Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing) As Object
            Return Nothing
        End Function

        Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Return ItemAt(RowIndex)
            End Get
        End Property

        Public Property ListObject As ListObject

        Public Property MergeArea As Range

        Public Property MergeCells As Object

        Public Property NumberFormat As Object

        Public Property NumberFormatLocal As Object

        Public ReadOnly Property Offset(Optional RowOffset As Object = Nothing, Optional ColumnOffset As Object = Nothing) As Range
            Get
                Return Nothing
            End Get
        End Property

        Public Property Parent As Object

        Public Function PasteSpecial(Optional Paste As XlPasteType = Nothing, Optional Operation As XlPasteSpecialOperation = Nothing, Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing) As Object
            Return Nothing
        End Function

        Public Property PivotCell As PivotCell

        Public Function Replace(What As Object, Replacement As Object, Optional LookAt As Object = Nothing, Optional SearchOrder As Object = Nothing, Optional MatchCase As Object = Nothing, Optional MatchByte As Object = Nothing, Optional SearchFormat As Object = Nothing, Optional ReplaceFormat As Object = Nothing) As Boolean
            Return Nothing
        End Function

        Public Property Row As Integer

        Public Property RowHeight As Object

        Public Property Rows As Range

        Public Function [Select]() As Object
            Return Nothing
        End Function

        Public Function SpecialCells([Type] As XlCellType, Optional Value As Object = Nothing) As Range
            Return Nothing
        End Function

        Public Property Text As Object

        Public Property UseStandardWidth As Object

        Public Property Validation As Validation

        Public Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Get
                Return Nothing
            End Get
            Set(value As Object)
            End Set
        End Property

        Public Property Value2 As Object

        Public Property VerticalAlignment As Object

        Public Property Worksheet As Worksheet

        Public Property WrapText As Object

        Friend ReadOnly Items As New List(Of Object)

        Friend Function ItemAt(index As Object) As Object
            Return FindItem(Items, index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

End Namespace
