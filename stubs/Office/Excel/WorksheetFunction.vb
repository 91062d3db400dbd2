' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the WorksheetFunction object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>COUNTA, COUNTIF, TEXT and TRANSPOSE.</summary>
    Public Class WorksheetFunction
        Friend _Application As Application

        Public Function CountA(Arg1 As Object, Optional Arg2 As Object = Nothing, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing, Optional Arg6 As Object = Nothing, Optional Arg7 As Object = Nothing, Optional Arg8 As Object = Nothing, Optional Arg9 As Object = Nothing, Optional Arg10 As Object = Nothing, Optional Arg11 As Object = Nothing, Optional Arg12 As Object = Nothing, Optional Arg13 As Object = Nothing, Optional Arg14 As Object = Nothing, Optional Arg15 As Object = Nothing, Optional Arg16 As Object = Nothing, Optional Arg17 As Object = Nothing, Optional Arg18 As Object = Nothing, Optional Arg19 As Object = Nothing, Optional Arg20 As Object = Nothing, Optional Arg21 As Object = Nothing, Optional Arg22 As Object = Nothing, Optional Arg23 As Object = Nothing, Optional Arg24 As Object = Nothing, Optional Arg25 As Object = Nothing, Optional Arg26 As Object = Nothing, Optional Arg27 As Object = Nothing, Optional Arg28 As Object = Nothing, Optional Arg29 As Object = Nothing, Optional Arg30 As Object = Nothing) As Double
            Dim count As Double = 0
            For Each arg As Object In {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15, Arg16, Arg17, Arg18, Arg19, Arg20, Arg21, Arg22, Arg23, Arg24, Arg25, Arg26, Arg27, Arg28, Arg29, Arg30}
                If TypeOf arg Is Range Then
                    count += CType(arg, Range)._Sheet.KeysIn(CType(arg, Range)._Areas, True).Count
                ElseIf TypeOf arg Is Array Then
                    count += CType(arg, Array).Cast(Of Object).Count(Function(o) o IsNot Nothing)
                ElseIf Not IsMissing(arg) Then
                    count += 1
                End If
            Next
            Return count
        End Function

        Public Function CountIf(Arg1 As Range, Arg2 As Object) As Double
            Dim sheet As Worksheet = Arg1._Sheet
            Return sheet.KeysIn(Arg1._Areas, True).Where(Function(k) MatchesCriteria(sheet.CellValue(CInt(k \ KeyBase), CInt(k Mod KeyBase), 0), Arg2)).Count()
        End Function

        Public Function Text(Arg1 As Object, Arg2 As String) As String
            Return FormatText(ToStored(If(TypeOf Arg1 Is Range, CType(Arg1, Range).Value, Arg1), "General"), Arg2)
        End Function

        ''' <summary>Rows become columns; a one-dimensional array becomes one column. The result is 1-based.</summary>
        Public Function Transpose(Arg1 As Object) As Object
            Dim source As Object = If(TypeOf Arg1 Is Range, CType(Arg1, Range).Value, Arg1)
            Dim arr As Array = TryCast(source, Array)
            If arr Is Nothing Then Return source
            Dim rows As Integer = If(arr.Rank = 1, arr.Length, arr.GetLength(1))
            Dim columns As Integer = If(arr.Rank = 1, 1, arr.GetLength(0))
            Dim result As Object(,) = CType(Array.CreateInstance(GetType(Object), {rows, columns}, {1, 1}), Object(,))
            For i As Integer = 0 To rows - 1
                For j As Integer = 0 To columns - 1
                    result(i + 1, j + 1) = If(arr.Rank = 1, arr.GetValue(arr.GetLowerBound(0) + i), arr.GetValue(arr.GetLowerBound(0) + j, arr.GetLowerBound(1) + i))
                Next
            Next
            Return result
        End Function
    End Class

End Namespace
