Namespace Galtario.Data

    ''' <summary>
    ''' The type of a database or data object, kept as its stored name (TABLE, VIEW, PROCEDURE,
    ''' FUNCTION, CODE, CUSTOMCODE, QUERY, HTTP, ENTITYSET, FUNCTIONIMPORT, TEXT, and the handler
    ''' types MENUSEPARATOR, REFRESH, MACRO, CMD). Names match without regard to case; BASE TABLE
    ''' is a table.
    ''' </summary>
    Friend Class DbObjectType

        Friend Property TypeName As String

        Private Function IsType(ByVal ParamArray names() As String) As Boolean
            For Each name In names
                If String.Equals(TypeName, name, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

#Region "Database objects"
        Friend ReadOnly Property IsEmpty As Boolean
            Get
                Return String.IsNullOrEmpty(TypeName)
            End Get
        End Property
        Friend ReadOnly Property IsDbTable As Boolean
            Get
                Return IsType("TABLE", "BASE TABLE")
            End Get
        End Property
        Friend ReadOnly Property IsDbTableOrView As Boolean
            Get
                Return IsDbTable OrElse IsType("VIEW")
            End Get
        End Property
        Friend ReadOnly Property IsDbRoutine As Boolean
            Get
                Return IsType("PROCEDURE", "FUNCTION")
            End Get
        End Property
        ''' <summary>
        ''' A named object of the database: table, view, procedure or function.
        ''' </summary>
        Friend ReadOnly Property IsDbObject As Boolean
            Get
                Return IsDbTableOrView OrElse IsDbRoutine
            End Get
        End Property
        ''' <summary>
        ''' SQL code with parameters, from the configuration.
        ''' </summary>
        Friend ReadOnly Property IsDbCode As Boolean
            Get
                Return IsType("CODE")
            End Get
        End Property
        ''' <summary>
        ''' SQL code with parameters, written by the user.
        ''' </summary>
        Friend ReadOnly Property IsDbCustomCode As Boolean
            Get
                Return IsType("CUSTOMCODE")
            End Get
        End Property
        ''' <summary>
        ''' A query text that names no single object.
        ''' </summary>
        Friend ReadOnly Property IsDbComplexSelect As Boolean
            Get
                Return IsType("QUERY")
            End Get
        End Property
        ''' <summary>
        ''' Anything that runs as SQL on a database server.
        ''' </summary>
        Friend ReadOnly Property IsDb As Boolean
            Get
                Return IsDbObject OrElse IsDbCode OrElse IsDbCustomCode OrElse IsDbComplexSelect
            End Get
        End Property
#End Region

#Region "Web and text objects"
        Friend ReadOnly Property IsHttp As Boolean
            Get
                Return IsType("HTTP")
            End Get
        End Property
        Friend ReadOnly Property IsODataEntitySet As Boolean
            Get
                Return IsType("ENTITYSET")
            End Get
        End Property
        Friend ReadOnly Property IsODataFunctionImport As Boolean
            Get
                Return IsType("FUNCTIONIMPORT")
            End Get
        End Property
        Friend ReadOnly Property IsOData As Boolean
            Get
                Return IsODataEntitySet OrElse IsODataFunctionImport
            End Get
        End Property
        Friend ReadOnly Property IsWeb As Boolean
            Get
                Return IsHttp OrElse IsOData
            End Get
        End Property
        Friend ReadOnly Property IsText As Boolean
            Get
                Return IsType("TEXT")
            End Get
        End Property
#End Region

#Region "Handler types"
        Friend ReadOnly Property IsMenuSeparator As Boolean
            Get
                Return IsType("MENUSEPARATOR")
            End Get
        End Property
        Friend ReadOnly Property IsRunCmd As Boolean
            Get
                Return IsType("CMD")
            End Get
        End Property
        Friend ReadOnly Property IsRunMacro As Boolean
            Get
                Return IsType("MACRO")
            End Get
        End Property
        Friend ReadOnly Property IsRunRefresh As Boolean
            Get
                Return IsType("REFRESH")
            End Get
        End Property
#End Region

#Region "Capabilities"
        ''' <summary>
        ''' Objects whose values are parameters rather than field filters.
        ''' </summary>
        Friend ReadOnly Property IsParametersSupported As Boolean
            Get
                Return IsDbRoutine OrElse IsDbCode OrElse IsDbCustomCode OrElse IsWeb OrElse IsText OrElse
                    IsRunCmd OrElse IsRunMacro
            End Get
        End Property
        Friend ReadOnly Property IsCommandValuesSupported As Boolean
            Get
                Return IsParametersSupported OrElse IsDbTableOrView
            End Get
        End Property
        ''' <summary>
        ''' Excel query tables run SQL only.
        ''' </summary>
        Friend ReadOnly Property IsQueryTableSupported As Boolean
            Get
                Return IsDb
            End Get
        End Property
#End Region

    End Class

End Namespace
