' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Borders object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The borders of a range's cells, or the borders a format condition keeps.</summary>
    Public Class Borders
        Implements IEnumerable

        Friend _Owner As Range
        Private ReadOnly _Own As New Dictionary(Of Integer, Border)

        Default Public ReadOnly Property _Default(Index As XlBordersIndex) As Border
            Get
                If _Owner IsNot Nothing Then Return New Border With {._Owner = _Owner, ._Index = Index}
                If Not _Own.ContainsKey(Index) Then _Own(Index) = New Border With {._Index = Index}
                Return _Own(Index)
            End Get
        End Property

        Friend ReadOnly Property Items As List(Of Object)
            Get
                Return {7, 8, 9, 10}.Select(Function(i) CObj(_Default(CType(i, XlBordersIndex)))).ToList()
            End Get
        End Property

        Friend Function ItemAt(index As Object) As Object
            Return _Default(CType(index, XlBordersIndex))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

End Namespace
