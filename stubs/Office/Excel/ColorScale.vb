' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ColorScale object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A color scale format condition: its two or three criteria.</summary>
    Public Class ColorScale
        Inherits FormatCondition

        Public Property ColorScaleCriteria As New ColorScaleCriteria

    End Class

End Namespace
