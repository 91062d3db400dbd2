Imports System.Runtime.InteropServices
Imports SaveToDB

Public Class XLFunctionsTests

    ''' <summary>
    ''' xUnit makes a new class instance for each test, so each test gets its own XLFunctions.
    ''' </summary>
    Private ReadOnly Functions As New XLFunctions()

    ''' <summary>
    ''' Failures come back as an ErrorWrapper, which COM marshals as an error value. This helper
    ''' checks for the single error code that these tests expect.
    ''' </summary>
    Private Shared Sub AssertValueError(result As Object)
        Dim err = Assert.IsType(Of ErrorWrapper)(result)
        Assert.Equal(-2146826273, err.ErrorCode)
    End Sub

    ''' <summary>
    ''' Each row gives the four parts in a different order, plus the expected code. The parts are
    ''' told apart by kind: symbol and type are upper-cased, "call" becomes C, and the date may be a
    ''' Date, a number or "150619" text. The strike is padded to eight digits holding thousandths,
    ''' so 130.5 gives 00130500.
    ''' </summary>
    Public Shared ReadOnly Property PartsInAnyOrder As IEnumerable(Of Object())
        Get
            Dim expDate = New Date(2015, 6, 19)
            ' In the last row both "C" and "P" look like a type. The expected code takes "C" as
            ' the symbol and "P" as the type.
            Return New List(Of Object()) From {
                New Object() {"aapl", expDate, "call", 130.0R, "AAPL150619C00130000"},
                New Object() {130.0R, "C", expDate, "AAPL", "AAPL150619C00130000"},
                New Object() {"AAPL", 42174.0R, "PUT", 6.1R, "AAPL150619P00006100"},
                New Object() {6.1R, "P", 42174.0R, "AAPL", "AAPL150619P00006100"},
                New Object() {"150619", "130.50", "AAPL", "C", "AAPL150619C00130500"},
                New Object() {"C", "P", expDate, 5.0R, "C150619P00005000"}
            }
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(PartsInAnyOrder))>
    Public Sub OptionCodeIsBuiltFromItsPartsInAnyOrder(a As Object, b As Object, c As Object, d As Object, expected As String)
        Assert.Equal(expected, Functions.OptionCode(a, b, c, d))
    End Sub

    <Fact>
    Public Sub OptionCodeGivesValueErrorOrBlankForUnusableParts()
        ' A negative strike, two dates, or two numbers with no date all give the error. A missing
        ' date gives an empty string instead.
        AssertValueError(Functions.OptionCode("AAPL", New Date(2015, 6, 19), "CALL", -1.0R))
        AssertValueError(Functions.OptionCode("AAPL", New Date(2015, 6, 19), New Date(2015, 7, 17), "CALL"))
        AssertValueError(Functions.OptionCode("AAPL", 130.0R, 6.0R, "CALL"))
        Assert.Equal(String.Empty, Functions.OptionCode("AAPL", Nothing, "CALL", 130.0R))
    End Sub

    <Fact>
    Public Sub TosFormIsConvertedBothWays()
        ' The TOS form has a leading dot and a plain strike with no padding or trailing zeros,
        ' such as 130 or 6.1.
        Assert.Equal(".AAPL150619C130", Functions.OptionCodeTOS("AAPL", New Date(2015, 6, 19), "C", 130.0R))
        Assert.Equal(".AAPL150619P6.1", Functions.OptionCodeToTOS("AAPL150619P00006100"))
        Assert.Equal("AAPL150619C00130000", Functions.OptionCodeFromTOS(".AAPL150619C130"))
        ' Empty text gives an empty string, while a number that is not text gives the error.
        Assert.Equal(String.Empty, Functions.OptionCodeFromTOS(""))
        AssertValueError(Functions.OptionCodeFromTOS(42.0R))
        AssertValueError(Functions.OptionCodeToTOS("NOT A CODE"))
    End Sub

    <Fact>
    Public Sub PartsAreReadBackFromACode()
        ' The parts functions also accept the leading dot. OptionSymbol keeps the digit in "XYZ1",
        ' but OptionStockSymbol drops it to give "XYZ".
        Const code As String = ".XYZ1150619P00130000"
        Assert.Equal("XYZ1", Functions.OptionSymbol(code))
        Assert.Equal("XYZ", Functions.OptionStockSymbol(code))
        Assert.Equal(New Date(2015, 6, 19), Functions.OptionExpDate(code))
        Assert.Equal("PUT", Functions.OptionType(code))
        ' The type letter is spelled out in full, so C gives CALL and P gives PUT.
        Assert.Equal("CALL", Functions.OptionType("AAPL150619C130"))
        Assert.Equal(130.0R, Functions.OptionStrike(code))
    End Sub

    ''' <summary>
    ''' Strikes of eight, seven or six digits are all read as one field filled out with zeros on the
    ''' right. For example, 001305 becomes 00130500, which is 130.5. Plain 130 and 130.25 are read
    ''' as written.
    ''' </summary>
    <Theory>
    <InlineData("AAPL150619C00130000", 130.0R)>
    <InlineData("AAPL150619C0013050", 130.5R)>
    <InlineData("AAPL150619C001305", 130.5R)>
    <InlineData("AAPL150619C130", 130.0R)>
    <InlineData("AAPL150619C130.25", 130.25R)>
    Public Sub StrikeWithoutDecimalPointIsReadByItsWidth(code As String, expected As Double)
        Assert.Equal(expected, Functions.OptionStrike(code))
    End Sub

    ''' <summary>
    ''' The rows are a bare symbol, a code ending before its strike, and one with only four date
    ''' digits.
    ''' </summary>
    <Theory>
    <InlineData("AAPL")>
    <InlineData("AAPL150619C")>
    <InlineData("A1506C130")>
    Public Sub CodeThatDoesNotParseGivesValueError(code As String)
        AssertValueError(Functions.OptionSymbol(code))
        AssertValueError(Functions.OptionExpDate(code))
        AssertValueError(Functions.OptionCodeToTOS(code))
    End Sub

    <Fact>
    Public Sub CodeWithImpossibleDateGivesValueErrorForTheDate()
        ' Month 99 cannot form a date, so both the date reader and the TOS conversion give the
        ' error.
        AssertValueError(Functions.OptionExpDate("AAPL159919C130"))
        AssertValueError(Functions.OptionCodeFromTOS(".AAPL159919C130"))
    End Sub

End Class
