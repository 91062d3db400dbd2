' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the CommandBarControls object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    Public Class CommandBarControls
        Implements IEnumerable

        ''' <summary>Adds a button (or a popup for msoControlPopup) before the control at Before, else at the end.</summary>
        Public Function Add(Optional [Type] As Object = Nothing, Optional Id As Object = Nothing, Optional Parameter As Object = Nothing, Optional Before As Object = Nothing, Optional Temporary As Object = Nothing) As Global.Microsoft.Office.Core.CommandBarControl
            ' Parameter and Temporary are ignored in this stub, unlike Office, which keeps
            ' Parameter on the new control and drops a Temporary one when the application closes.
            Dim kind As Integer = If([Type] Is Nothing OrElse TypeOf [Type] Is Global.System.Reflection.Missing, MsoControlType.msoControlButton, CInt([Type]))
            Dim result As CommandBarControl = If(kind = MsoControlType.msoControlPopup, New CommandBarPopup, If(kind = MsoControlType.msoControlButton, New CommandBarButton, New CommandBarControl))
            result._Parent = Me
            If Id IsNot Nothing AndAlso Not TypeOf Id Is Global.System.Reflection.Missing Then result.Id = CInt(Id)
            Dim position As Integer = If(Before Is Nothing OrElse TypeOf Before Is Global.System.Reflection.Missing, Items.Count, Math.Min(Items.Count, CInt(Before) - 1))
            Items.Insert(position, result)
            Return result
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Global.Microsoft.Office.Core.CommandBarControl
            Get
                Return CType(ItemAt(Index), CommandBarControl)
            End Get
        End Property

        ''' <summary>The first control (here or inside popups) with the Id or Tag given.</summary>
        Friend Function Find(id As Object, tag As Object) As CommandBarControl
            For Each control As CommandBarControl In Items
                Dim idMatches As Boolean = id Is Nothing OrElse TypeOf id Is Global.System.Reflection.Missing OrElse control.Id = CInt(id)
                Dim tagMatches As Boolean = tag Is Nothing OrElse TypeOf tag Is Global.System.Reflection.Missing OrElse control.Tag = CStr(tag)
                If idMatches AndAlso tagMatches Then Return control
                ' Popups are always searched here, while Office's FindControl looks inside them
                ' only when Recursive is True.
                If TypeOf control Is CommandBarPopup Then
                    Dim inner As CommandBarControl = CType(control, CommandBarPopup).Controls.Find(id, tag)
                    If inner IsNot Nothing Then Return inner
                End If
            Next
            Return Nothing
        End Function

        Friend ReadOnly Items As New List(Of Object)

        Friend Function ItemAt(index As Object) As Object
            If TypeOf index Is String Then Return Items.Cast(Of CommandBarControl).FirstOrDefault(Function(c) c.Caption = CStr(index))
            Return FindItem(Items, index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New ArrayList(Items).GetEnumerator()
        End Function
    End Class

End Namespace
