' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Border object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>One edge's border of a range's cells (kept per cell).</summary>
    Public Class Border
        Friend _Owner As Range
        Friend _Index As Integer

        Public Property LineStyle As Object
            Get
                Return _Owner.GetStyle("Border" & _Index & ".LineStyle", XlLineStyle.xlLineStyleNone)
            End Get
            Set(value As Object)
                _Owner.SetStyle("Border" & _Index & ".LineStyle", value)
            End Set
        End Property

        Public Property Color As Object
            Get
                Return _Owner.GetStyle("Border" & _Index & ".Color", 0.0)
            End Get
            Set(value As Object)
                _Owner.SetStyle("Border" & _Index & ".Color", value)
            End Set
        End Property
    End Class

End Namespace
