' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Names object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The names of a workbook (all of them) or of one sheet (_Scope).</summary>
    Public Class Names
        Implements IEnumerable

        Friend _Workbook As Workbook
        Friend _Scope As Worksheet

        ''' <summary>Adds a name (or changes the one of that name); "Sheet!Name" or a sheet's Names makes it sheet-level.</summary>
        Public Function Add(Optional Name As Object = Nothing, Optional RefersTo As Object = Nothing, Optional Visible As Object = Nothing, Optional MacroType As Object = Nothing, Optional ShortcutKey As Object = Nothing, Optional Category As Object = Nothing, Optional NameLocal As Object = Nothing, Optional RefersToLocal As Object = Nothing, Optional CategoryLocal As Object = Nothing, Optional RefersToR1C1 As Object = Nothing, Optional RefersToR1C1Local As Object = Nothing) As Name
            Dim sheetName As String = Nothing
            Dim bare As String = SplitSheet(CStr(If(IsMissing(Name), NameLocal, Name)), sheetName)
            Dim scope As Worksheet = If(sheetName Is Nothing, _Scope, _Workbook.FindSheet(sheetName))
            ' No length is checked in this stub, unlike Excel, which rejects a name longer than
            ' 255 characters.
            If bare = "" OrElse Not Text.RegularExpressions.Regex.IsMatch(bare, "^[\p{L}_\\][\p{L}\p{N}_.\\]*$") OrElse ParseAreas(bare, Nothing) IsNot Nothing Then Throw Fail("The syntax of this name isn't correct.")
            Dim result As Name = _Workbook.NameList.FirstOrDefault(Function(n) n._Scope Is scope AndAlso String.Equals(n._Name, bare, StringComparison.OrdinalIgnoreCase))
            If result Is Nothing Then
                result = New Name With {._Workbook = _Workbook, ._Scope = scope, ._Name = bare}
                _Workbook.NameList.Add(result)
            End If
            ' RefersToR1C1 and RefersToR1C1Local are ignored in this stub, while Excel takes the
            ' reference from them when RefersTo is omitted.
            result.RefersTo = If(IsMissing(RefersTo), RefersToLocal, RefersTo)
            If Not IsMissing(Visible) Then result.Visible = CBool(Visible)
            Return result
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ''' <summary>A name by position or by name ("Sheet!Name" for a sheet-level one); fails when missing.</summary>
        Public Function Item(Optional Index As Object = Nothing, Optional IndexLocal As Object = Nothing, Optional RefersTo As Object = Nothing) As Name
            ' The RefersTo argument is ignored in this stub, while in Excel it finds a name by
            ' what it refers to.
            Dim key As Object = If(IsMissing(Index), IndexLocal, Index)
            If TypeOf key Is String Then
                Dim found As Name = _Workbook.FindName(CStr(key), _Scope)
                If found Is Nothing OrElse (_Scope IsNot Nothing AndAlso found._Scope IsNot _Scope) Then Throw Fail("Application-defined or object-defined error")
                Return found
            End If
            Return CType(FindItem(Items, key), Name)
        End Function

        Friend ReadOnly Property Items As List(Of Object)
            Get
                Return _Workbook.NameList.Where(Function(n) _Scope Is Nothing OrElse n._Scope Is _Scope).Cast(Of Object).ToList()
            End Get
        End Property

        Friend Function ItemAt(index As Object) As Object
            Return Item(index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

End Namespace
