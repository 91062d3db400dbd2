' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the PivotItem object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class PivotItem

        Public Property Caption As String

        Public Property Name As String

        Public Sub Delete()
            CType(Parent.PivotItems(), PivotItems).Items.Remove(Me)
        End Sub

        Public Property IsCalculated As Boolean

        Public Property Parent As PivotField

        Public Property RecordCount As Integer

        Public Property ShowDetail As Boolean = True

        Public Property SourceName As Object

        Public Property SourceNameStandard As String

        Public Property Value As String

        Friend _Visible As Boolean = True

        ''' <summary>Whether the item is shown; the table is laid out again when it changes.</summary>
        Public Property Visible As Boolean
            Get
                Return _Visible
            End Get
            Set(value As Boolean)
                _Visible = value
                Parent?._Table?.Relayout()
            End Set
        End Property

    End Class

End Namespace
