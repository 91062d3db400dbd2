Option Strict On
Imports System.Globalization
Imports Microsoft.Office.Core
Imports Microsoft.Win32

Namespace SaveToDB.AppReg
''' <summary>
''' Holds the add-in's per-user settings and its install date under one registry key, as
''' TableViews.DvRegistry does. A missing value reads as its default.
''' </summary>
Friend NotInheritable Class DbRegistry
    ''' <summary>
    ''' The constructor is private because every member is Shared, so the class is only used through
    ''' its type name.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The key below HKEY_CURRENT_USER.
    ''' </summary>
    Friend Const SubKeyName As String = "Software\Galtario\SaveToDB\6.0"
    ''' <summary>
    ''' Registry.GetValue and Registry.SetValue take the full key path, root hive included. SetValue
    ''' creates the key the first time a value is written.
    ''' </summary>
    Private Const KeyName As String = "HKEY_CURRENT_USER\" & SubKeyName
    ''' <summary>
    ''' The same invariant pattern is used to write and to parse the install date. Changing it makes
    ''' every stored date fail to parse.
    ''' </summary>
    Private Const InstallDateFormat As String = "yyyy-MM-dd"

#Region "Settings"
    Friend Shared Property DisplayLanguage() As String
        Get
            ' There is no default here. A missing value or missing key reads as Nothing, which
            ' CStr passes through unchanged.
            Return CStr(Registry.GetValue(KeyName, "DisplayLanguage", Nothing))
        End Get
        Set(ByVal value As String)
            ' Registry.SetValue stores a String as REG_SZ and refuses Nothing. Any string-valued
            ' setting therefore has to be cleared with an empty string.
            Registry.SetValue(KeyName, "DisplayLanguage", value)
        End Set
    End Property

    Friend Shared Property DataLanguage() As String
        Get
            Return CStr(Registry.GetValue(KeyName, "DataLanguage", Nothing))
        End Get
        Set(ByVal value As String)
            Registry.SetValue(KeyName, "DataLanguage", value)
        End Set
    End Property

    ''' <summary>
    ''' The defaults of the three limits are those FormOptions falls back to for an empty box.
    ''' </summary>
    Friend Shared Property ParameterHistoryLimit() As Integer
        Get
            ' The default applies only when nothing is stored. A stored 0 reads back as 0, not 50.
            Return GetInteger("ParameterHistoryLimit", 50)
        End Get
        Set(ByVal value As Integer)
            ' An Integer written through Registry.SetValue is stored as REG_DWORD, so GetInteger
            ' gets back a boxed Int32.
            Registry.SetValue(KeyName, "ParameterHistoryLimit", value)
        End Set
    End Property

    Friend Shared Property ConnectionTimeout() As Integer
        Get
            ' The timeout defaults (15 and 60) come back only when the value has never been
            ' written.
            Return GetInteger("ConnectionTimeout", 15)
        End Get
        Set(ByVal value As Integer)
            Registry.SetValue(KeyName, "ConnectionTimeout", value)
        End Set
    End Property

    Friend Shared Property CommandTimeout() As Integer
        Get
            Return GetInteger("CommandTimeout", 60)
        End Get
        Set(ByVal value As Integer)
            Registry.SetValue(KeyName, "CommandTimeout", value)
        End Set
    End Property

    ''' <summary>
    ''' An MsoCTPDockPosition value; task panes dock on the right unless set.
    ''' </summary>
    Friend Shared Property TaskPaneDockPosition() As Integer
        Get
            ' The enum is converted to Integer so it fits the shared GetInteger path. The setter
            ' stores whatever Integer it receives, without checking it against MsoCTPDockPosition.
            Return GetInteger("TaskPaneDockPosition", CInt(MsoCTPDockPosition.msoCTPDockPositionRight))
        End Get
        Set(ByVal value As Integer)
            Registry.SetValue(KeyName, "TaskPaneDockPosition", value)
        End Set
    End Property

    Friend Shared Property CellEditorTop() As Integer
        Get
            ' All four editor bounds read 0 when never saved, so a stored zero and an unsaved
            ' value look the same to callers.
            Return GetInteger("CellEditorTop", 0)
        End Get
        Set(ByVal value As Integer)
            Registry.SetValue(KeyName, "CellEditorTop", value)
        End Set
    End Property

    Friend Shared Property CellEditorLeft() As Integer
        Get
            Return GetInteger("CellEditorLeft", 0)
        End Get
        Set(ByVal value As Integer)
            Registry.SetValue(KeyName, "CellEditorLeft", value)
        End Set
    End Property

    Friend Shared Property CellEditorHeight() As Integer
        Get
            Return GetInteger("CellEditorHeight", 0)
        End Get
        Set(ByVal value As Integer)
            Registry.SetValue(KeyName, "CellEditorHeight", value)
        End Set
    End Property

    Friend Shared Property CellEditorWidth() As Integer
        Get
            Return GetInteger("CellEditorWidth", 0)
        End Get
        Set(ByVal value As Integer)
            Registry.SetValue(KeyName, "CellEditorWidth", value)
        End Set
    End Property

    Friend Shared Property CellEditorFontName() As String
        Get
            Return CStr(Registry.GetValue(KeyName, "CellEditorFontName", Nothing))
        End Get
        Set(ByVal value As String)
            Registry.SetValue(KeyName, "CellEditorFontName", value)
        End Set
    End Property

    ''' <summary>
    ''' Zero keeps the editor's own font size.
    ''' </summary>
    Friend Shared Property CellEditorFontSize() As Single
        Get
            ' The size is stored as text, so it goes through Convert.ToSingle rather than an Int32
            ' read. For example, "12.5" reads back as 12.5.
            Return GetSingle("CellEditorFontSize", 0)
        End Get
        Set(ByVal value As Single)
            ' Invariant text keeps the decimal point. Under a culture with a comma separator, 12.5
            ' is still written as "12.5" and not "12,5", which would read back wrongly.
            Registry.SetValue(KeyName, "CellEditorFontSize", value.ToString(CultureInfo.InvariantCulture))
        End Set
    End Property

    Friend Shared Property ListEditorTop() As Integer
        Get
            Return GetInteger("ListEditorTop", 0)
        End Get
        Set(ByVal value As Integer)
            Registry.SetValue(KeyName, "ListEditorTop", value)
        End Set
    End Property

    Friend Shared Property ListEditorLeft() As Integer
        Get
            Return GetInteger("ListEditorLeft", 0)
        End Get
        Set(ByVal value As Integer)
            Registry.SetValue(KeyName, "ListEditorLeft", value)
        End Set
    End Property

    Friend Shared Property ListEditorHeight() As Integer
        Get
            Return GetInteger("ListEditorHeight", 0)
        End Get
        Set(ByVal value As Integer)
            Registry.SetValue(KeyName, "ListEditorHeight", value)
        End Set
    End Property

    Friend Shared Property ListEditorWidth() As Integer
        Get
            Return GetInteger("ListEditorWidth", 0)
        End Get
        Set(ByVal value As Integer)
            Registry.SetValue(KeyName, "ListEditorWidth", value)
        End Set
    End Property

    Friend Shared Property ListEditorFontName() As String
        Get
            Return CStr(Registry.GetValue(KeyName, "ListEditorFontName", Nothing))
        End Get
        Set(ByVal value As String)
            Registry.SetValue(KeyName, "ListEditorFontName", value)
        End Set
    End Property

    ''' <summary>
    ''' Zero keeps the list's own font size.
    ''' </summary>
    Friend Shared Property ListEditorFontSize() As Single
        Get
            Return GetSingle("ListEditorFontSize", 0)
        End Get
        Set(ByVal value As Single)
            ' This mirrors CellEditorFontSize: the value is written as invariant text and read
            ' back through GetSingle.
            Registry.SetValue(KeyName, "ListEditorFontSize", value.ToString(CultureInfo.InvariantCulture))
        End Set
    End Property

    Friend Shared Property GenerateSingleLineSQL() As Boolean
        Get
            Return GetBoolean("GenerateSingleLineSQL", False)
        End Get
        Set(ByVal value As Boolean)
            ' A Boolean is not an Int32, so Registry.SetValue stores its string form rather than a
            ' DWORD.
            Registry.SetValue(KeyName, "GenerateSingleLineSQL", value)
        End Set
    End Property

    Friend Shared Property HideAdvancedMenuItems() As Boolean
        Get
            Return GetBoolean("HideAdvancedMenuItems", False)
        End Get
        Set(ByVal value As Boolean)
            Registry.SetValue(KeyName, "HideAdvancedMenuItems", value)
        End Set
    End Property

    Friend Shared Property EncryptPasswordsByDefault() As Boolean
        Get
            Return GetBoolean("EncryptPasswordsByDefault", False)
        End Get
        Set(ByVal value As Boolean)
            Registry.SetValue(KeyName, "EncryptPasswordsByDefault", value)
        End Set
    End Property

    ''' <summary>
    ''' Nothing or empty means the Templates folder beside the add-in.
    ''' </summary>
    Friend Shared Property TemplatePath() As String
        Get
            ' Nothing comes back when the value is absent. The empty-string case arises when an
            ' empty string was written to clear the value.
            Return CStr(Registry.GetValue(KeyName, "TemplatePath", Nothing))
        End Get
        Set(ByVal value As String)
            Registry.SetValue(KeyName, "TemplatePath", value)
        End Set
    End Property

    Friend Shared Property InstallID() As String
        Get
            ' This has no default and no generation here, so it reads Nothing until some caller
            ' writes it.
            Return CStr(Registry.GetValue(KeyName, "InstallID", Nothing))
        End Get
        Set(ByVal value As String)
            Registry.SetValue(KeyName, "InstallID", value)
        End Set
    End Property

    Friend Shared Property Vote() As Integer
        Get
            Return GetInteger("Vote", 0)
        End Get
        Set(ByVal value As Integer)
            Registry.SetValue(KeyName, "Vote", value)
        End Set
    End Property
#End Region

#Region "Install date"
    ''' <summary>
    ''' The day the trial started. The first read, at first start, writes today. A stored value that
    ''' does not parse reads as Date.MinValue, so the trial counts as expired rather than restarting.
    ''' </summary>
    Friend Shared ReadOnly Property InstallDate() As Date
        Get
            Dim value As Object = Registry.GetValue(KeyName, "InstallDate", Nothing)
            ' A missing value means first start. Today's date is written at once, so every later
            ' read returns the same day instead of a new one.
            If value Is Nothing Then
                Dim today As Date = Date.Today
                ' The date is stored as "yyyy-MM-dd" invariant text, not as a culture-formatted
                ' date.
                Registry.SetValue(KeyName, "InstallDate", today.ToString(InstallDateFormat, CultureInfo.InvariantCulture))
                Return today
            End If
            Dim result As Date
            ' An exact parse rejects any other layout, including digits returned by CStr from a
            ' DWORD value. The result has midnight as its time and an Unspecified Kind.
            If Date.TryParseExact(CStr(value), InstallDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then
                Return result
            End If
            Return Date.MinValue
        End Get
    End Property
#End Region

#Region "Values by name"
    ''' <summary>
    ''' This is the one read path for the typed helpers. The returned object's type follows the
    ''' stored kind: REG_DWORD gives Integer and REG_SZ gives String.
    ''' </summary>
    Friend Shared Function GetValue(ByVal name As String, ByVal defaultValue As Object) As Object
        ' When the key exists but the value does not, Registry.GetValue itself returns
        ' defaultValue. The Nothing check below covers the missing-key case, so callers get the
        ' default either way.
        Dim value As Object = Registry.GetValue(KeyName, name, defaultValue)
        ' Registry.GetValue returns Nothing, not the default, when the key itself does not exist.
        If value Is Nothing Then value = defaultValue
        Return value
    End Function

    Friend Shared Sub SetValue(ByVal name As String, ByVal value As Object)
        ' The registry kind is inferred from the .NET type of value: Int32 becomes DWORD, and most
        ' other types are stored as their string form.
        Registry.SetValue(KeyName, name, value)
    End Sub

    Private Shared Function GetInteger(ByVal name As String, ByVal defaultValue As Integer) As Integer
        ' Convert.ToInt32 accepts a boxed Int32 from a DWORD as well as numeric text such as "30".
        ' Text that is not an integer raises FormatException instead of falling back to the
        ' default.
        Return Convert.ToInt32(GetValue(name, defaultValue), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Sizes are stored as invariant text, so they read back the same in every culture.
    ''' </summary>
    Private Shared Function GetSingle(ByVal name As String, ByVal defaultValue As Single) As Single
        ' The Single default is boxed and converted back unchanged when nothing is stored. Stored
        ' text that is not a number raises FormatException.
        Return Convert.ToSingle(GetValue(name, defaultValue), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Booleans are stored as the text Registry.SetValue writes for them ("True" or "False").
    ''' </summary>
    Private Shared Function GetBoolean(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        ' Convert.ToBoolean matches "True" and "False" without regard to case, maps any nonzero
        ' DWORD to True, and raises FormatException for other text.
        Return Convert.ToBoolean(GetValue(name, defaultValue), CultureInfo.InvariantCulture)
    End Function
#End Region
End Class
End Namespace
