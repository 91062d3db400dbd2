' Stand-in for ADO's ADODB.Recordset (ProgId "ADODB.Recordset"): a disconnected recordset that
' holds the fields appended to it and the rows given to it, as a pivot cache's source.

Namespace ADODB

    <Runtime.InteropServices.ProgId("ADODB.Recordset")>
    Public Class Recordset

        Public ReadOnly Rows As New List(Of Object())

        Private ReadOnly _Fields As New Fields()

        ''' <summary>
        ''' The field list; with an index, the value of that field in the current (last added) row.
        ''' </summary>
        Public Property Fields(Optional Index As Object = Nothing) As Object
            Get
                If Index Is Nothing Then Return _Fields
                Return Rows(Rows.Count - 1)(_Fields.IndexOf(Index))
            End Get
            Set(value As Object)
                Rows(Rows.Count - 1)(_Fields.IndexOf(Index)) = value
            End Set
        End Property

        Public Sub Open()
            Rows.Clear()
        End Sub

        Public Sub AddNew()
            Rows.Add(New Object(_Fields.Names.Count - 1) {})
        End Sub

    End Class

    ''' <summary>The fields of a recordset, by position or name.</summary>
    Public Class Fields

        Public ReadOnly Names As New List(Of String)

        Public Sub Append(Name As String, Type As Integer, Optional DefinedSize As Integer = 0)
            Names.Add(Name)
        End Sub

        Friend Function IndexOf(index As Object) As Integer
            If TypeOf index Is String Then Return Names.IndexOf(CStr(index))
            Return CInt(index)
        End Function

    End Class

End Namespace
