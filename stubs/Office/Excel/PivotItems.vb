' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotItems object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class PivotItems
        Inherits ItemList

        Friend _Field As PivotField

        Public Sub Add(Name As String)
            Items.Add(New PivotItem With {.Name = Name, .Caption = Name, .Value = Name, .SourceName = Name, .SourceNameStandard = Name, .Parent = _Field})
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function Item(Index As Object) As Object
            Return ItemAt(Index)
        End Function
    End Class

End Namespace
