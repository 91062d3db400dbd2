Imports Galtario.Core

Public Class CoreTests

    <Fact>
    Public Sub GetStringFormatsArgumentsAndLineBreaksAndFallsBackToTheKey()
        ' The \r\n written in the key becomes a real CRLF, and {0} and {1} are filled from the
        ' arguments.
        Assert.Equal("The table view A exists." & vbCrLf & "Are you sure you want to replace it with the table view B?",
                     LocalizationManager.GetString("The table view {0} exists.\r\nAre you sure you want to replace it with the table view {1}?", "A", "B"))
        ' With no arguments and no translation, the key comes back unchanged, placeholder
        ' included.
        Assert.Equal("{0} stays without arguments", LocalizationManager.GetString("{0} stays without arguments"))

        LocalizationManager.AddString("CoreTests: {0} rows", "Translated: {0}\r\nrows")
        ' A second AddString for the same key does not replace the first, so the "Translated" text
        ' is the one formatted.
        LocalizationManager.AddString("CoreTests: {0} rows", "Not added twice")
        Assert.Equal("Translated: 3" & vbCrLf & "rows", LocalizationManager.GetString("CoreTests: {0} rows", 3))
    End Sub

    <Fact>
    Public Sub TextBoxExUndoesSeveralStepsButNotTextSetByCode()
        Using box As New TextBoxEx()
            ' Text set by code is not an undo step, so CanUndo2 stays False.
            box.Text = "start"
            Assert.False(box.CanUndo2)
            For Each typed In {" one", " two"}
                box.SelectionStart = box.TextLength
                box.SelectedText = typed
            Next
            Assert.Equal("start one two", box.Text)

            ' Each SelectedText insertion is one undo step, undone last first.
            box.Undo2()
            Assert.Equal("start one", box.Text)
            box.Undo2()
            Assert.Equal("start", box.Text)
            Assert.False(box.CanUndo2)

            box.SelectedText = "x"
            ' ClearUndo2 drops the step just typed.
            box.ClearUndo2()
            Assert.False(box.CanUndo2)
        End Using
    End Sub

End Class
