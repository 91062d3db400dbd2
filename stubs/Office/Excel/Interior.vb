' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Interior object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The fill of a range's cells (kept per cell), or of a format condition.</summary>
    Public Class Interior
        Friend _Owner As Range
        Private ReadOnly _Own As New Dictionary(Of String, Object)

        Private Function [Get](key As String, defaultValue As Object) As Object
            If _Owner Is Nothing Then Return If(_Own.ContainsKey(key), _Own(key), defaultValue)
            Return _Owner.GetStyle("Interior." & key, defaultValue)
        End Function

        ''' <summary>
        ''' Each key is stored on its own with no check. So setting Color here leaves ColorIndex and
        ''' Pattern unchanged, whereas in Excel setting Color also moves ColorIndex to the nearest
        ''' palette entry and makes the pattern solid.
        ''' </summary>
        Private Sub [Set](key As String, value As Object)
            If _Owner Is Nothing Then _Own(key) = value Else _Owner.SetStyle("Interior." & key, value)
        End Sub

        Public Property Color As Object
            Get
                Return [Get]("Color", 16777215.0)
            End Get
            Set(value As Object)
                [Set]("Color", value)
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return [Get]("ColorIndex", XlColorIndex.xlColorIndexNone)
            End Get
            Set(value As Object)
                [Set]("ColorIndex", value)
            End Set
        End Property

        Public Property PatternColorIndex As Object
            Get
                Return [Get]("PatternColorIndex", XlColorIndex.xlColorIndexAutomatic)
            End Get
            Set(value As Object)
                [Set]("PatternColorIndex", value)
            End Set
        End Property

        Public Property ThemeColor As Object
            Get
                Return [Get]("ThemeColor", Nothing)
            End Get
            Set(value As Object)
                [Set]("ThemeColor", value)
            End Set
        End Property

        Public Property TintAndShade As Object
            Get
                Return [Get]("TintAndShade", 0.0)
            End Get
            Set(value As Object)
                [Set]("TintAndShade", value)
            End Set
        End Property

        Public Property Pattern As Object
            Get
                Return [Get]("Pattern", XlPattern.xlPatternNone)
            End Get
            Set(value As Object)
                [Set]("Pattern", value)
            End Set
        End Property

        Public Property PatternColor As Object
            Get
                Return [Get]("PatternColor", 0.0)
            End Get
            Set(value As Object)
                [Set]("PatternColor", value)
            End Set
        End Property

        Public Property PatternThemeColor As Object
            Get
                Return [Get]("PatternThemeColor", Nothing)
            End Get
            Set(value As Object)
                [Set]("PatternThemeColor", value)
            End Set
        End Property

        Public Property PatternTintAndShade As Object
            Get
                Return [Get]("PatternTintAndShade", 0.0)
            End Get
            Set(value As Object)
                [Set]("PatternTintAndShade", value)
            End Set
        End Property
    End Class

End Namespace
