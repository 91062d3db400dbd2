' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the FormatColor object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A color of a conditional format (a color scale's criterion): what is set.</summary>
    Public Class FormatColor

        Public Property Color As Object = 0.0

        Public Property ColorIndex As Object = XlColorIndex.xlColorIndexAutomatic

        Public Property ThemeColor As Object

        Public Property TintAndShade As Object = 0.0

    End Class

End Namespace
