' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the ColorScaleCriterion object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class ColorScaleCriterion
    End Class

End Namespace
