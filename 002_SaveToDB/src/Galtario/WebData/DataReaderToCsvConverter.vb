Imports System.Text

Namespace Galtario.WebData

    ''' <summary>
    ''' Writes the rows of a data reader as CSV text, with the column names as the header line.
    ''' </summary>
    Friend NotInheritable Class DataReaderToCsvConverter

        Private ReadOnly _Csv As New StringBuilder()

        ''' <summary>
        ''' The field separator; "Tab" stands for the tab character.
        ''' </summary>
        Friend Property Separator As String = ";"

        Friend ReadOnly Property Result As String
            Get
                Return _Csv.ToString()
            End Get
        End Property

        Friend Sub ConvertDataReader(reader As IDataReader)
            Dim separator = ArrayToCsvConverter.GetSeparator(Me.Separator)
            For i = 0 To reader.FieldCount - 1
                If i > 0 Then _Csv.Append(separator)
                _Csv.Append(ArrayToCsvConverter.FormatValue(reader.GetName(i), separator))
            Next
            _Csv.Append(vbCrLf)
            While reader.Read()
                For i = 0 To reader.FieldCount - 1
                    If i > 0 Then _Csv.Append(separator)
                    _Csv.Append(ArrayToCsvConverter.FormatValue(reader.GetValue(i), separator))
                Next
                _Csv.Append(vbCrLf)
            End While
        End Sub

    End Class

End Namespace
