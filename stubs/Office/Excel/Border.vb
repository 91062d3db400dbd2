' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Border object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>One edge's border of a range's cells (kept per cell), or of a format condition.</summary>
    Public Class Border
        Friend _Owner As Range
        Friend _Index As Integer
        Private ReadOnly _Own As New Dictionary(Of String, Object)

        Private Function [Get](key As String, defaultValue As Object) As Object
            If _Owner Is Nothing Then Return If(_Own.ContainsKey(key), _Own(key), defaultValue)
            Return _Owner.GetStyle("Border" & _Index & "." & key, defaultValue)
        End Function

        ''' <summary>
        ''' Any value is stored as given, with no check of its type or range, unlike Excel, which
        ''' raises an error for a value its border properties do not accept.
        ''' </summary>
        Private Sub [Set](key As String, value As Object)
            If _Owner Is Nothing Then _Own(key) = value Else _Owner.SetStyle("Border" & _Index & "." & key, value)
        End Sub

        Public Property LineStyle As Object
            Get
                Return [Get]("LineStyle", XlLineStyle.xlLineStyleNone)
            End Get
            Set(value As Object)
                [Set]("LineStyle", value)
            End Set
        End Property

        Public Property Color As Object
            Get
                Return [Get]("Color", 0.0)
            End Get
            Set(value As Object)
                [Set]("Color", value)
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return [Get]("ColorIndex", XlColorIndex.xlColorIndexAutomatic)
            End Get
            Set(value As Object)
                [Set]("ColorIndex", value)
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
    End Class

End Namespace
