Namespace SaveToDB

    ''' <summary>
    ''' A column of a table, view or query.
    ''' </summary>
    Friend Class DbFieldInfo
        Inherits DbFieldBaseInfo

        Friend Property ColumnDefault As String
        Friend Property IsComputed As Boolean
        ''' <summary>
        ''' An Excel formula column saved with the fields.
        ''' </summary>
        Friend Property IsFormulaColumn As Boolean
        Friend Property DoNotSave As Boolean
        Friend Property DoNotSelect As Boolean

        ''' <summary>
        ''' A value list or value query to choose from.
        ''' </summary>
        Friend ReadOnly Property HasValues As Boolean
            Get
                Return HasValueQuery OrElse Values.Count > 0
            End Get
        End Property

        Friend Sub CopyFrom(ByVal source As DbFieldInfo)
            CopyBaseFrom(source)
            ColumnDefault = source.ColumnDefault
            IsComputed = source.IsComputed
            IsFormulaColumn = source.IsFormulaColumn
            DoNotSave = source.DoNotSave
            DoNotSelect = source.DoNotSelect
        End Sub

    End Class

End Namespace
