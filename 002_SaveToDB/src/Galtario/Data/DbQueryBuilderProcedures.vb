Namespace Galtario.Data

    ''' <summary>
    ''' Saves table rows through routines or SQL code: one statement per inserted, updated or
    ''' deleted row. A missing update or delete builder leaves those rows unsaved.
    ''' </summary>
    Friend NotInheritable Class DbQueryBuilderProcedures
        Inherits DbQueryBuilder

        Private ReadOnly _InsertBuilder As IDbQueryBuilderTableProcedure
        Private ReadOnly _UpdateBuilder As IDbQueryBuilderTableProcedure
        Private ReadOnly _DeleteBuilder As IDbQueryBuilderTableProcedure

        Friend Sub New(server As DbServer, insertBuilder As IDbQueryBuilderTableProcedure,
                       updateBuilder As IDbQueryBuilderTableProcedure, deleteBuilder As IDbQueryBuilderTableProcedure)
            MyBase.New(server)
            _InsertBuilder = insertBuilder
            _UpdateBuilder = updateBuilder
            _DeleteBuilder = deleteBuilder
        End Sub

        Public Overrides Sub InsertQuery(data As Object(,), row As Integer)
            If _InsertBuilder IsNot Nothing Then _Commands.Add(_InsertBuilder.GetCommand(data, row, InverseArray))
        End Sub

        ''' <summary>
        ''' The update statement takes the current row; the loaded row is not needed.
        ''' </summary>
        Public Overrides Sub UpdateQuery(data As Object(,), row As Integer, loadedData As Object(,), loadedRow As Integer)
            If _UpdateBuilder IsNot Nothing Then _Commands.Add(_UpdateBuilder.GetCommand(data, row, InverseArray))
        End Sub

        Public Overrides Sub DeleteQuery(loadedData As Object(,), loadedRow As Integer)
            If _DeleteBuilder IsNot Nothing Then _Commands.Add(_DeleteBuilder.GetCommand(loadedData, loadedRow, InverseArray))
        End Sub

    End Class

End Namespace
