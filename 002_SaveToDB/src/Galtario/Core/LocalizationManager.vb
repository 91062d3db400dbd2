Imports System.Globalization
Imports System.IO

Namespace Galtario.Core
''' <summary>
''' The add-in's interface translations. The keys are the English texts; the translations of a
''' culture are read from the file &lt;prefix&gt;&lt;culture&gt;.txt beside the add-in, one
''' key=value a line (e.g. SaveToDB-ru.txt). A key without a translation stands for itself.
''' </summary>
Friend NotInheritable Class LocalizationManager
    Private Sub New()
    End Sub

#Region "    Fields"

    Private Shared ReadOnly _Strings As New Dictionary(Of String, String)(StringComparer.Ordinal)

    Private Shared _InstalledCultures As IList(Of CultureInfo)

#End Region

#Region "    Properties"

    Private Shared _CultureInfo As CultureInfo = New CultureInfo("en")
    ''' <summary>The interface culture; English until a translation is loaded.</summary>
    Friend Shared ReadOnly Property CultureInfo As CultureInfo
        Get
            Return _CultureInfo
        End Get
    End Property

    Private Shared ReadOnly Property AddInFolder As String
        Get
            Return Path.GetDirectoryName(GetType(LocalizationManager).Assembly.Location)
        End Get
    End Property

#End Region

#Region "    Loading"

    ''' <summary>
    ''' Makes culture the interface culture and reads its translations for prefix. Translations
    ''' read before for the same culture (another prefix) are kept. The file of the culture's
    ''' language (SaveToDB-ru.txt for ru-RU) serves when the culture has none of its own; with
    ''' neither, the interface culture is English, whose strings are shown.
    ''' </summary>
    Friend Shared Sub Load(prefix As String, culture As CultureInfo)
        If Not culture.Equals(_CultureInfo) Then _Strings.Clear()
        _CultureInfo = culture
        Dim fileName = {culture.Name, culture.TwoLetterISOLanguageName}.
            Select(Function(name) Path.Combine(AddInFolder, prefix & name & ".txt")).FirstOrDefault(AddressOf File.Exists)
        If fileName Is Nothing Then _CultureInfo = New CultureInfo("en") : Return
        For Each line In File.ReadAllLines(fileName)
            Dim i = line.IndexOf("="c)
            If i > 0 Then _Strings(line.Substring(0, i)) = line.Substring(i + 1)
        Next
    End Sub

    ''' <summary>Translates the texts of a form, its controls, tool strip items and grid column headers.</summary>
    Friend Shared Sub Load(form As Form)
        LoadControl(form)
    End Sub

    Private Shared Sub LoadControl(control As Control)
        Dim text = Translate(control.Text)
        If text <> control.Text Then control.Text = text
        If TypeOf control Is ToolStrip Then
            For Each item As ToolStripItem In DirectCast(control, ToolStrip).Items
                LoadItem(item)
            Next
        ElseIf TypeOf control Is DataGridView Then
            For Each column As DataGridViewColumn In DirectCast(control, DataGridView).Columns
                column.HeaderText = Translate(column.HeaderText)
            Next
        End If
        For Each child As Control In control.Controls
            LoadControl(child)
        Next
    End Sub

    Private Shared Sub LoadItem(item As ToolStripItem)
        If TypeOf item Is ToolStripControlHost Then Return
        item.Text = Translate(item.Text)
        item.ToolTipText = Translate(item.ToolTipText)
        If TypeOf item Is ToolStripDropDownItem Then
            For Each child As ToolStripItem In DirectCast(item, ToolStripDropDownItem).DropDownItems
                LoadItem(child)
            Next
        End If
    End Sub

    ''' <summary>Adds a translation for a key that has none yet.</summary>
    Friend Shared Sub AddString(key As String, text As String)
        If Not _Strings.ContainsKey(key) Then _Strings.Add(key, text)
    End Sub

#End Region

#Region "    Strings"

    ''' <summary>
    ''' Returns the translation of key (or key itself) with the literal \r\n turned into line
    ''' breaks and {0}, {1}... replaced by args.
    ''' </summary>
    Friend Shared Function GetString(key As String, ParamArray args() As Object) As String
        Dim text = Translate(key)
        If text Is Nothing OrElse args Is Nothing OrElse args.Length = 0 Then Return text
        Return String.Format(text, args)
    End Function

    ''' <summary>The translation of key, or key itself, with the literal \r\n turned into line breaks.</summary>
    Private Shared Function Translate(key As String) As String
        Dim text As String = Nothing
        If key Is Nothing Then Return Nothing
        If Not _Strings.TryGetValue(key, text) Then text = key
        Return text.Replace("\r\n", vbCrLf)
    End Function

#End Region

#Region "    Cultures"

    ''' <summary>English and each culture with a translation file for prefix, by name.</summary>
    Friend Shared Function AvailableInterfaceCultures(prefix As String) As IList(Of CultureInfo)
        Dim cultures As New List(Of CultureInfo) From {New CultureInfo("en")}
        For Each fileName In Directory.GetFiles(AddInFolder, prefix & "*.txt").OrderBy(Function(f) f, StringComparer.Ordinal)
            Dim name = Path.GetFileNameWithoutExtension(fileName).Substring(prefix.Length)
            Try
                Dim culture = New CultureInfo(name)
                If Not cultures.Contains(culture) Then cultures.Add(culture)
            Catch ex As ArgumentException
            End Try
        Next
        Return cultures
    End Function

    ''' <summary>The languages (neutral cultures) of the system, by name.</summary>
    Friend Shared Function InstalledCultures() As IList(Of CultureInfo)
        If _InstalledCultures Is Nothing Then
            _InstalledCultures = Globalization.CultureInfo.GetCultures(CultureTypes.NeutralCultures).
                Where(Function(c) Not String.IsNullOrEmpty(c.Name)).
                OrderBy(Function(c) c.Name, StringComparer.Ordinal).ToList()
        End If
        Return _InstalledCultures
    End Function

#End Region

End Class
End Namespace
