' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Name object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A defined name, workbook-level or sheet-level (_Scope). A reference follows the cells
    ''' through insert and delete, and turns to #REF! when they go.</summary>
    Public Class Name
        Friend _Workbook As Workbook
        Friend _Scope As Worksheet
        Friend _Name As String
        ''' <summary>The referenced sheet and areas, or Nothing with a formula in _Formula.</summary>
        Friend _Sheet As Worksheet
        Friend _Areas As List(Of Area)
        Friend _Formula As String

        Public Sub Delete()
            _Workbook.NameList.Remove(Me)
        End Sub

        ''' <summary>"Name" for a workbook-level name, "Sheet!Name" for a sheet-level one.</summary>
        Public Property Name As String
            Get
                Return If(_Scope Is Nothing, _Name, QuoteSheet(_Scope.Name) & "!" & _Name)
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property

        Public Property Visible As Boolean = True

        Public Property Parent As Object
            Get
                Return If(CObj(_Scope), _Workbook)
            End Get
            Set(value As Object)
            End Set
        End Property

        ''' <summary>"=Sheet1!$A$1" (or the formula it holds); a text or a Range sets it.</summary>
        Public Property RefersTo As Object
            Get
                If _Areas Is Nothing Then Return _Formula
                Return "=" & String.Join(",", _Areas.Select(Function(a) QuoteSheet(_Sheet.Name) & "!" & FormatArea(a, True, True)))
            End Get
            Set(value As Object)
                _Sheet = Nothing
                _Areas = Nothing
                If TypeOf value Is Range Then
                    _Sheet = CType(value, Range)._Sheet
                    _Areas = CType(value, Range)._Areas
                    Return
                End If
                Dim text As String = CStr(value)
                If Not text.StartsWith("=", StringComparison.Ordinal) Then text = "=" & text
                Dim sheetName As String = Nothing
                Dim areas As List(Of Area) = ParseAreas(text, sheetName)
                Dim sheet As Worksheet = If(sheetName Is Nothing, If(_Scope, TryCast(_Workbook._ActiveSheet, Worksheet)), _Workbook.FindSheet(sheetName))
                If areas IsNot Nothing AndAlso sheet IsNot Nothing Then
                    _Sheet = sheet
                    _Areas = areas
                Else
                    _Formula = text
                End If
            End Set
        End Property

        ''' <summary>The referenced range; fails for a name that is not a reference.</summary>
        Public Property RefersToRange As Range
            Get
                Dim result As Range = Target
                If result Is Nothing Then Throw Fail("Application-defined or object-defined error")
                Return result
            End Get
            Set(value As Range)
            End Set
        End Property

        Friend ReadOnly Property Target As Range
            Get
                If _Areas Is Nothing OrElse Not _Workbook.SheetList.Contains(_Sheet) Then Return Nothing
                Return New Range(_Sheet, _Areas)
            End Get
        End Property

        Friend Sub MakeInvalid()
            _Sheet = Nothing
            _Areas = Nothing
            _Formula = "=#REF!"
        End Sub
    End Class

End Namespace
