' Stand-in for Excel's primary interop assembly: item lookup shared by the collection objects
' (a 1-based index, or the name of the item).

Friend Module Collections

    Friend Function FindItem(items As IList, index As Object) As Object
        If TypeOf index Is String Then
            For Each item In items
                If String.Equals(CStr(CallByName(item, "Name", CallType.Get)), CStr(index), StringComparison.OrdinalIgnoreCase) Then Return item
            Next
            Throw New Global.System.Runtime.InteropServices.COMException("Subscript out of range", -2147352565)
        End If
        Dim i = CInt(index)
        If i < 1 OrElse i > items.Count Then Throw New Global.System.Runtime.InteropServices.COMException("Subscript out of range", -2147352565)
        Return items(i - 1)
    End Function

End Module
