Imports Galtario.ExcelCore
Imports Microsoft.Office.Interop.Excel

''' <summary>UndoStack keeps shared state, so its cases run in one class, and in the add-in's collection: its start sets UndoStack.Application.</summary>
<Collection("Database")>
Public Class UndoStackTests

    ''' <summary>Types each value into A1, A2… as its own undo step, telling UndoStack whose step it was.</summary>
    Private Shared Function TypeSteps(ParamArray steps As Tuple(Of String, Boolean)()) As Worksheet
        Dim app As New Application()
        Dim ws As Worksheet = CType(app.Workbooks.Add().ActiveSheet, Worksheet)
        UndoStack.Application = app
        UndoStack.UpdateLastUndoList(False)
        For i As Integer = 0 To steps.Length - 1
            app.TypeValue(CType(ws.Cells(i + 1, 1), Range), steps(i).Item1)
            UndoStack.UpdateLastUndoList(steps(i).Item2)
        Next
        app.Undo()
        UndoStack.ReloadCurrentUndoList()
        Return ws
    End Function

    <Fact>
    Public Sub UndoingAnAddInStepUndoesAllAddInStepsAndTheUserStepBeforeThem()
        Dim ws As Worksheet = TypeSteps(Tuple.Create("user", False), Tuple.Create("add-in 1", True), Tuple.Create("add-in 2", True))

        Assert.True(UndoStack.IsUndoChange())
        Assert.True(UndoStack.UndoAddInCommands())
        Assert.Equal({Nothing, Nothing, Nothing}, {ws.Range("A1").Value, ws.Range("A2").Value, ws.Range("A3").Value})
        Assert.Empty(UndoStack.GetUndoList())
    End Sub

    <Fact>
    Public Sub UndoingAUserStepLeavesTheOtherStepsAlone()
        Dim ws As Worksheet = TypeSteps(Tuple.Create("add-in", True), Tuple.Create("user", False))

        Assert.False(UndoStack.UndoAddInCommands())
        Assert.Equal("add-in", ws.Range("A1").Value)
        Assert.Equal({"Typing 'add-in' in A1"}, UndoStack.GetUndoList())
    End Sub

End Class
