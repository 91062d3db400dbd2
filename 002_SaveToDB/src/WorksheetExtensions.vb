' Builds a readable label naming a worksheet's workbook and sheet, formatted with invariant
' culture.
Imports Microsoft.Office.Interop
Imports System.Runtime.CompilerServices
Imports System.Globalization

Friend Module WorksheetExtensions
    <Extension()> _
    Public Function DebugName(ByVal ws As Excel.Worksheet) As String
        ' A missing worksheet yields the text "Nothing" instead of throwing.
        If ws Is Nothing Then
            Return "Nothing"
        Else
            Return String.Format(CultureInfo.InvariantCulture, "Worksheet({0}, {1})", _
                             CType(ws.Parent, Excel.Workbook).Name, _
                             ws.Name)
        End If
    End Function
End Module
