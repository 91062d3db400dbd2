' A popup calendar that picks a date for an Excel range. On load it preselects a date from the
' target cell's value; choosing a date hides the form, writes that date into the range as a short
' date string, and clears Target. Target must be set before the form loads for the cell value to
' be used.
Imports Microsoft.Office.Interop.Excel
Imports Galtario.Core
Imports Galtario.ExcelCore

Namespace TableViews.Forms
Public Class FormCalendar

  Private mvarTarget As Range
  Public Property Target As Range
    Get
      Return mvarTarget
    End Get
    Set(ByVal value As Range)
      mvarTarget = value
    End Set
  End Property

  Public Property CellDate As Date
    Get
      Return MonthCalendar1.SelectionEnd
    End Get
    Set(ByVal Value As Date)
      ' A year of 1 or less covers an unset Date (1 Jan 0001) and falls back to today.
      If Value.Year <= 1 Then Value = Date.Now
      Try
        MonthCalendar1.SelectionEnd = Value
      Catch ex As ArgumentOutOfRangeException
        MonthCalendar1.SelectionEnd = Date.Now
      End Try
    End Set
  End Property

#Region "Form Events"

#Region "Form Load Event"
  Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    LocalizationManager.Load(Me)
    ClientSize = MonthCalendar1.PreferredSize

    ' Non-date cell values are read as OLE Automation serials, where 0 is 30 Dec 1899. Negative
    ' serials and non-numeric values fall back to today.
    If Target IsNot Nothing AndAlso Target.Value IsNot Nothing Then
      If IsDate(Target.Value) = True Then
        CellDate = CDate(Target.Value)
      Else
        If Not IsNumeric(Target.Value) OrElse CDbl(Target.Value) < 0 Then
          CellDate = Date.Now
        Else
          CellDate = Date.FromOADate(CDbl(Target.Value))
        End If
      End If
    Else
      CellDate = Date.Now
    End If
  End Sub
#End Region

  Private Sub Form_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
    Dim CurrentTarget As Object = Target
  End Sub

  Private Sub Form_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
    If e.KeyChar = ChrW(Keys.Escape) Then Close()
  End Sub

#End Region

#Region "Calendar Control Events"
#Region "Date Selected"
  Private Sub MonthCalendar1_DateSelected(sender As Object, e As DateRangeEventArgs) Handles MonthCalendar1.DateSelected
    ' Hiding first means a repeat DateSelected while hidden writes nothing more.
    If Visible Then
      Visible = False

      If Target IsNot Nothing Then
        ' ToShortDateString follows the current culture, so the text written depends on regional
        ' settings.
        ExcelFunctions.InsertCellValue(Target, e.End.ToShortDateString)
        Target = Nothing
      End If
    End If
  End Sub
#End Region

#End Region
End Class
End Namespace
