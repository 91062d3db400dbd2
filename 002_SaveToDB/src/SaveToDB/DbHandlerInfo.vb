' Holds one configured event handler for a database-bound Excel object and turns its text settings
' into typed values. Setting EventName maps the name to a DbEventType, and setting TargetSheet
' reparses space-separated target tokens into an output kind, worksheet name, window side and
' transpose mode. The handler's own object lives in one DbObjectInfo that many properties read and
' write, and its ObjectType drives the output defaults, icons, validity checks and parameter
' confirmation. When ConnectionInfo is set, a connected object for the handler is built on first
' use and cached. FormulaValueValue resolves the handler code to a value through two user-name
' functions or Excel's Evaluate.
Option Explicit On
Option Strict On
Option Infer Off
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Galtario.Data
Imports Galtario.Core

Namespace SaveToDB

    <DebuggerDisplay("{EventName} {ColumnName}")>
    Friend Class DbHandlerInfo
        Implements IDbHandlerInfo
#Region "Constructor"
        ''' <summary>
        ''' HandlerQueryObject, CreateHandlerConnectedObject and FormulaValueValue all read this,
        ''' and no connected object can be built without it.
        ''' </summary>
        Friend ConnectionInfo As DbConnectedObjectInfo = Nothing
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Backing fields are assigned directly so the EventName and TargetSheet setters do not run
        ''' again, and the source's parsed target fields arrive as they are. _TargetOutput takes the
        ''' source's TargetOutput property, so an Auto value arrives already resolved from the
        ''' source's handler type, and Browser arrives as Popup when that type is not web. The
        ''' handler object is copied into this instance's own DbObjectInfo. The cached connected
        ''' object and LastCommandText are not copied, so the connected object is rebuilt on first
        ''' read.
        ''' </summary>
        Friend Sub CopyFrom(ByVal handler As DbHandlerInfo)
            With handler
                ConnectionInfo = .ConnectionInfo
                ObjectSchema = .ObjectSchema
                ObjectName = .ObjectName
                ColumnName = .ColumnName
                _EventName = .EventName
                _EventType = .EventType
                _TargetSheet = .TargetSheet
                MenuOrder = .MenuOrder
                EditParameters = .EditParameters
                _TargetOutput = .TargetOutput
                _TargetWorkSheetName = .TargetWorkSheetName
                _TargetWindow = .TargetWindow
                _TargetTranspose = .TargetTranspose
                _HandlerObjectInfo.CopyFromObjectInfo(.HandlerObjectInfo)
            End With
        End Sub
#End Region

#Region "IHandlerInfo"
        Public Property ObjectSchema As String Implements IDbHandlerInfo.ObjectSchema
        Public Property ObjectName As String Implements IDbHandlerInfo.ObjectName
        Public Property ColumnName As String Implements IDbHandlerInfo.ColumnName
        Private _EventName As String
        Private _EventType As DbEventType = DbEventType.Unknown
        ''' <summary>
        ''' The setter also sets _EventType. The match ignores case, so "DoubleClick" and
        ''' "DOUBLECLICK" both give DoubleClick, and a null or unrecognised name gives Unknown.
        ''' </summary>
        Public Property EventName As String Implements IDbHandlerInfo.EventName
            Get
                Return _EventName
            End Get
            Set(value As String)
                Me._EventName = value
                Select Case UCase(value)
                    Case "CONTEXTMENU"
                        _EventType = DbEventType.ContextMenu
                    Case "DOUBLECLICK"
                        _EventType = DbEventType.DoubleClick
                    Case "CHANGE"
                        _EventType = DbEventType.Change
                    Case "ACTIONS"
                        _EventType = DbEventType.Actions
                    Case "SELECTIONCHANGE"
                        _EventType = DbEventType.SelectionChange
                    Case "VALIDATIONLIST"
                        _EventType = DbEventType.ValidationList
                    Case "SELECTIONLIST"
                        _EventType = DbEventType.SelectionList
                    Case "FORMULA"
                        _EventType = DbEventType.Formula
                    Case "FORMULAVALUE"
                        _EventType = DbEventType.FormulaValue
                    Case "DONOTSELECT"
                        _EventType = DbEventType.DoNotSelect
                    Case "DONOTSAVE"
                        _EventType = DbEventType.DoNotSave
                    Case "DONOTCHANGE"
                        _EventType = DbEventType.DoNotChange
                    Case "PROTECTROWS"
                        _EventType = DbEventType.ProtectRows
                    Case Else
                        _EventType = DbEventType.Unknown
                End Select
            End Set
        End Property
        Public ReadOnly Property EventType As DbEventType
            Get
                Return _EventType
            End Get
        End Property
        Private _TargetSheet As String
        ''' <summary>
        ''' Every assignment reparses the value and replaces all four derived target fields.
        ''' </summary>
        Public Property TargetSheet As String Implements IDbHandlerInfo.TargetSheet
            Get
                Return _TargetSheet
            End Get
            Set(value As String)
                _TargetSheet = value
                ParseTargetSheet()
            End Set
        End Property

        Public Property MenuOrder As String Implements IDbHandlerInfo.MenuOrder
        Public Property EditParameters As String Implements IDbHandlerInfo.EditParameters
        ''' <summary>
        ''' Separators, types without parameter support, a missing connected object and an object
        ''' with no parameters all give False. Reading HandlerConnectedObject here may create and
        ''' cache that object. Actions confirm unless EditParameters is an explicit false value, so
        ''' an empty setting means True. ContextMenu confirms only when EditParameters is present
        ''' and true. Every other event type gives False.
        ''' </summary>
        Friend ReadOnly Property IsConfirmParameters As Boolean
            Get
                If HandlerType.IsMenuSeparator _
                        OrElse Not HandlerType.IsParametersSupported _
                        OrElse HandlerConnectedObject Is Nothing _
                        OrElse HandlerConnectedObject.Parameters.Count = 0 Then Return False
                If _EventType = DbEventType.Actions AndAlso (String.IsNullOrEmpty(EditParameters) _
                        OrElse DbSqlHelper.GetBooleanValue(EditParameters)) Then Return True
                If _EventType = DbEventType.ContextMenu _
                        AndAlso Not String.IsNullOrEmpty(EditParameters) _
                        AndAlso DbSqlHelper.GetBooleanValue(EditParameters) _
                        Then Return True
                Return False
            End Get
        End Property
        ''' <summary>
        ''' A Change handler must be a database routine, HTTP or code object and cannot be a
        ''' separator, refresh or command runner. DoubleClick and SelectionChange also reject those
        ''' three kinds, and a Reload output as well. Every other event type is accepted.
        ''' </summary>
        Friend ReadOnly Property IsCorrect As Boolean
            Get
                Select Case EventType
                    Case DbEventType.Change
                        If HandlerType.IsMenuSeparator _
                                OrElse HandlerType.IsRunRefresh _
                                OrElse HandlerType.IsRunCmd Then Return False
                        If Not HandlerType.IsDbRoutine _
                                AndAlso Not HandlerType.IsHttp _
                                AndAlso Not HandlerType.IsDbCode _
                                Then Return False
                    Case DbEventType.DoubleClick,
                        DbEventType.SelectionChange
                        If HandlerType.IsMenuSeparator _
                                OrElse HandlerType.IsRunRefresh _
                                OrElse HandlerType.IsRunCmd Then Return False
                        Select Case TargetOutput
                            Case DbTargetOutput.Reload
                                Return False
                        End Select
                End Select
                Return True
            End Get
        End Property
        Friend ReadOnly Property IsTaskPane As Boolean
            Get
                Return _TargetOutput = DbTargetOutput.TaskPane
            End Get
        End Property
        Friend Enum DbEventType
            Unknown
            Change
            ContextMenu
            DoubleClick
            SelectionChange
            Actions
            ValidationList
            Formula
            FormulaValue
            DoNotSelect
            DoNotSave
            DoNotChange
            SelectionList
            ProtectRows
        End Enum
        ''' <summary>
        ''' The values are numbered explicitly. Auto (0) means not yet decided, and TargetOutput
        ''' resolves it from the handler type.
        ''' </summary>
        Friend Enum DbTargetOutput
            Auto = 0
            Worksheet = 1
            Popup = 2
            Browser = 3
            Reload = 4
            SaveAs = 5
            TaskPane = 6
            None = 7
            MsgBox = 8
        End Enum
        ''' <summary>
        ''' Nothing here is the enum's zero value, which ParseTargetSheet also restores when no
        ''' transpose token is present.
        ''' </summary>
        Private _TargetTranspose As FormGrid.ShowDataMode = Nothing
        Friend Property TargetTranspose As FormGrid.ShowDataMode
            Get
                Return _TargetTranspose
            End Get
            Private Set(value As FormGrid.ShowDataMode)
                _TargetTranspose = value
            End Set
        End Property
        Private _TargetOutput As DbTargetOutput = DbTargetOutput.Auto
        ''' <summary>
        ''' A Browser target on a non-web handler type reads as Popup without changing the stored
        ''' value. An explicit target is returned as stored. Auto is resolved from HandlerType and
        ''' written back, so an HTTP type or the Popup fallback is cached on first read and does not
        ''' follow later changes to the handler object. Separator, macro, command and refresh types
        ''' stay Auto and are re-evaluated on every read. Set the handler object before TargetOutput
        ''' is first read.
        ''' </summary>
        Public ReadOnly Property TargetOutput As DbTargetOutput
            Get
                If _TargetOutput = DbTargetOutput.Browser _
                        AndAlso Not HandlerType.IsWeb Then Return DbTargetOutput.Popup
                If _TargetOutput <> DbTargetOutput.Auto Then
                    Return _TargetOutput
                End If
                If HandlerType.IsHttp Then
                    _TargetOutput = DbTargetOutput.Browser
                ElseIf HandlerType.IsMenuSeparator Then
                    _TargetOutput = DbTargetOutput.Auto
                ElseIf HandlerType.IsRunMacro Then
                    _TargetOutput = DbTargetOutput.Auto
                ElseIf HandlerType.IsRunCmd Then
                    _TargetOutput = DbTargetOutput.Auto
                ElseIf HandlerType.IsRunRefresh Then
                    _TargetOutput = DbTargetOutput.Auto
                Else
                    _TargetOutput = DbTargetOutput.Popup
                End If
                Return _TargetOutput
            End Get
        End Property
        Private _TargetWorkSheetName As String
        Public ReadOnly Property TargetWorkSheetName As String
            Get
                Return _TargetWorkSheetName
            End Get
        End Property
        Private _TargetWindow As TableViews.WindowSide = TableViews.WindowSide.None
        Public ReadOnly Property TargetWindow As TableViews.WindowSide
            Get
                Return _TargetWindow
            End Get
        End Property
        ''' <summary>
        ''' All four fields are reset first so nothing survives from a previous value. The text is
        ''' split on spaces with empty pieces dropped, and each token is compared case-insensitively
        ''' with the underscore keywords. Any other token is appended to the worksheet name. A later
        ''' keyword of the same kind overrides an earlier one.
        ''' </summary>
        Private Sub ParseTargetSheet()
            _TargetOutput = DbTargetOutput.Auto
            _TargetWorkSheetName = Nothing
            _TargetWindow = TableViews.WindowSide.None
            _TargetTranspose = Nothing
            If String.IsNullOrEmpty(_TargetSheet) Then Return
            ' For "_popup  Sales  Q1" the tokens are _popup, Sales and Q1, giving Popup output and
            ' the sheet name "Sales Q1". Runs of spaces inside a name collapse to one.
            For Each oneTarget As String In _TargetSheet.Split(New Char() {" "c}, _
                                                     StringSplitOptions.RemoveEmptyEntries)
                Select Case oneTarget.ToUpperInvariant
                    Case "_POPUP"
                        _TargetOutput = DbTargetOutput.Popup
                        Continue For
                    Case "_BROWSER"
                        _TargetOutput = DbTargetOutput.Browser
                        Continue For
                    Case "_RELOAD"
                        _TargetOutput = DbTargetOutput.Reload
                        Continue For
                    Case "_SAVEAS"
                        _TargetOutput = DbTargetOutput.SaveAs
                        Continue For
                    Case "_NONE"
                        _TargetOutput = DbTargetOutput.None
                        Continue For
                    Case "_MSGBOX"
                        _TargetOutput = DbTargetOutput.MsgBox
                        Continue For
                    Case "_RIGHTWINDOW"
                        _TargetWindow = TableViews.WindowSide.Right
                        Continue For
                    Case "_LEFTWINDOW"
                        _TargetWindow = TableViews.WindowSide.Left
                        Continue For
                    Case "_TOPWINDOW"
                        _TargetWindow = TableViews.WindowSide.Top
                        Continue For
                    Case "_BOTTOMWINDOW"
                        _TargetWindow = TableViews.WindowSide.Bottom
                        Continue For
                    Case "_TRANSPOSE"
                        _TargetTranspose = FormGrid.ShowDataMode.Transposed
                        Continue For
                    Case "_TRANSPOSEAUTO"
                        _TargetTranspose = FormGrid.ShowDataMode.TransposedAuto
                        Continue For
                    Case "_TASKPANE"
                        _TargetOutput = DbTargetOutput.TaskPane
                        Continue For
                End Select
                ' TrimStart removes the leading space added while the name is still empty.
                _TargetWorkSheetName = (_TargetWorkSheetName & " " & oneTarget) _
                                        .TrimStart()
            Next
            ' A window side forces Worksheet output over any output keyword, and a missing sheet
            ' name becomes "_NEW", so "_RIGHTWINDOW" alone yields Worksheet, "_NEW" and Right.
            ' Without a window, a plain name with no output keyword also means Worksheet, so
            ' "Orders" gives Worksheet with the sheet name "Orders".
            If _TargetWindow <> TableViews.WindowSide.None Then
                _TargetOutput = DbTargetOutput.Worksheet
                If String.IsNullOrEmpty(_TargetWorkSheetName) Then
                    _TargetWorkSheetName = "_NEW"
                End If
            ElseIf _TargetOutput = DbTargetOutput.Auto _
                    AndAlso Not String.IsNullOrEmpty(_TargetWorkSheetName) _
                    Then
                _TargetOutput = DbTargetOutput.Worksheet
            End If
        End Sub
        ''' <summary>
        ''' Runner types take precedence over the output. After them, Worksheet, Popup and Browser
        ''' outputs each map to their own number, and anything else gives 0. Reading TargetOutput
        ''' here can resolve and cache an Auto output.
        ''' </summary>
        Public ReadOnly Property FaceID As Integer
            Get
                If HandlerType.IsRunRefresh Then Return 1952
                If HandlerType.IsRunMacro Then Return 186
                If HandlerType.IsRunCmd Then Return 156
                Select Case TargetOutput
                    Case DbTargetOutput.Worksheet
                        Return 3892
                    Case DbTargetOutput.Popup
                        Return 1550
                    Case DbTargetOutput.Browser
                        Return 1576
                End Select
                Return 0
            End Get
        End Property
        ''' <summary>
        ''' This uses the same precedence as FaceID but returns built-in Office image names. An
        ''' output without an image gives Nothing.
        ''' </summary>
        Public ReadOnly Property ImageMso As String
            Get
                If HandlerType.IsRunRefresh Then Return "RefreshAll"
                If HandlerType.IsRunMacro Then Return "MacroPlay"
                If HandlerType.IsRunCmd Then Return "MailMergeGoToNextRecord"
                Select Case TargetOutput
                    Case DbTargetOutput.Worksheet
                        Return "CreateTable"
                    Case DbTargetOutput.Popup
                        Return "ChartShowData"
                    Case DbTargetOutput.Browser
                        Return "HyperlinkInsert"
                End Select
                Return Nothing
            End Get
        End Property
#End Region

#Region "HandlerObjectInfo"
        ''' <summary>
        ''' ReadOnly keeps one DbObjectInfo for the life of this handler. CopyFrom and the setters
        ''' below change its contents instead of replacing it.
        ''' </summary>
        Private ReadOnly _HandlerObjectInfo As New DbObjectInfo
        Public ReadOnly Property HandlerObjectInfo As DbObjectInfo
            Get
                Return _HandlerObjectInfo
            End Get
        End Property
        ''' <summary>
        ''' The getter does not return stored text. It asks the connection's server provider to
        ''' build the query object from the handler schema and name, and it gives Nothing when there
        ''' is no connection. The setter passes the text to the object info's SetQueryObject.
        ''' </summary>
        Public Property HandlerQueryObject As String
            Get
                If ConnectionInfo IsNot Nothing Then
                    Return ConnectionInfo.Connection.Provider.Server _
                                            .GetQueryObject(_HandlerObjectInfo.ObjectSchema _
                                                           , _HandlerObjectInfo.ObjectName)
                End If
                Return Nothing
            End Get
            Set(value As String)
                _HandlerObjectInfo.SetQueryObject(value)
            End Set
        End Property
        ''' <summary>
        ''' These properties pass straight through to the handler object info, so setting
        ''' HandlerSchema or HandlerName changes what HandlerQueryObject returns.
        ''' </summary>
        Public Property HandlerSchema As String Implements IDbHandlerInfo.HandlerSchema
            Get
                Return _HandlerObjectInfo.ObjectSchema
            End Get
            Set(value As String)
                _HandlerObjectInfo.ObjectSchema = value
            End Set
        End Property
        Public Property HandlerName As String Implements IDbHandlerInfo.HandlerName
            Get
                Return _HandlerObjectInfo.ObjectName
            End Get
            Set(value As String)
                _HandlerObjectInfo.ObjectName = value
            End Set
        End Property
        Public Property HandlerCode As String Implements IDbHandlerInfo.HandlerCode
            Get
                Return _HandlerObjectInfo.ObjectCode
            End Get
            Set(value As String)
                _HandlerObjectInfo.ObjectCode = value
            End Set
        End Property
        Public Property TranslatedHandlerName As String _
                Implements IDbHandlerInfo.TranslatedHandlerName
            Get
                Return _HandlerObjectInfo.TranslatedName
            End Get
            Set(value As String)
                _HandlerObjectInfo.TranslatedName = value
            End Set
        End Property
        Public Property TranslatedHandlerDescription As String _
                Implements IDbHandlerInfo.TranslatedHandlerDescription
            Get
                Return _HandlerObjectInfo.TranslatedDescription
            End Get
            Set(value As String)
                _HandlerObjectInfo.TranslatedDescription = value
            End Set
        End Property
        Public Property TranslatedHandlerComment As String _
                Implements IDbHandlerInfo.TranslatedHandlerComment
            Get
                Return _HandlerObjectInfo.TranslatedComment
            End Get
            Set(value As String)
                _HandlerObjectInfo.TranslatedComment = value
            End Set
        End Property
        Public ReadOnly Property HandlerType As DbObjectType Implements IDbHandlerInfo.HandlerType
            Get
                Return _HandlerObjectInfo.ObjectType
            End Get
        End Property
        Friend Property LastCommandText As String
        Private _HandlerConnectedObject As DbConnectedObjectInfo
        ''' <summary>
        ''' The object is built on first read and cached. A Nothing result is not cached, so later
        ''' reads try again once ConnectionInfo and the query object are available. For
        ''' ValidationList and SelectionList events the new object is set not to use row numbers.
        ''' Changes to the handler object after the first successful read do not rebuild the cached
        ''' object.
        ''' </summary>
        Friend ReadOnly Property HandlerConnectedObject As DbConnectedObjectInfo
            Get
                If _HandlerConnectedObject Is Nothing Then
                    _HandlerConnectedObject = CreateHandlerConnectedObject()
                    If _HandlerConnectedObject IsNot Nothing _
                       AndAlso (_EventType = DbEventType.ValidationList _
                       OrElse _EventType = DbEventType.SelectionList) Then
                        _HandlerConnectedObject.NotUseRowNumbers = True
                    End If
                End If
                Return _HandlerConnectedObject
            End Get
        End Property
        ''' <summary>
        ''' Returns Nothing unless a connection exists and the provider yields a non-empty query
        ''' object. The new object belongs to the same workbook and reuses the source's Excel
        ''' connection string and query list. It is filled from the handler object info and set to
        ''' load automatically with its query locked.
        ''' </summary>
        Private Function CreateHandlerConnectedObject() As DbConnectedObjectInfo
            If ConnectionInfo Is Nothing _
                    OrElse String.IsNullOrEmpty(HandlerQueryObject) Then
                Return Nothing
            End If
            Dim connectedObject As New DbConnectedObjectInfo(ConnectionInfo.DbWorkbook)
            connectedObject.Connection.ExcelConnectionString = ConnectionInfo.Connection.ExcelConnectionString
            connectedObject.CopyFromObjectInfo(_HandlerObjectInfo)
            connectedObject.QueryList = ConnectionInfo.QueryList
            connectedObject.QueryLocked = True
            connectedObject.AutoLoad = True
            Return connectedObject
        End Function
#End Region

#Region "Formula"
        ''' <summary>
        ''' Formula and FormulaValue both return HandlerCode unchanged.
        ''' </summary>
        Friend ReadOnly Property Formula As String
            Get
                Return HandlerCode
            End Get
        End Property
        Friend ReadOnly Property FormulaValue As String
            Get
                Return HandlerCode
            End Get
        End Property
        ''' <summary>
        ''' The Boolean is True when the value was resolved. Empty code gives Nothing, and text
        ''' without a leading "=" is returned as is, so "Open" gives ("Open", True). The two
        ''' user-name functions match case-insensitively but only as exact text, so "=UserName()"
        ''' matches while "= username()" goes to Evaluate. Anything else is evaluated by the Excel
        ''' application: "=1+2" gives the evaluation result with True. A COMException from Evaluate
        ''' gives the original text with False.
        ''' </summary>
        Friend ReadOnly Property FormulaValueValue As Tuple(Of Object, Boolean)
            Get
                If String.IsNullOrEmpty(FormulaValue) Then Return Nothing
                If Not FormulaValue.StartsWith("=", StringComparison.Ordinal) Then
                    Return New Tuple(Of Object, Boolean)(FormulaValue, True)
                End If
                Select Case FormulaValue.ToLowerInvariant
                    Case "=domainusername()"
                        Dim userName As String = GetDomainUserName()
                        Return New Tuple(Of Object, Boolean)(userName, True)
                    Case "=username()"
                        ' The connection's user name is used first. The Windows account is the
                        ' fallback when that name is empty.
                        Dim userName As String = ConnectionInfo.Connection.UserName
                        If String.IsNullOrEmpty(userName) Then
                            userName = GetDomainUserName()
                        End If
                        Return New Tuple(Of Object, Boolean)(userName, True)
                End Select
                Try
                    Dim evalResult As Object = ConnectionInfo.Workbook.Application.Evaluate(FormulaValue)
                    Return New Tuple(Of Object, Boolean)(evalResult, True)
                Catch ex As COMException
                End Try
                Return New Tuple(Of Object, Boolean)(FormulaValue, False)
            End Get
        End Property
        ''' <summary>
        ''' WindowsIdentity is asked first. If it throws a security error or gives an empty name,
        ''' the environment's domain and user names are joined with a backslash. Both failures are
        ''' swallowed, so the result can be Nothing.
        ''' </summary>
        Private Shared Function GetDomainUserName() As String
            Dim userName As String = Nothing
            Try
                userName = System.Security.Principal.WindowsIdentity.GetCurrent.Name.ToString
            Catch ex As System.Security.SecurityException
            End Try
            If String.IsNullOrEmpty(userName) Then
                Try
                    userName = System.Environment.UserDomainName() _
                               & "\" & System.Environment.UserName()
                Catch ex As InvalidOperationException
                Catch ex As System.Security.SecurityException
                End Try
            End If
            Return userName
        End Function
#End Region

    End Class

End Namespace
