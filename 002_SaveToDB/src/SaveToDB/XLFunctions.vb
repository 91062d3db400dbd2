' Provides COM-visible Excel worksheet functions that build, convert and split option codes made
' of a symbol, a yyMMdd expiry, a C or P letter and a strike. Arguments can be Excel ranges, in
' which case only the top-left cell's value is used. The public OptionCode sorts loose arguments
' by their type and then hands them to the private shared OptionCode formatter. ParseOptionCode is
' the common parser behind the TOS conversions, and the single-field accessors repeat its way of
' finding the parts. Bad input returns ErrValue and blank input returns an empty string.
' OnConnection stores the Excel Application, and COM registration writes the class's registry
' keys.
Imports Microsoft.Win32
Imports System.Text
Imports System.Runtime.InteropServices
Imports Galtario.ExcelCore.ExcelFunctions

Namespace SaveToDB
''' <summary>
''' Exposed to COM with no generated class interface, so callers reach it only through IXLFunctions
''' and IDTExtensibility2. The fixed Guid becomes the CLSID under which RegisterFunction writes its
''' keys.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.Guid("CF0170F1-310E-421F-87DF-C177753EEDD8")> _
Public Class XLFunctions : Implements IXLFunctions

    ''' <summary>
    ''' Set in OnConnection and cleared in OnDisconnection. It stays Nothing when the host is not
    ''' Excel, and ConnectAddIn then returns False.
    ''' </summary>
    Private Property Application() As Microsoft.Office.Interop.Excel.Application

    ''' <summary>
    ''' Cached after the first successful lookup so later calls to ConnectAddIn return at once
    ''' without querying COMAddIns again.
    ''' </summary>
    Private Property AddIn() As IAddInUtilities
    ''' <summary>Tries to get reference to add-in for accessing its shared members</summary>
    ''' <returns>True if connected, False if add-in not present</returns>
    Private Function ConnectAddIn() As Boolean
        If Application Is Nothing Then Return False
        If AddIn IsNot Nothing Then Return True
        Try
            ' A missing or unloaded add-in makes this COM lookup throw, and the Catch below turns
            ' that into False.
            AddIn = DirectCast(Application.COMAddIns("SaveToDB").Object, IAddInUtilities)
            Return True

        Catch ex As System.Runtime.InteropServices.COMException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps CVErr for the ErrValue case so that every failure branch in this class returns the
    ''' same Excel error value.
    ''' </summary>
    Private Shared Function ErrValue() As Object
        Return CVErr(CVErrEnum.ErrValue)
    End Function

#Region "    Type of Security"

    ''' <summary>
    ''' Reverses OptionCodeToTOS. For example, ".AAPL240119C150" is parsed into AAPL, 2024-01-19,
    ''' CALL and 150, and is then reformatted by the shared OptionCode into "AAPL240119C00150000".
    ''' </summary>
    Public Function OptionCodeFromTOS(ByVal OptionCode As Object) As Object Implements IXLFunctions.OptionCodeFromTOS

        If OptionCode Is Nothing Then Return String.Empty
        If TypeOf OptionCode Is Microsoft.Office.Interop.Excel.Range Then
            OptionCode = DirectCast(DirectCast(OptionCode, Microsoft.Office.Interop.Excel.Range).Cells(1, 1), Microsoft.Office.Interop.Excel.Range).Value
        End If
        If OptionCode Is Nothing Then Return String.Empty
        Dim strOptionCode = TryCast(OptionCode, String)
        ' Only text is accepted here. A numeric or date cell gives an error rather than an empty
        ' result.
        If strOptionCode Is Nothing Then Return ErrValue()
        If String.IsNullOrEmpty(strOptionCode) Then Return String.Empty

        Dim Symbol As String = Nothing
        Dim ExpDate As Date = Nothing
        Dim OptionType As String = Nothing
        Dim Strike As Double = Nothing

        If Not ParseOptionCode(strOptionCode, Symbol, ExpDate, OptionType, Strike) Then Return ErrValue()

        Return XLFunctions.OptionCode(Symbol, ExpDate, OptionType, Strike)
    End Function

    ''' <summary>
    ''' Rebuilds a parsed code as a dot, the uppercase symbol, yyMMdd, C or P, and the strike in
    ''' general "G" format. For example, "AAPL240119C00150000" becomes ".AAPL240119C150".
    ''' </summary>
    Public Function OptionCodeToTOS(ByVal OptionCode As Object) As Object Implements IXLFunctions.OptionCodeToTOS

        If OptionCode Is Nothing Then Return String.Empty
        If TypeOf OptionCode Is Microsoft.Office.Interop.Excel.Range Then
            OptionCode = DirectCast(DirectCast(OptionCode, Microsoft.Office.Interop.Excel.Range).Cells(1, 1), Microsoft.Office.Interop.Excel.Range).Value
        End If
        If OptionCode Is Nothing Then Return String.Empty
        Dim strOptionCode = TryCast(OptionCode, String)
        If strOptionCode Is Nothing Then Return ErrValue()
        If String.IsNullOrEmpty(strOptionCode) Then Return String.Empty

        Dim Symbol As String = Nothing
        Dim ExpDate As Date = Nothing
        Dim OptionType As String = Nothing
        Dim Strike As Double = Nothing

        If Not ParseOptionCode(strOptionCode, Symbol, ExpDate, OptionType, Strike) Then Return ErrValue()

        ' ParseOptionCode only ever sets OptionType to CALL or PUT, so its first letter is C or P
        ' at this point.
        Select Case OptionType.Substring(0, 1).ToUpperInvariant
            Case "C", "P"
                Return "." & Symbol.ToUpperInvariant & _
                    ExpDate.ToString("yyMMdd", System.Globalization.CultureInfo.InvariantCulture) & _
                    OptionType.Substring(0, 1).ToUpperInvariant & _
                    Strike.ToString("G", System.Globalization.CultureInfo.InvariantCulture)
            Case Else
                Return ErrValue()

        End Select

    End Function

    ''' <summary>
    ''' Runs two steps in sequence. The loose arguments are first assembled into a standard code,
    ''' and that code is then converted, so any error from the first step becomes an error from the
    ''' second as well.
    ''' </summary>
    Public Function OptionCodeTOS(ByVal Symbol As Object, ByVal ExpDate As Object, ByVal OptionType As Object, ByVal Strike As Object) As Object Implements IXLFunctions.OptionCodeTOS
        Return OptionCodeToTOS(OptionCode(Symbol, ExpDate, OptionType, Strike))
    End Function

    ''' <summary>
    ''' Lets the four arguments arrive in any order and works out which is which from their types.
    ''' Doubles are treated as strikes or date serials, Dates as the expiry, and the strings "C",
    ''' "P", "CALL" or "PUT" as the option type. Any other strings are parsed later as a strike, an
    ''' expiry or the symbol. A blank argument gives an empty string, and an ambiguous or
    ''' contradictory set of arguments gives ErrValue.
    ''' </summary>
    Public Function OptionCode(ByVal Symbol As Object, ByVal ExpDate As Object, ByVal OptionType As Object, ByVal Strike As Object) As Object Implements IXLFunctions.OptionCode

        'Return value is a String(for OptionCode), or a CVErr(ErrValue), or nothing

        Dim SymbolValue As String = Nothing
        Dim ExpDateValue As Date = Nothing
        Dim OptionTypeValue As String = Nothing
        Dim StrikeValue As Double = Nothing

        ' The list is copied so that range arguments can be replaced in place by their cell values
        ' during the loop.
        Dim PseudoList As New List(Of Object) From {Symbol, ExpDate, OptionType, Strike}

        'First, look at each argument
        Dim Strings As New List(Of String) 'will contain string args if they can't be used for anything else, and will be parsed later
        Dim Numbers As New List(Of Double)
        Dim Dates As New List(Of Date)
        Dim CallsPuts As New List(Of String) 'from here we will look for "C", "P", etc.


        For I As Integer = 0 To PseudoList.Count - 1
            'Only process scalar values
            If PseudoList(I) Is Nothing Then Return String.Empty
            If TypeOf PseudoList(I) Is Microsoft.Office.Interop.Excel.Range Then
                PseudoList(I) = DirectCast(DirectCast(PseudoList(I), Microsoft.Office.Interop.Excel.Range).Cells(1, 1), Microsoft.Office.Interop.Excel.Range).Value
                If PseudoList(I) Is Nothing Then Return String.Empty
            End If

            Select Case True
                Case TypeOf PseudoList(I) Is Double
                    Dim TestValue As Double = DirectCast(PseudoList(I), Double)
                    ' Zero and negative numbers are rejected here. This also lets a StrikeValue of
                    ' 0 mean "not found yet" further down.
                    If TestValue <= 0 Then Return ErrValue()
                    Numbers.Add(TestValue)
                Case TypeOf PseudoList(I) Is Date
                    Dates.Add(DirectCast(PseudoList(I), Date))
                Case TypeOf PseudoList(I) Is String
                    Dim TestValue As String
                    TestValue = DirectCast(PseudoList(I), String)
                    If String.IsNullOrEmpty(TestValue) Then Return String.Empty

                    Select Case TestValue.ToUpperInvariant
                        Case "C", "P", "CALL", "PUT"
                            CallsPuts.Add(TestValue)
                        Case Else
                            Strings.Add(TestValue)
                    End Select
                Case Else
                    Return ErrValue()
            End Select
        Next

        'Check for array entries valid (expDate, symbol, or call/put). The rest we'll act on after examining strings
        Select Case Dates.Count
            Case 0 'ok
            Case 1
                ExpDateValue = Dates(0)
            Case Else
                Return ErrValue()
        End Select

        'What if the user put the expdate in the bottom numeric field? Sort it out
        Select Case Numbers.Count
            Case 0 '....
            Case 1 : StrikeValue = Numbers(0)
            Case 2
                ' Two numbers are only allowed when one of them must be the expiry, so a Date
                ' argument already supplied makes the input contradictory.
                If ExpDateValue > Date.MinValue Then Return ErrValue()
                ' A number at or above this threshold is read as an OLE Automation date serial and
                ' the other number becomes the strike. If neither number reaches it, the pair
                ' cannot be sorted out.
                If Numbers(0) >= 32874 Then 'not likely that user inputs a bottom number >= 32874
                    ExpDateValue = Date.FromOADate(Numbers(0)) : StrikeValue = Numbers(1)
                ElseIf Numbers(1) >= 32874 Then
                    ExpDateValue = Date.FromOADate(Numbers(1)) : StrikeValue = Numbers(0)
                Else
                    Return ErrValue()
                End If
            Case Else
                Return ErrValue()
        End Select

        Select Case CallsPuts.Count
            Case 1
                OptionTypeValue = CallsPuts(0)
            ' With two call/put tokens, the first is taken as the symbol. This covers a ticker
            ' that is itself "C" or "P", for example "C", "P" giving symbol C and a put.
            Case 2
                SymbolValue = CallsPuts(0) : OptionTypeValue = CallsPuts(1)
            Case Else
                Return ErrValue()
        End Select

        'we might still not have a strike price or an exp date

        'A case like '6.10P130.00' calls for this pattern- use the first number if there's no strike, which is last
        If StrikeValue = 0 Then
            For I As Integer = Strings.Count - 1 To 0 Step -1
                Dim TestValue As Double
                If Double.TryParse(Strings(I), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, TestValue) Then
                    StrikeValue = TestValue : Strings.RemoveAt(I) : Exit For
                End If
            Next
        End If

        'If no exp date, we'll pick up the first parsable date.
        If ExpDateValue = Date.MinValue Then
            For I As Integer = Strings.Count - 1 To 0 Step -1
                Dim TestValue As Date
                If Date.TryParseExact(Strings(I), {"yyyy-MM-dd", "yyMMdd", "yyyyMMdd", "MMMdd,yy", "MMMdd\'yy", "M/d/yy", "M/d/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.NoCurrentDateDefault, TestValue) Then
                    ExpDateValue = TestValue : Strings.RemoveAt(I) : Exit For
                End If
            Next
        End If

        ' Exactly one string must be left over, and it becomes the symbol. With none left, the
        ' symbol must already have come from a pair of call/put tokens.
        Select Case Strings.Count
            Case 1
                SymbolValue = Strings(0)
            Case 0
                If String.IsNullOrEmpty(SymbolValue) Then
                    Return ErrValue()
                End If

            Case Else
                Return ErrValue()
        End Select

        ' This resolves to the private shared overload because every argument now has a concrete
        ' type. The private overload is the one that does the formatting.
        Return OptionCode(SymbolValue, ExpDateValue, OptionTypeValue, StrikeValue)

    End Function

    ''' <summary>
    ''' Formats the parts as the uppercase symbol, yyMMdd, the first letter of the option type, and
    ''' the strike times 1000 padded to eight digits. A strike of 150.5 becomes "00150500". A blank
    ''' symbol or option type gives an empty string.
    ''' </summary>
    Private Shared Function OptionCode(ByVal symbol As String, ByVal expDate As Date, ByVal optionType As String, ByVal strike As Double) As Object

        If String.IsNullOrEmpty(symbol) Then Return String.Empty
        If String.IsNullOrEmpty(optionType) Then Return String.Empty
        If strike = 0 Then Return ErrValue()
        Select Case optionType.Substring(0, 1).ToUpperInvariant
            Case "C", "P"
                Return symbol.ToUpperInvariant & expDate.ToString("yyMMdd", System.Globalization.CultureInfo.InvariantCulture) & optionType.Substring(0, 1).ToUpperInvariant & (strike * 1000D).ToString("00000000", System.Globalization.CultureInfo.InvariantCulture)
            Case Else
                Return ErrValue()
        End Select

    End Function

    ''' <summary>
    ''' Uses the same way of finding the parts as ParseOptionCode and returns the text before the
    ''' six date digits, trimmed and with one leading dot removed. For example,
    ''' "AAPL240119C00150000" gives "AAPL".
    ''' </summary>
    Public Function OptionSymbol(ByVal OptionCode As String) As Object Implements IXLFunctions.OptionSymbol

        If String.IsNullOrEmpty(OptionCode) Then Return String.Empty
        ' The first 1 or 2 is taken as the start of the two-digit year. The first C or P at or
        ' after that point marks the option type.
        Dim IndexOf As Integer = OptionCode.IndexOfAny({"1"c, "2"c})
        If IndexOf < 0 Then Return ErrValue()
        IndexOf = OptionCode.IndexOfAny({"C"c, "P"c}, IndexOf)
        ' The index must be at least 7 so that there is room for one symbol character plus six
        ' date digits, and the C or P cannot be the last character because a strike has to follow
        ' it.
        If IndexOf < 7 OrElse IndexOf = (OptionCode.Length - 1) Then Return ErrValue()
        Dim Result As String = OptionCode.Substring(0, (IndexOf - 6)).Trim
        If (Result.Length > 1) AndAlso Result.StartsWith(".", StringComparison.Ordinal) Then Result = Result.Substring(1)
        Return Result

    End Function

    ''' <summary>
    ''' Works the same way as OptionSymbol but also removes one trailing 1, 2, 7 or 8 from a symbol
    ''' longer than one character. For example, "ABC1" gives "ABC".
    ''' </summary>
    Public Function OptionStockSymbol(ByVal OptionCode As String) As Object Implements IXLFunctions.OptionStockSymbol

        If String.IsNullOrEmpty(OptionCode) Then Return String.Empty
        Dim IndexOf As Integer = OptionCode.IndexOfAny({"1"c, "2"c})
        If IndexOf < 0 Then Return ErrValue()
        IndexOf = OptionCode.IndexOfAny({"C"c, "P"c}, IndexOf)
        If IndexOf < 7 OrElse IndexOf = (OptionCode.Length - 1) Then Return ErrValue()
        Dim Result As String = OptionCode.Substring(0, (IndexOf - 6)).Trim
        If (Result.Length > 1) AndAlso Result.StartsWith(".", StringComparison.Ordinal) Then Result = Result.Substring(1)
        If (Result.Length > 1) AndAlso (Result.Substring(Result.Length - 1, 1).IndexOfAny({"1"c, "2"c, "7"c, "8"c}) = 0) Then Result = Result.Substring(0, Result.Length - 1)
        Return Result

    End Function

    ''' <summary>
    ''' Returns a Date, or ErrValue when the six characters before the C or P are not a valid
    ''' yyMMdd.
    ''' </summary>
    Public Function OptionExpDate(ByVal OptionCode As String) As Object Implements IXLFunctions.OptionExpDate

        If String.IsNullOrEmpty(OptionCode) Then Return String.Empty
        Dim IndexOf As Integer = OptionCode.IndexOfAny({"1"c, "2"c})
        If IndexOf < 0 Then Return ErrValue()
        IndexOf = OptionCode.IndexOfAny({"C"c, "P"c}, IndexOf)
        If IndexOf < 7 OrElse IndexOf = (OptionCode.Length - 1) Then Return ErrValue()
        Dim Result As Date
        If Not Date.TryParseExact(OptionCode.Substring(IndexOf - 6, 6), "yyMMdd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.NoCurrentDateDefault, Result) Then Return ErrValue()
        Return Result

    End Function

    ''' <summary>
    ''' The earlier search only stops at an uppercase C or P, so anything other than C here must be
    ''' P.
    ''' </summary>
    Public Function OptionType(ByVal OptionCode As String) As Object Implements IXLFunctions.OptionType

        If String.IsNullOrEmpty(OptionCode) Then Return String.Empty
        Dim IndexOf As Integer = OptionCode.IndexOfAny({"1"c, "2"c})
        If IndexOf < 0 Then Return ErrValue()
        IndexOf = OptionCode.IndexOfAny({"C"c, "P"c}, IndexOf)
        If IndexOf < 7 OrElse IndexOf = (OptionCode.Length - 1) Then Return ErrValue()
        If OptionCode.Substring(IndexOf, 1) = "C" Then Return "CALL" Else Return "PUT"

    End Function

    ''' <summary>
    ''' A blank code returns Nothing here, whereas the other accessors return an empty string.
    ''' </summary>
    Public Function OptionStrike(ByVal OptionCode As String) As Object Implements IXLFunctions.OptionStrike

        If String.IsNullOrEmpty(OptionCode) Then Return Nothing
        Dim IndexOf As Integer = OptionCode.IndexOfAny({"1"c, "2"c})
        If IndexOf < 0 Then Return ErrValue()
        IndexOf = OptionCode.IndexOfAny({"C"c, "P"c}, IndexOf)
        If IndexOf < 7 OrElse IndexOf = (OptionCode.Length - 1) Then Return ErrValue()
        Dim Result As Double
        Dim StrikePrice = OptionCode.Substring(IndexOf + 1)
        If Not Double.TryParse(StrikePrice, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, Result) Then Return ErrValue()

        ' A strike written without a decimal point is scaled by its digit count. Eight digits are
        ' divided by 1000, seven by 100 and six by 10, and any other length is kept as written.
        ' For example, "00150000" gives 150, while "150" stays 150.
        If StrikePrice.IndexOf("."c) < 0 Then
            Select Case StrikePrice.Length
                Case 8 : Result /= 1000D
                Case 7 : Result /= 100D
                Case 6 : Result /= 10D
                Case Else
            End Select
        End If
        Return Result

    End Function

    ''' <summary>
    ''' The shared parser used by both TOS conversions. It returns False instead of an error value,
    ''' so the callers decide how to report the failure. The ByRef outputs are only meaningful when
    ''' it returns True. For example, "AAPL240119C00150000" finds the C at index 10 and gives AAPL,
    ''' 2024-01-19, CALL and 150.
    ''' </summary>
    Friend Shared Function ParseOptionCode(ByVal OptionCode As String, ByRef Symbol As String, ByRef ExpDate As Date, ByRef OptionType As String, ByRef Strike As Double) As Boolean

        If String.IsNullOrEmpty(OptionCode) Then Return False
        Dim IndexOf As Integer = OptionCode.IndexOfAny({"1"c, "2"c})
        If IndexOf < 0 Then Return False
        IndexOf = OptionCode.IndexOfAny({"C"c, "P"c}, IndexOf)
        If IndexOf < 7 OrElse IndexOf = OptionCode.Length - 1 Then Return False

        If OptionCode.Substring(IndexOf, 1) = "C" Then OptionType = "CALL" Else OptionType = "PUT"
        ' A failed date parse returns False before Strike and Symbol are assigned.
        If Not Date.TryParseExact(OptionCode.Substring(IndexOf - 6, 6), "yyMMdd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.NoCurrentDateDefault, ExpDate) Then Return False

        Dim StrikePrice = OptionCode.Substring(IndexOf + 1)
        ' Only leading white space and a decimal point are allowed, so a sign, trailing text or
        ' thousands separators make the parse fail.
        If Not Double.TryParse(StrikePrice, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, Strike) Then Return False

        If StrikePrice.IndexOf("."c) < 0 Then
            Select Case OptionCode.Substring(IndexOf + 1).Length
                Case 8 : Strike = Strike / 1000D
                Case 7 : Strike = Strike / 100D
                Case 6 : Strike = Strike / 10D
                Case Else
            End Select
        End If
        ' The symbol is not trimmed here, unlike in OptionSymbol. Only one leading dot is
        ' stripped, which is what lets codes produced by OptionCodeToTOS be parsed back.
        Symbol = OptionCode.Substring(0, (IndexOf - 6))
        If (Symbol.Length > 1) AndAlso Symbol.StartsWith(".", StringComparison.Ordinal) Then Symbol = Symbol.Substring(1)
        Return True

    End Function

#End Region

#Region "IDTExtensibility2"

    Public Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As Extensibility.ext_ConnectMode, ByVal AddInInst As Object, ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnConnection

        ' TryCast leaves Application as Nothing when the host is not Excel, so no exception is
        ' thrown on connection.
        Me.Application = TryCast(Application, Microsoft.Office.Interop.Excel.Application)
    End Sub

    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        ' Clearing the reference makes ConnectAddIn return False after disconnection.
        Me.Application = Nothing
    End Sub

    Public Sub OnStartupComplete(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete

    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub

    Public Sub OnBeginShutdown(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown

    End Sub

#End Region

#Region "Registry"

    ''' <summary>
    ''' Called during COM registration. It adds an empty Programmable key under this class's CLSID,
    ''' then points the InprocServer32 default value at mscoree.dll in the system directory. The
    ''' Programmable key is created first and closed at once because it only needs to exist.
    ''' </summary>
    <ComRegisterFunctionAttribute()> _
    Private Shared Sub RegisterFunction(ByVal type As Type)
        ' Add the programmable subkey to the CLSID key
        Registry.ClassesRoot.CreateSubKey(GetSubKeyName(type, "Programmable")).Close()

        ' Get a reference to the key that was just created
        Using regKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(XLFunctions.GetSubKeyName(type, "InprocServer32"), True)    'the 'true' makes the resulting key writeable
            ' insert the fully qualified path to mscoree.dll
            regKey.SetValue("", Environment.SystemDirectory + "\mscoree.dll", RegistryValueKind.String)
        End Using
    End Sub

    <ComUnregisterFunctionAttribute()> _
    Private Shared Sub UnregisterFunction(ByVal type As Type)
        ' The False argument means unregistering does not throw when the key is already absent.
        Registry.ClassesRoot.DeleteSubKey(GetSubKeyName(type, "Programmable"), False)
    End Sub


    ''' <summary>
    ''' Builds a key path of the form CLSID\{GUID}\subKeyName, with the GUID text in upper case and
    ''' wrapped in braces.
    ''' </summary>
    Private Shared Function GetSubKeyName(ByVal type As Type, ByVal subKeyName As String) As String
        Dim s As New StringBuilder
        s.Append("CLSID\{")
        s.Append(type.GUID.ToString.ToUpperInvariant)
        s.Append("}\")
        s.Append(subKeyName)
        Return s.ToString
    End Function

#End Region

End Class
End Namespace
