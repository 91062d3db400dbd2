' Stand-in for Office's shared interop assembly (Microsoft.Office.Core): the COMAddIns object, with the members the add-in calls.

Namespace Microsoft.Office.Core

    ''' <summary>The loaded add-ins, found by ProgId or position.</summary>
    Public Class COMAddIns
        Implements IEnumerable

        Default Public ReadOnly Property _Default(Index As Object) As Global.Microsoft.Office.Core.COMAddIn
            Get
                Return CType(ItemAt(Index), COMAddIn)
            End Get
        End Property

        ''' <summary>Lists an add-in and the automation object it hands out, as loading it does.</summary>
        Public Function Register(ProgId As String, [Object] As Object) As Global.Microsoft.Office.Core.COMAddIn
            Dim result As New COMAddIn With {.ProgId = ProgId, .Description = ProgId, .Object = [Object]}
            Items.Add(result)
            Return result
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Friend ReadOnly Items As New List(Of Object)

        Friend Function ItemAt(index As Object) As Object
            If TypeOf index Is String Then
                Dim found As COMAddIn = Items.Cast(Of COMAddIn).FirstOrDefault(Function(a) String.Equals(a.ProgId, CStr(index), StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Throw New Global.System.Runtime.InteropServices.COMException("Subscript out of range", -2147352565)
                Return found
            End If
            Return FindItem(Items, index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

End Namespace
