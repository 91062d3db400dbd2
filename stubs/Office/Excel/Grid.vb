' Stand-in for Excel's primary interop assembly: the cell grid behind the worksheets (cells, areas,
' A1 and R1C1 addresses, value conversion, simple formula evaluation) that Range, Worksheet and Name share.

Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A rectangle of cells, 1-based and inclusive.</summary>
    Friend Structure Area
        Friend R1 As Integer
        Friend C1 As Integer
        Friend R2 As Integer
        Friend C2 As Integer

        Friend Sub New(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.R1 = Math.Min(r1, r2) : Me.R2 = Math.Max(r1, r2)
            Me.C1 = Math.Min(c1, c2) : Me.C2 = Math.Max(c1, c2)
        End Sub

        Friend ReadOnly Property Rows As Integer
            Get
                Return R2 - R1 + 1
            End Get
        End Property

        Friend ReadOnly Property Columns As Integer
            Get
                Return C2 - C1 + 1
            End Get
        End Property

        Friend ReadOnly Property EntireRows As Boolean
            Get
                Return C1 = 1 AndAlso C2 = MaxColumn
            End Get
        End Property

        Friend ReadOnly Property EntireColumns As Boolean
            Get
                Return R1 = 1 AndAlso R2 = MaxRow
            End Get
        End Property

        Friend Function Contains(r As Integer, c As Integer) As Boolean
            Return r >= R1 AndAlso r <= R2 AndAlso c >= C1 AndAlso c <= C2
        End Function

        Friend Function Intersects(other As Area) As Boolean
            Return other.R1 <= R2 AndAlso other.R2 >= R1 AndAlso other.C1 <= C2 AndAlso other.C2 >= C1
        End Function

        Friend Function Intersection(other As Area) As Area
            Return New Area(Math.Max(R1, other.R1), Math.Max(C1, other.C1), Math.Min(R2, other.R2), Math.Min(C2, other.C2))
        End Function
    End Structure

    ''' <summary>What one cell holds: a constant or a formula, and its formats.</summary>
    Friend Class Cell
        Friend Value As Object
        Friend Formula As String
        Friend Styles As New Dictionary(Of String, Object)
        Friend Validation As Validation
        Friend Comment As Comment

        Friend ReadOnly Property IsBlank As Boolean
            Get
                Return Value Is Nothing AndAlso Formula Is Nothing
            End Get
        End Property

        Friend ReadOnly Property IsUnused As Boolean
            Get
                Return IsBlank AndAlso Styles.Count = 0 AndAlso Validation Is Nothing AndAlso Comment Is Nothing
            End Get
        End Property

        Friend Function Clone() As Cell
            Return New Cell With {.Value = Value, .Formula = Formula, .Styles = New Dictionary(Of String, Object)(Styles), .Validation = Validation, .Comment = Comment}
        End Function
    End Class

    Friend Module Xl
        Friend Const MaxRow As Integer = 1048576
        Friend Const MaxColumn As Integer = 16384
        ''' <summary>0x800A03EC, the HRESULT of Excel's failed methods.</summary>
        Friend Const ExcelError As Integer = -2146827284
        ''' <summary>Cell keys are row * KeyBase + column.</summary>
        Friend Const KeyBase As Long = 16385

        Friend Function Fail(message As String) As COMException
            Return New COMException(message, ExcelError)
        End Function

        Friend Function IsMissing(value As Object) As Boolean
            Return value Is Nothing OrElse TypeOf value Is Global.System.Reflection.Missing
        End Function

        Friend Function Flag(value As Object, defaultValue As Boolean) As Boolean
            If IsMissing(value) Then Return defaultValue
            Return CBool(value)
        End Function

#Region "Addresses"
        Friend Function ColumnName(column As Integer) As String
            Dim s As String = ""
            Do While column > 0
                Dim m As Integer = (column - 1) Mod 26
                s = ChrW(65 + m) & s
                column = (column - m) \ 26
            Loop
            Return s
        End Function

        Friend Function ColumnNumber(letters As String) As Integer
            Dim n As Integer = 0
            For Each ch As Char In letters.ToUpperInvariant()
                n = n * 26 + (AscW(ch) - 64)
            Next
            Return n
        End Function

        Friend Function QuoteSheet(name As String) As String
            If Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_.]*$") AndAlso Not Regex.IsMatch(name, "^[A-Za-z]{1,3}\d+$") Then Return name
            Return "'" & name.Replace("'", "''") & "'"
        End Function

        Friend Function FormatArea(a As Area, rowAbsolute As Boolean, columnAbsolute As Boolean) As String
            Dim rd As String = If(rowAbsolute, "$", "")
            Dim cd As String = If(columnAbsolute, "$", "")
            If a.EntireColumns Then Return cd & ColumnName(a.C1) & ":" & cd & ColumnName(a.C2)
            If a.EntireRows Then Return rd & a.R1 & ":" & rd & a.R2
            Dim first As String = cd & ColumnName(a.C1) & rd & a.R1
            If a.R1 = a.R2 AndAlso a.C1 = a.C2 Then Return first
            Return first & ":" & cd & ColumnName(a.C2) & rd & a.R2
        End Function

        Friend Function FormatAreaR1C1(a As Area) As String
            If a.EntireColumns Then Return "C" & a.C1 & If(a.C2 <> a.C1, ":C" & a.C2, "")
            If a.EntireRows Then Return "R" & a.R1 & If(a.R2 <> a.R1, ":R" & a.R2, "")
            Dim first As String = "R" & a.R1 & "C" & a.C1
            If a.R1 = a.R2 AndAlso a.C1 = a.C2 Then Return first
            Return first & ":R" & a.R2 & "C" & a.C2
        End Function

        ''' <summary>Splits at the commas outside quotes.</summary>
        Private Function SplitTopLevel(text As String, separator As Char) As List(Of String)
            Dim parts As New List(Of String)
            Dim quoted As Boolean = False
            Dim start As Integer = 0
            For i As Integer = 0 To text.Length - 1
                If text(i) = "'"c OrElse text(i) = """"c Then quoted = Not quoted
                If text(i) = separator AndAlso Not quoted Then
                    parts.Add(text.Substring(start, i - start))
                    start = i + 1
                End If
            Next
            parts.Add(text.Substring(start))
            Return parts
        End Function

        ''' <summary>Separates "Sheet!ref" or "'My Sheet'!ref"; sheetName stays Nothing without a prefix.</summary>
        Friend Function SplitSheet(text As String, ByRef sheetName As String) As String
            text = text.Trim()
            If text.StartsWith("'", StringComparison.Ordinal) Then
                Dim i As Integer = text.IndexOf("'!", StringComparison.Ordinal)
                If i > 0 Then
                    sheetName = text.Substring(1, i - 1).Replace("''", "'")
                    Return text.Substring(i + 2)
                End If
            End If
            Dim j As Integer = text.LastIndexOf("!"c)
            If j > 0 Then
                sheetName = text.Substring(0, j)
                If sheetName.StartsWith("[", StringComparison.Ordinal) Then sheetName = sheetName.Substring(sheetName.IndexOf("]"c) + 1)
                Return text.Substring(j + 1)
            End If
            Return text
        End Function

        Private ReadOnly TokenPattern As New Regex("^\$?([A-Za-z]{0,3})\$?(\d*)$")

        ''' <summary>Parses "A1", "$A$1:B2", "A:C", "5:6", "A1,C3", each part with an optional sheet prefix.
        ''' Returns Nothing when the text is not an address.</summary>
        Friend Function ParseAreas(text As String, ByRef sheetName As String) As List(Of Area)
            If String.IsNullOrEmpty(text) Then Return Nothing
            If text.StartsWith("=", StringComparison.Ordinal) Then text = text.Substring(1)
            Dim result As New List(Of Area)
            For Each part As String In SplitTopLevel(text, ","c)
                Dim partSheet As String = Nothing
                Dim ref As String = SplitSheet(part, partSheet)
                If partSheet IsNot Nothing Then
                    If sheetName IsNot Nothing AndAlso Not String.Equals(sheetName, partSheet, StringComparison.OrdinalIgnoreCase) Then Return Nothing
                    sheetName = partSheet
                End If
                Dim tokens As String() = ref.Split(":"c)
                If tokens.Length > 2 Then Return Nothing
                Dim m1 As Match = TokenPattern.Match(tokens(0).Trim())
                Dim m2 As Match = TokenPattern.Match(tokens(tokens.Length - 1).Trim())
                If Not m1.Success OrElse Not m2.Success Then Return Nothing
                Dim col1 As String = m1.Groups(1).Value, row1 As String = m1.Groups(2).Value
                Dim col2 As String = m2.Groups(1).Value, row2 As String = m2.Groups(2).Value
                Dim a As Area
                If col1 <> "" AndAlso row1 <> "" AndAlso col2 <> "" AndAlso row2 <> "" Then
                    a = New Area(CInt(row1), ColumnNumber(col1), CInt(row2), ColumnNumber(col2))
                ElseIf tokens.Length = 2 AndAlso row1 = "" AndAlso row2 = "" AndAlso col1 <> "" AndAlso col2 <> "" Then
                    a = New Area(1, ColumnNumber(col1), MaxRow, ColumnNumber(col2))
                ElseIf tokens.Length = 2 AndAlso col1 = "" AndAlso col2 = "" AndAlso row1 <> "" AndAlso row2 <> "" Then
                    a = New Area(CInt(row1), 1, CInt(row2), MaxColumn)
                Else
                    Return Nothing
                End If
                If a.R1 < 1 OrElse a.R2 > MaxRow OrElse a.C1 < 1 OrElse a.C2 > MaxColumn Then Return Nothing
                result.Add(a)
            Next
            Return result
        End Function
#End Region

#Region "Values"
        ''' <summary>Converts a written value the way Excel stores it: numbers as Double, "" as empty,
        ''' text that reads as a number or a date (ISO, or the application's M/d/yyyy form, as Formula
        ''' reads dates) as one unless the cell is formatted as text.</summary>
        Friend Function ToStored(value As Object, numberFormat As String) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse TypeOf value Is Global.System.Reflection.Missing Then Return Nothing
            Select Case Type.GetTypeCode(value.GetType())
                Case TypeCode.String
                    Dim s As String = CStr(value)
                    If s = "" Then Return Nothing
                    If numberFormat = "@" Then Return s
                    If s.StartsWith("'", StringComparison.Ordinal) Then Return s.Substring(1)
                    Dim d As Double
                    ' NumberStyles.Float takes no thousands separator, currency sign or percent
                    ' sign, so text such as 1,000 (in a culture that groups with commas) or 50%
                    ' stays text in this stub, unlike Excel, which stores 1000 and 0.5.
                    If Double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, d) Then Return d
                    If String.Equals(s, "TRUE", StringComparison.OrdinalIgnoreCase) Then Return True
                    If String.Equals(s, "FALSE", StringComparison.OrdinalIgnoreCase) Then Return False
                    Dim dt As Date
                    ' Only these layouts are read, so a time alone such as 12:30, or a date
                    ' written as 1-Jan-2020, stays text in this stub, while Excel stores both as
                    ' serial numbers.
                    If Date.TryParseExact(s, {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "M/d/yyyy", "M/d/yyyy H:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt
                    Return s
                Case TypeCode.Boolean, TypeCode.DateTime, TypeCode.Double
                    Return value
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Decimal
                    Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
                Case TypeCode.Char
                    Return value.ToString()
            End Select
            If TypeOf value Is ErrorWrapper Then Return value
            If TypeOf value Is TimeSpan Then Return CType(value, TimeSpan).TotalDays
            Return value.ToString()
        End Function

        ''' <summary>What Value returns for a stored value: errors come back as their Int32 code, as COM
        ''' interop hands them to .NET.</summary>
        Friend Function FromStored(value As Object) As Object
            If TypeOf value Is ErrorWrapper Then Return CType(value, ErrorWrapper).ErrorCode
            Return value
        End Function

        Friend Function ToValue2(value As Object) As Object
            If TypeOf value Is Date Then Return CDate(value).ToOADate()
            Return value
        End Function

        Friend Function ErrorText(code As Integer) As String
            Select Case code
                Case -2146826281 : Return "#DIV/0!"
                Case -2146826246 : Return "#N/A"
                Case -2146826259 : Return "#NAME?"
                Case -2146826288 : Return "#NULL!"
                Case -2146826252 : Return "#NUM!"
                Case -2146826265 : Return "#REF!"
                Case Else : Return "#VALUE!"
            End Select
        End Function

        ''' <summary>The text a cell shows for a value under a number format.</summary>
        Friend Function FormatText(value As Object, numberFormat As String) As String
            If value Is Nothing Then Return ""
            If TypeOf value Is ErrorWrapper Then Return ErrorText(CType(value, ErrorWrapper).ErrorCode)
            ' An error as Value hands it out (numbers are Doubles).
            If TypeOf value Is Integer Then Return ErrorText(CInt(value))
            If TypeOf value Is Boolean Then Return If(CBool(value), "TRUE", "FALSE")
            If TypeOf value Is String Then Return CStr(value)
            Dim format As String = If(String.IsNullOrEmpty(numberFormat) OrElse numberFormat = "@", "General", numberFormat)
            ' G10 gives at most ten significant digits and switches to .NET's exponent form, so
            ' 12345678901 shows as 1.23456789E+10 here, while Excel's General shows up to 11
            ' characters, giving 12345678901 in a wide enough column and forms such as 1.23457E+11
            ' beyond that.
            If format = "General" AndAlso TypeOf value Is Double Then Return CDbl(value).ToString("G10", CultureInfo.CurrentCulture)
            If format = "General" AndAlso TypeOf value Is Date Then format = DateFormat(CDate(value))
            Try
                Return New ExcelNumberFormat.NumberFormat(format).Format(value, CultureInfo.CurrentCulture, False)
            Catch ex As Exception
                Return Convert.ToString(value, CultureInfo.CurrentCulture)
            End Try
        End Function

        Friend Function DateFormat(value As Date) As String
            Return If(value.TimeOfDay = TimeSpan.Zero, "m/d/yyyy", "m/d/yyyy h:mm")
        End Function

        ''' <summary>Formula text of a constant, as Range.Formula reads it.</summary>
        Friend Function ConstantText(value As Object) As String
            If value Is Nothing Then Return ""
            ' R keeps up to 17 significant digits, so a stored 0.30000000000000004 reads as that
            ' text here, while Excel's Formula shows at most 15 significant digits, giving 0.3.
            If TypeOf value Is Double Then Return CDbl(value).ToString("R", CultureInfo.InvariantCulture)
            If TypeOf value Is Date Then Return CDate(value).ToString("M/d/yyyy" & If(CDate(value).TimeOfDay = TimeSpan.Zero, "", " H:mm:ss"), CultureInfo.InvariantCulture)
            Return FormatText(value, "General")
        End Function

        ''' <summary>Excel's sort order: numbers and dates, then text (no case), then logicals, then errors.</summary>
        Friend Function CompareValues(a As Object, b As Object, matchCase As Boolean) As Integer
            Dim ra As Integer = Rank(a), rb As Integer = Rank(b)
            If ra <> rb Then Return ra.CompareTo(rb)
            Select Case ra
                Case 0 : Return CDbl(ToValue2(a)).CompareTo(CDbl(ToValue2(b)))
                Case 1 : Return String.Compare(CStr(a), CStr(b), If(matchCase, StringComparison.CurrentCulture, StringComparison.CurrentCultureIgnoreCase))
                ' Negating Boolean.CompareTo puts TRUE before FALSE (TRUE against FALSE gives 1 *
                ' -1 = -1) in this stub, unlike Excel's ascending order, which puts FALSE first.
                Case 2 : Return CBool(a).CompareTo(CBool(b)) * -1
            End Select
            Return 0
        End Function

        Private Function Rank(v As Object) As Integer
            If TypeOf v Is Double OrElse TypeOf v Is Date Then Return 0
            If TypeOf v Is String Then Return 1
            If TypeOf v Is Boolean Then Return 2
            If TypeOf v Is ErrorWrapper Then Return 3
            Return 4
        End Function

        ''' <summary>Excel's criteria text as AutoFilter and COUNTIF read it: "=x", "&lt;&gt;x", "&gt;5", wildcards * and ?.</summary>
        Friend Function MatchesCriteria(value As Object, criteria As Object) As Boolean
            If Not TypeOf criteria Is String Then
                If criteria Is Nothing Then Return value Is Nothing
                Return CompareValues(value, ToStored(criteria, "General"), False) = 0 AndAlso value IsNot Nothing
            End If
            Dim text As String = CStr(criteria)
            Dim op As String = "="
            For Each candidate As String In {"<>", ">=", "<=", "=", ">", "<"}
                If text.StartsWith(candidate, StringComparison.Ordinal) Then
                    op = candidate
                    text = text.Substring(candidate.Length)
                    Exit For
                End If
            Next
            If text = "" Then Return If(op = "<>", value IsNot Nothing, value Is Nothing)
            Dim target As Object = ToStored(text, "General")
            Dim equal As Boolean
            If TypeOf target Is String AndAlso (text.Contains("*") OrElse text.Contains("?")) Then
                ' A tilde stays literal and the character after it is still a wildcard, so ~*
                ' matches any text that starts with a tilde in this stub, unlike Excel, where ~*
                ' and ~? match a literal asterisk or question mark.
                equal = value IsNot Nothing AndAlso Regex.IsMatch(FormatText(value, "General"), "^" & Regex.Escape(text).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase)
            Else
                equal = value IsNot Nothing AndAlso CompareValues(value, target, False) = 0
            End If
            Select Case op
                Case "=" : Return equal
                Case "<>" : Return Not equal
            End Select
            If value Is Nothing OrElse Rank(value) <> Rank(target) Then Return False
            Dim c As Integer = CompareValues(value, target, False)
            Select Case op
                Case ">" : Return c > 0
                Case "<" : Return c < 0
                Case ">=" : Return c >= 0
                Case Else : Return c <= 0
            End Select
        End Function
#End Region

#Region "Formulas"
        Private ReadOnly A1Reference As New Regex("(?<![A-Za-z0-9_.\]])(\$?)([A-Z]{1,3})(\$?)(\d+)(?![A-Za-z0-9_(!])")
        Private ReadOnly LocalReference As New Regex("(?<![A-Za-z0-9_.\]!'])(\$?)([A-Z]{1,3})(\$?)(\d+)(?![A-Za-z0-9_(!])")
        Private ReadOnly CellReference As New Regex("(?<![A-Za-z0-9_.\]])(?:(?:'[^']+'|[A-Za-z_][A-Za-z0-9_.]*)!)?\$?[A-Z]{1,3}\$?\d+(?::\$?[A-Z]{1,3}\$?\d+)?(?![A-Za-z0-9_(!])")
        Private ReadOnly R1C1Reference As New Regex("(?<![A-Za-z0-9_.])R(\[-?\d+\]|\d*)C(\[-?\d+\]|\d*)(?![A-Za-z0-9_(!])")
        Private ReadOnly ThisRowReference As New Regex("\[@(?:\[([^\]]+)\]|([^\[\]]+))\]")

        ''' <summary>Rewrites the references outside string literals.</summary>
        Private Function RewriteReferences(formula As String, pattern As Regex, evaluator As MatchEvaluator) As String
            Dim parts As String() = formula.Split(""""c)
            For i As Integer = 0 To parts.Length - 1 Step 2
                parts(i) = pattern.Replace(parts(i), evaluator)
            Next
            Return String.Join("""", parts)
        End Function

        Friend Function ToR1C1(formula As String, row As Integer, column As Integer) As String
            Return RewriteReferences(formula, A1Reference,
                Function(m As Match)
                    Dim r As Integer = CInt(m.Groups(4).Value), c As Integer = ColumnNumber(m.Groups(2).Value)
                    Dim rowPart As String = If(m.Groups(3).Value = "$", "R" & r, If(r = row, "R", "R[" & (r - row) & "]"))
                    Dim columnPart As String = If(m.Groups(1).Value = "$", "C" & c, If(c = column, "C", "C[" & (c - column) & "]"))
                    Return rowPart & columnPart
                End Function)
        End Function

        ''' <summary>Moves a formula's references to its own sheet as an insert or delete moves the cells;
        ''' a reference to a deleted cell becomes #REF!.</summary>
        Friend Function MoveReferences(formula As String, a As Area, byRows As Boolean, insert As Boolean) As String
            ' LocalReference skips references that follow ! or ', so a formula's Sheet1!A1 that
            ' points to its own sheet is not moved on insert or delete in this stub, unlike Excel,
            ' which moves every reference to the shifted cells.
            Return RewriteReferences(formula, LocalReference,
                Function(m As Match)
                    Dim r As Integer = CInt(m.Groups(4).Value), c As Integer = ColumnNumber(m.Groups(2).Value)
                    Dim moved As Area
                    If Not _Worksheet.MoveArea(New Area(r, c, r, c), a, byRows, insert, moved) Then Return "#REF!"
                    Return m.Groups(1).Value & ColumnName(moved.C1) & m.Groups(3).Value & moved.R1
                End Function)
        End Function

        Friend Function FromR1C1(formula As String, row As Integer, column As Integer) As String
            Return RewriteReferences(formula, R1C1Reference,
                Function(m As Match)
                    Return Part(m.Groups(2).Value, column, True) & Part(m.Groups(1).Value, row, False)
                End Function)
        End Function

        Private Function Part(text As String, origin As Integer, isColumn As Boolean) As String
            Dim absolute As Boolean = text <> "" AndAlso Not text.StartsWith("[", StringComparison.Ordinal)
            Dim n As Integer = If(text = "", origin, If(absolute, CInt(text), origin + CInt(text.Trim("["c, "]"c))))
            Return If(absolute, "$", "") & If(isColumn, ColumnName(n), CStr(n))
        End Function

        ''' <summary>Rewrites a table's references to the same row, [@Column] and [@[Column name]], in a cell
        ''' of the table as the cells of its row.</summary>
        Private Function FromThisRow(formula As String, sheet As Worksheet, row As Integer, column As Integer) As String
            Dim table As ListObject = sheet._ListObjects.Cast(Of ListObject).FirstOrDefault(Function(lo) lo._Area.Contains(row, column))
            If table Is Nothing Then Return formula
            Return RewriteReferences(formula, ThisRowReference,
                Function(m As Match)
                    Dim header As ListColumn = table.ListColumns.Items.Cast(Of ListColumn).FirstOrDefault(Function(lc) String.Equals(lc.Name, m.Groups(1).Value & m.Groups(2).Value, StringComparison.OrdinalIgnoreCase))
                    Return If(header Is Nothing, "#REF!", ColumnName(header.Range.Column) & row)
                End Function)
        End Function

        ''' <summary>Evaluates a literal, a reference or a name, or an expression over literals and single
        ''' cells (ClosedXML's calculation engine), in a table cell (row, column) its references to the same row;
        ''' what it cannot evaluate reads as empty.</summary>
        Friend Function Evaluate(formula As String, sheet As Worksheet, depth As Integer, Optional row As Integer = 0, Optional column As Integer = 0) As Object
            Dim text As String = FromThisRow(formula, sheet, row, column).TrimStart("="c).Trim()
            If depth > 20 OrElse text = "" Then Return Nothing
            If text.Length >= 2 AndAlso text.StartsWith("""", StringComparison.Ordinal) AndAlso text.EndsWith("""", StringComparison.Ordinal) Then Return text.Substring(1, text.Length - 2).Replace("""""", """")
            Dim d As Double
            If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            If String.Equals(text, "TRUE", StringComparison.OrdinalIgnoreCase) Then Return True
            If String.Equals(text, "FALSE", StringComparison.OrdinalIgnoreCase) Then Return False
            Dim target As Range = sheet.Resolve(text)
            If target IsNot Nothing Then
                If target.Count = 1 Then Return target._Sheet.CellValue(target.Row, target.Column, depth + 1)
                Return Nothing
            End If
            Try
                Dim expression As String = RewriteReferences(text, CellReference,
                    Function(m As Match)
                        Dim cell As Range = sheet.Resolve(m.Value)
                        If cell Is Nothing OrElse cell.Count <> 1 Then Throw New FormatException(m.Value)
                        Dim v As Object = cell._Sheet.CellValue(cell.Row, cell.Column, depth + 1)
                        If TypeOf v Is String Then Return """" & CStr(v).Replace("""", """""") & """"
                        If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
                        Return CDbl(If(ToValue2(v), 0.0)).ToString("R", CultureInfo.InvariantCulture)
                    End Function)
                Dim result As Object = ClosedXML.Excel.XLWorkbook.EvaluateExpr(expression)
                If TypeOf result Is String OrElse TypeOf result Is Boolean OrElse TypeOf result Is Date Then Return result
                Return Convert.ToDouble(result, CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
#End Region

    End Module

End Namespace
