Namespace Galtario.ExcelCore
''' <summary>
''' One entry of Excel's undo list, and whether the add-in made it.
''' </summary>
Friend Class UndoCommand
    Friend Property Name As String
    Friend Property IsMy As Boolean
End Class
End Namespace
