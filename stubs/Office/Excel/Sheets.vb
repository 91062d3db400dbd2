' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Sheets object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The sheets of a workbook (Sheets and Worksheets alike), or an empty Charts collection.</summary>
    Public Class Sheets
        Implements IEnumerable

        Friend _Workbook As Workbook

        Default Public ReadOnly Property _Default(Index As Object) As Object
            Get
                Return ItemAt(Index)
            End Get
        End Property

        ''' <summary>Adds Count new sheets before or after a sheet (by default before the active one),
        ''' raises WorkbookNewSheet for each, activates the last and returns it.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing, Optional Count As Object = Nothing, Optional [Type] As Object = Nothing) As Object
            If _Workbook Is Nothing Then Throw Fail("Add method of Sheets class failed")
            Dim position As Integer
            If Not IsMissing(Before) Then
                position = CType(Before, Worksheet).Index - 1
            ElseIf Not IsMissing(After) Then
                position = CType(After, Worksheet).Index
            Else
                position = Math.Max(0, _Workbook.SheetList.IndexOf(_Workbook._ActiveSheet))
            End If
            Dim result As Worksheet = Nothing
            For i As Integer = 1 To If(IsMissing(Count), 1, CInt(Count))
                result = _Workbook.CreateSheet(_Workbook.UniqueSheetName(Nothing), position)
                position += 1
                _Workbook.Application.OnWorkbookNewSheet(_Workbook, result)
            Next
            result.Activate()
            Return result
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public ReadOnly Property Item(Index As Object) As Object
            Get
                Return ItemAt(Index)
            End Get
        End Property

        Friend ReadOnly Items As New List(Of Object)

        Private ReadOnly Property List As IList
            Get
                Return If(_Workbook Is Nothing, CType(Items, IList), _Workbook.SheetList)
            End Get
        End Property

        Friend Function ItemAt(index As Object) As Object
            Return FindItem(List, index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New ArrayList(List).GetEnumerator()
        End Function
    End Class

End Namespace
