Namespace Galtario.ConnectionWizard
''' <summary>
''' One sheet of a configuration workbook: the configuration object it shows and whether the
''' database has it.
''' </summary>
Friend Class DbSheetConfig
    Friend Property SheetName As String
    Friend Property Found As Boolean
    Friend Property QueryType As String
    Friend Property QueryObject As String
    Friend Property QueryList As String
    Friend Property QueryLocked As Boolean
End Class
End Namespace
