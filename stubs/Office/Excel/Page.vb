' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Page object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The headers and footers of a page kind (even or first pages).</summary>
    Public Class Page

        Public Property LeftHeader As New HeaderFooter

        Public Property CenterHeader As New HeaderFooter

        Public Property RightHeader As New HeaderFooter

        Public Property LeftFooter As New HeaderFooter

        Public Property CenterFooter As New HeaderFooter

        Public Property RightFooter As New HeaderFooter

    End Class

End Namespace
