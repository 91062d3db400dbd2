' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Interior object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class Interior

        Public Property Color As Object

        Public Property PatternColorIndex As Object

        Public Property ThemeColor As Object

        Public Property TintAndShade As Object

    End Class

End Namespace
