' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the CommandBars object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    ''' <summary>The command bars and context menus, made on first use by name.</summary>
    Public MustInherit Class _CommandBars
        Implements IEnumerable

        ''' <summary>The first control on any bar with the Id or Tag given, or Nothing.</summary>
        Public Function FindControl(Optional [Type] As Object = Nothing, Optional Id As Object = Nothing, Optional Tag As Object = Nothing, Optional Visible As Object = Nothing) As Global.Microsoft.Office.Core.CommandBarControl
            For Each bar As CommandBar In Items
                Dim found As CommandBarControl = bar.FindControl(Type, Id, Tag)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Global.Microsoft.Office.Core.CommandBar
            Get
                Return CType(ItemAt(Index), CommandBar)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Friend ReadOnly Items As New List(Of Object)

        Friend Function ItemAt(index As Object) As Object
            If TypeOf index Is String Then
                Dim bar As CommandBar = Items.Cast(Of CommandBar).FirstOrDefault(Function(b) String.Equals(b.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                If bar Is Nothing Then
                    bar = New CommandBar With {.Name = CStr(index)}
                    Items.Add(bar)
                End If
                Return bar
            End If
            Return FindItem(Items, index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class CommandBars
        Inherits _CommandBars
    End Class

End Namespace
