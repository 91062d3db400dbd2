' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the WorksheetFunction object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    Public Class WorksheetFunction

        Public Function CountA(Arg1 As Object, Optional Arg2 As Object = Nothing, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing, Optional Arg6 As Object = Nothing, Optional Arg7 As Object = Nothing, Optional Arg8 As Object = Nothing, Optional Arg9 As Object = Nothing, Optional Arg10 As Object = Nothing, Optional Arg11 As Object = Nothing, Optional Arg12 As Object = Nothing, Optional Arg13 As Object = Nothing, Optional Arg14 As Object = Nothing, Optional Arg15 As Object = Nothing, Optional Arg16 As Object = Nothing, Optional Arg17 As Object = Nothing, Optional Arg18 As Object = Nothing, Optional Arg19 As Object = Nothing, Optional Arg20 As Object = Nothing, Optional Arg21 As Object = Nothing, Optional Arg22 As Object = Nothing, Optional Arg23 As Object = Nothing, Optional Arg24 As Object = Nothing, Optional Arg25 As Object = Nothing, Optional Arg26 As Object = Nothing, Optional Arg27 As Object = Nothing, Optional Arg28 As Object = Nothing, Optional Arg29 As Object = Nothing, Optional Arg30 As Object = Nothing) As Double
            Return Nothing
        End Function

        Public Function CountIf(Arg1 As Range, Arg2 As Object) As Double
            Return Nothing
        End Function

        Public Function Text(Arg1 As Object, Arg2 As String) As String
            Return Nothing
        End Function

        Public Function Transpose(Arg1 As Object) As Object
            Return Nothing
        End Function

    End Class

End Namespace
