' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the TextFrame object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class TextFrame
        Private ReadOnly _Characters As New Characters

        Public Function Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            Return _Characters
        End Function
    End Class

End Namespace
