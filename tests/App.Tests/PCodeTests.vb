Public Class PCodeTests

    <Fact>
    Public Sub RejectsCodeOfWrongLength()
        Assert.False(New PCode("BC-DF").IsCrcOk)
    End Sub

End Class
