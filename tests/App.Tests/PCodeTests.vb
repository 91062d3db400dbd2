''' <summary>
''' Tests PCode's code check against codes built by WithCrc, which appends two Alphabet characters
''' from the XOR of the first 16 ASCII bytes: IsCrcOk must fail for a wrong length or a character
''' outside Alphabet even with a matching CRC, ignore dashes, and fail once a character changes,
''' while a code passing the CRC still fails VerifyCode.
''' </summary>
Public Class PCodeTests

    Private Const Alphabet As String = "2346789BCDFGHJKMPQRTVWXY"

    ''' <summary>Appends the two CRC characters PCode expects to the first 16 characters.</summary>
    Private Shared Function WithCrc(body As String) As String
        Dim crc As Integer = 0
        For Each b In System.Text.Encoding.ASCII.GetBytes(body)
            crc = crc Xor b
        Next
        ' ASCII bytes are below 128, so crc is 0 to 127 and crc \ 24 is at most 5; crc = 50 gives
        ' Alphabet(2) twice, "44".
        Return body & Alphabet(crc \ 24) & Alphabet(crc Mod 24)
    End Function

    <Theory>
    <InlineData("BC-DFGH-JKM", False)>
    <InlineData("", False)>
    Public Sub CodeOfWrongLengthIsRejected(code As String, expected As Boolean)
        Assert.Equal(expected, New PCode(code).IsCrcOk)
    End Sub

    <Fact>
    Public Sub CrcDecidesAndDashesAreIgnored()
        Dim code = WithCrc("2BCDFGHJKMPQRTVW")
        Assert.True(New PCode(code).IsCrcOk)
        Assert.True(New PCode(code.Substring(0, 6) & "-" & code.Substring(6)).IsCrcOk)
        ' One character changed in the key no longer matches the CRC.
        Assert.False(New PCode("3" & code.Substring(1)).IsCrcOk)
    End Sub

    <Fact>
    Public Sub CharacterOutsideTheAlphabetIsRejectedEvenWithMatchingCrc()
        Assert.False(New PCode(WithCrc("3ACDFGHJKMPQRTVW")).IsCrcOk)
        Assert.False(New PCode(WithCrc("2BCDFGHJKMPQRTV0")).IsCrcOk)
    End Sub

    <Fact>
    Public Sub CodeWithValidCrcButUnrelatedKeysDoesNotVerify()
        Dim code = New PCode(WithCrc("2BCDFGHJKMPQRTVW"))
        Assert.True(code.IsCrcOk)
        Assert.False(code.VerifyCode())
    End Sub

End Class
