Imports Galtario.ExcelCore
Imports Microsoft.Office.Interop.Excel

''' <summary>UndoStack keeps shared state, so its cases run in one class.</summary>
Public Class UndoStackTests

    <Fact>
    Public Sub UndoingAnAddInStepUndoesAllAddInStepsAndTheUserStepBeforeThem()
        Dim app As New Application()
        Dim ws As Worksheet = CType(app.Workbooks.Add().ActiveSheet, Worksheet)
        UndoStack.Application = app
        UndoStack.UpdateLastUndoList(False)
        app.TypeValue(ws.Range("A1"), "user")
        UndoStack.UpdateLastUndoList(False)
        app.TypeValue(ws.Range("A2"), "add-in 1")
        app.TypeValue(ws.Range("A3"), "add-in 2")
        UndoStack.UpdateLastUndoList(True)
        app.TypeValue(ws.Range("A4"), "add-in 3")
        UndoStack.UpdateLastUndoList(True)

        app.Undo()
        UndoStack.ReloadCurrentUndoList()

        Assert.True(UndoStack.IsUndoChange())
        Assert.True(UndoStack.UndoAddInCommands())
        Assert.Equal({Nothing, Nothing, Nothing, Nothing}, {ws.Range("A1").Value, ws.Range("A2").Value, ws.Range("A3").Value, ws.Range("A4").Value})
        Assert.Empty(UndoStack.GetUndoList())
    End Sub

    <Fact>
    Public Sub UndoingAUserStepLeavesTheOtherStepsAlone()
        Dim app As New Application()
        Dim ws As Worksheet = CType(app.Workbooks.Add().ActiveSheet, Worksheet)
        UndoStack.Application = app
        UndoStack.UpdateLastUndoList(False)
        app.TypeValue(ws.Range("A1"), "add-in")
        UndoStack.UpdateLastUndoList(True)
        app.TypeValue(ws.Range("A2"), "user")
        UndoStack.UpdateLastUndoList(False)

        app.Undo()
        UndoStack.ReloadCurrentUndoList()

        Assert.False(UndoStack.UndoAddInCommands())
        Assert.Equal("add-in", ws.Range("A1").Value)
        Assert.Equal({"Typing 'add-in' in A1"}, UndoStack.GetUndoList())
    End Sub

End Class
