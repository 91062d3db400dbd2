Imports System.Text

Namespace Galtario.Data

    ''' <summary>
    ''' The statements of a save and their text, shared by the table, merge and routine builders.
    ''' </summary>
    Friend MustInherit Class DbQueryBuilder
        Implements IDbQueryBuilder

        Protected ReadOnly _Server As DbServer
        Protected ReadOnly _Commands As New List(Of DbQueryCommand)()

        Protected Sub New(server As DbServer)
            _Server = server
        End Sub

#Region " IDbQueryBuilder "

        Public MustOverride Sub InsertQuery(data As Object(,), row As Integer) Implements IDbQueryBuilder.InsertQuery

        Public MustOverride Sub UpdateQuery(data As Object(,), row As Integer, loadedData As Object(,), loadedRow As Integer) Implements IDbQueryBuilder.UpdateQuery

        Public MustOverride Sub DeleteQuery(loadedData As Object(,), loadedRow As Integer) Implements IDbQueryBuilder.DeleteQuery

        Public ReadOnly Property HasData As Boolean Implements IDbQueryBuilder.HasData
            Get
                Return _Commands.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' One statement a line, each closed by ";".
        ''' </summary>
        Public Function Query() As String Implements IDbQueryBuilder.Query
            If _Commands.Count = 0 Then Return "-- There are no rows to save"
            Dim text As New StringBuilder()
            For Each statement In _Commands
                text.Append(statement.Register()).Append(vbCrLf)
            Next
            Return text.ToString()
        End Function

        Public ReadOnly Property BatchCommands As IList(Of String) Implements IDbQueryBuilder.BatchCommands
            Get
                Return Nothing
            End Get
        End Property

        Public Property InverseArray As Boolean Implements IDbQueryBuilder.InverseArray

#End Region

#Region " Values "

        ''' <summary>
        ''' Gives the named values of a row: from its column, else from the context values, else
        ''' for rownum and rownum2 the row's number below the header, else Nothing.
        ''' </summary>
        Friend Shared Function GetRowValueGetter(data As Object(,), row As Integer, inverseArray As Boolean,
                                                 columns As IDictionary(Of String, Integer),
                                                 contextValues As IDictionary(Of String, Object)) As Func(Of String, Object)
            Return Function(name)
                       Dim column As Integer
                       Dim value As Object = Nothing
                       If columns IsNot Nothing AndAlso columns.TryGetValue(name, column) Then
                           Return If(inverseArray, data(column, row), data(row, column))
                       End If
                       If TryGetNamedValue(contextValues, name, value) Then Return value
                       If String.Equals(name, "rownum", StringComparison.OrdinalIgnoreCase) OrElse
                           String.Equals(name, "rownum2", StringComparison.OrdinalIgnoreCase) Then
                           Return row - data.GetLowerBound(If(inverseArray, 1, 0))
                       End If
                       Return Nothing
                   End Function
        End Function

        ''' <summary>
        ''' Gives named values, looked up exactly, then ignoring case; Nothing for a missing name.
        ''' </summary>
        Friend Shared Function GetValueGetter(values As IDictionary(Of String, Object)) As Func(Of String, Object)
            Return Function(name)
                       Dim value As Object = Nothing
                       TryGetNamedValue(values, name, value)
                       Return value
                   End Function
        End Function

        ''' <summary>
        ''' Looks a name up exactly, then ignoring case.
        ''' </summary>
        Friend Shared Function TryGetNamedValue(values As IDictionary(Of String, Object), name As String, ByRef value As Object) As Boolean
            If values Is Nothing Then Return False
            If values.TryGetValue(name, value) Then Return True
            For Each pair In values
                If String.Equals(pair.Key, name, StringComparison.OrdinalIgnoreCase) Then
                    value = pair.Value
                    Return True
                End If
            Next
            Return False
        End Function

#End Region

    End Class

End Namespace
