' Builds one ribbon parameter entry from a field, taking its name as the tag, its translated label
' and description, its fixed-value flag and value list, plus the current text.
Namespace SaveToDB.ExcelApp
Public Class DbRibbonParameterInfo
    Friend Label As String
    Friend SuperTip As String
    Friend Text As String
    Friend IsFixedValues As Boolean = False
    Friend Values As IList(Of KeyValuePair(Of String, Object))
    Friend MyTag As Object

    Friend Sub New(ByVal field As DbFieldBaseInfo, ByVal value As String)
        MyTag = field.Name
        Label = field.TranslatedName
        SuperTip = field.TranslatedDescription
        IsFixedValues = field.IsFixedValues
        ' A missing value becomes an empty string, so Text is never Nothing.
        Text = If(value Is Nothing, String.Empty, value)
        Values = field.Values
    End Sub
End Class
End Namespace
