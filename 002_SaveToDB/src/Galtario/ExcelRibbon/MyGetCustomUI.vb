Namespace Galtario.ExcelRibbon
    ''' <summary>
    ''' Takes the ribbon XML read from the resource and returns the XML handed to Office.
    ''' </summary>
    Friend Delegate Function MyGetCustomUI(ByVal ribbonXml As String) As String
End Namespace
