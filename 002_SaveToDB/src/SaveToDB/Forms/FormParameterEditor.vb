' A dialog for editing a parameter's list of values as text, one value per line. The caller sets
' ParameterName, ExcelDataType and a non-null Items list before showing it. Load copies Items into
' the text box. Sort and OK both go through GetItemArray, which removes duplicates and, for date,
' number and boolean types, drops lines that do not parse. OK replaces the contents of the
' caller's Items list in place; Cancel closes and leaves it as it was.
Imports Galtario.Core
Imports Galtario.Data

Namespace SaveToDB.Forms
Friend Class FormParameterEditor

#Region " Const "

    ''' <summary>
    ''' The help topic passed to AppHelp by both help handlers.
    ''' </summary>
    Private Const TopicId As String = "1033"

#End Region

#Region " Private fields "

    Private _ParameterName As String
    Private _ExcelDataType As DbExcelType
    Private _Items As List(Of String)

#End Region

#Region " Properties "

    Friend Property ParameterName() As String
        Get
            Return _ParameterName
        End Get
        Set(value As String)
            _ParameterName = value
        End Set
    End Property

    Friend Property ExcelDataType() As DbExcelType
        Get
            Return _ExcelDataType
        End Get
        Set(value As DbExcelType)
            _ExcelDataType = value
        End Set
    End Property

    ''' <summary>
    ''' The caller keeps the same list object, so it sees the edits made by ButtonOK_Click without
    ''' reading this property back.
    ''' </summary>
    Friend Property Items() As List(Of String)
        Get
            Return _Items
        End Get
        Set(value As List(Of String))
            _Items = value
        End Set
    End Property

#End Region

#Region " Constructor "

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region " Private classes "

    ''' <summary>
    ''' A value that does not parse is treated as DateTime.MinValue, so it sorts before every valid
    ''' date.
    ''' </summary>
    Private Class StringDateTimeComparer
        Implements IComparer(Of String)

        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
            Dim xDateTime As DateTime = DateTime.MinValue
            Dim yDateTime As DateTime = DateTime.MinValue
            If Not DateTime.TryParse(Trim(x), xDateTime) Then xDateTime = DateTime.MinValue
            If Not DateTime.TryParse(Trim(y), yDateTime) Then yDateTime = DateTime.MinValue
            Return DateTime.Compare(xDateTime, yDateTime)
        End Function

    End Class

    ''' <summary>
    ''' A value that does not parse counts as Double.MinValue and sorts first. For example, "abc",
    ''' "2" and "-5" sort as "abc", "-5", "2".
    ''' </summary>
    Private Class StringDoubleComparer
        Implements IComparer(Of String)

        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
            Dim xDouble As Double = Double.MinValue
            Dim yDouble As Double = Double.MinValue
            If Not Double.TryParse(x, xDouble) Then xDouble = Double.MinValue
            If Not Double.TryParse(y, yDouble) Then yDouble = Double.MinValue
            Return xDouble.CompareTo(yDouble)
        End Function

    End Class

    ''' <summary>
    ''' "True" or "False" in any letter case, or the integer 1, sets the value. Every other string
    ''' counts as False, so False sorts before True.
    ''' </summary>
    Private Class StringBooleanComparer
        Implements IComparer(Of String)

        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
            Dim xBool As Boolean = False
            Dim yBool As Boolean = False
            If Not Boolean.TryParse(x, xBool) Then
                Dim xInt As Integer = 0
                If Integer.TryParse(x, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, xInt) AndAlso xInt = 1 Then
                    xBool = True
                End If
            End If
            If Not Boolean.TryParse(y, yBool) Then
                Dim yInt As Integer = 0
                If Integer.TryParse(y, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, yInt) AndAlso yInt = 1 Then
                    yBool = True
                End If
            End If
            Return xBool.CompareTo(yBool)
        End Function

    End Class

#End Region

#Region " Form events "

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' This throws if Items was not set before the form loads.
        Me.TextBoxValues.Lines = Me.Items.ToArray
        LocalizationManager.Load(Me)
        ' LabelTitle.Text is used as a composite format string after LocalizationManager.Load has
        ' run on the form, with ParameterName as argument {0}.
        Me.LabelTitle.Text = String.Format(Globalization.CultureInfo.InvariantCulture, Me.LabelTitle.Text, Me.ParameterName)
    End Sub

#End Region

#Region " Sort and clear "

    Private Sub ButtonClear_Click(sender As Object, e As EventArgs) Handles ButtonClear.Click
        Me.TextBoxValues.Clear()
    End Sub

    Private Sub ButtonSort_Click(sender As Object, e As EventArgs) Handles ButtonSort.Click
        Dim lines() As String = Me.GetItemArray()
        Select Case Me.ExcelDataType
            ' Reversing the ascending sort puts the most recent date or time first.
            Case DbExcelType.Date, DbExcelType.DateTime, DbExcelType.Time
                Dim comp As IComparer(Of String) = New StringDateTimeComparer()
                Array.Sort(lines, comp)
                Array.Reverse(lines)
            Case DbExcelType.Currency, DbExcelType.Double
                Dim comp As IComparer(Of String) = New StringDoubleComparer()
                Array.Sort(lines, comp)
            Case DbExcelType.Boolean
                Dim comp As IComparer(Of String) = New StringBooleanComparer()
                Array.Sort(lines, comp)
            Case Else
                ' Other types use default string ordering, so "10" sorts before "9".
                Array.Sort(lines)
        End Select
        Me.TextBoxValues.Lines = lines
    End Sub

    ''' <summary>
    ''' Distinct runs before trimming, so "5" and " 5" both survive as separate lines. The typed
    ''' branches drop blank lines. The default branch keeps at most one blank line, because Distinct
    ''' reduces repeated blank lines to one.
    ''' </summary>
    Private Function GetItemArray() As String()
        Select Case Me.ExcelDataType
            Case DbExcelType.Date, DbExcelType.DateTime, DbExcelType.Time
                Dim date1 As DateTime = Nothing
                Return Me.TextBoxValues.Lines.Distinct().Where(Function(s) Trim(s).Length > 0 AndAlso DateTime.TryParse(Trim(s), date1)).ToArray
            Case DbExcelType.Currency, DbExcelType.Double
                Dim double1 As Double = Nothing
                Return Me.TextBoxValues.Lines.Distinct().Where(Function(s) Trim(s).Length > 0 AndAlso Double.TryParse(Trim(s), double1)).ToArray
            Case DbExcelType.Boolean
                Dim boolean1 As Boolean = False
                Dim boolean2 As Integer = 0
                ' A line counts as boolean if it parses as True/False or is the integer 0 or 1.
                ' For example, "2" and "yes" are removed.
                Return Me.TextBoxValues.Lines.Distinct().Where(Function(s) Trim(s).Length > 0 AndAlso (Boolean.TryParse(Trim(s), boolean1) OrElse (Integer.TryParse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, boolean2) AndAlso (boolean2 = 0 OrElse boolean2 = 1)))).ToArray
            Case Else
                Return Me.TextBoxValues.Lines.Distinct().ToArray
        End Select
    End Function

#End Region

#Region " Button OK/Cancel "

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        Me.Close()
    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        ' The filtered values are written back into the existing list object rather than a new
        ' one, so invalid lines the user typed are dropped on OK.
        Me.Items.Clear()
        Me.Items.AddRange(Me.GetItemArray().ToList)
        Me.Close()
    End Sub

#End Region

#Region " Help "

    Private Sub Form_HelpButtonClicked(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.HelpButtonClicked
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, TopicId)
        ' Cancelling stops the form from entering its help-cursor mode after the topic has been
        ' shown.
        e.Cancel = True
    End Sub

    Private Sub Form_HelpRequested(sender As Object, hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, TopicId)
        ' Setting Handled stops the help request from being passed on to parent controls.
        hlpevent.Handled = True
    End Sub

#End Region

End Class
End Namespace
