' Snapshots one Excel window's active sheet, position, size, display options and the application's
' usable area, and later replays them onto a window. The Window constructor captures the values.
' ApplyToWindow compares the saved usable width and height with the current ones and scales
' position and size by those ratios, so a layout saved on one screen size still fits another.
Option Strict On
Imports Microsoft.Office.Interop.Excel
Imports Galtario.ExcelCore.ExcelFunctions

Namespace TableViews
Friend Class DvWindowInfo
    ''' <summary>
    ''' Gaps and minimum sizes used when scaling. A window whose Left or Top equals UsableLeft or
    ''' UsableTop sits on the usable area's edge and keeps that coordinate unscaled.
    ''' </summary>
    Private Shared Property hSpace As Double = 1.5R
    Private Shared Property vSpace As Double = 1.5R
    Private Shared Property MinHeight As Double = 97.5R
    Private Shared Property MinWidth As Double = 57R
    Private Shared Property UsableLeft As Double = 1R
    Private Shared Property UsableTop As Double = 1R

    Friend Property SheetName As String
    Friend Property SheetType As XlSheetType
    Friend Property WindowState As XlWindowState
    Friend Property Left As Double
    Friend Property Top As Double
    Friend Property Width As Double
    Friend Property Height As Double
    Friend Property UsableWidth As Double
    Friend Property UsableHeight As Double
    Friend Property DisplayGridlines As Boolean = True
    Friend Property DisplayHeadings As Boolean = True
    Friend Property DisplayHorizontalScrollBar As Boolean = True
    Friend Property DisplayVerticalScrollBar As Boolean = True
    Friend Property DisplayWorkbookTabs As Boolean = True

    Friend Sub New()
    End Sub

    Friend Sub New(ByVal wn As Window)
        Dim ws As Object = wn.ActiveSheet
        SheetName = GetSheetName(ws)
        SheetType = GetSheetType(ws)
        WindowState = wn.WindowState
        Left = wn.Left
        Top = wn.Top
        Width = wn.Width
        Height = wn.Height
        With wn.Application
            UsableWidth = .AppUsableWidth
            UsableHeight = .AppUsableHeight
        End With

        ' Gridlines and headings are read only for worksheets; other sheet types keep the True
        ' defaults.
        Select Case SheetType
            Case XlSheetType.xlWorksheet
                DisplayGridlines = wn.DisplayGridlines
                DisplayHeadings = wn.DisplayHeadings
        End Select

        DisplayHorizontalScrollBar = wn.DisplayHorizontalScrollBar
        DisplayVerticalScrollBar = wn.DisplayVerticalScrollBar
        DisplayWorkbookTabs = wn.DisplayWorkbookTabs
    End Sub

    Friend Function ApplyToWindow(ByVal wn As Window) As Boolean
        With wn.Application
            ' A zero saved UsableHeight, as left by the parameterless constructor, makes the ratio
            ' 1, so nothing is scaled. Example: a saved height of 600 and a current height of 900
            ' give 1.5.
            Dim heightRatio As Double = .AppUsableHeight / If(UsableHeight = Nothing, .AppUsableHeight, UsableHeight)
            Dim widthRatio As Double = .AppUsableWidth / If(UsableWidth = Nothing, .AppUsableWidth, UsableWidth)

            Dim Lft As Double
            ' A window on the left edge stays there; otherwise Left scales, so Left 100 at ratio
            ' 1.5 becomes 150.
            If Left = UsableLeft _
                OrElse widthRatio = 1 Then
                Lft = Left
            Else
                Lft = Math.Round(Left * widthRatio, 0)
            End If

            Dim tp As Double
            If Top = UsableTop _
                OrElse heightRatio = 1 Then
                tp = Top
            Else
                tp = Math.Round(Top * heightRatio, 0)
            End If

            Dim wi As Double
            If widthRatio = 1 Then
                wi = Width
            ElseIf Width * widthRatio < MinWidth Then
                wi = MinWidth
            Else
                ' Scales the right edge plus the gap, then subtracts the gap and the new left, so
                ' neighbouring windows stay aligned. Example: Left 100, Width 300, ratio 1.5 gives
                ' round(401.5*1.5)=602, minus 1.5, minus 150, which is 450.5.
                wi = Math.Round((Left + Width + hSpace) * widthRatio, 0) - hSpace - If(Left > UsableLeft, Math.Round(Left * widthRatio, 0), Left)
            End If

            Dim ht As Double
            If heightRatio = 1 Then
                ht = Height
            ElseIf Height * heightRatio < MinHeight Then
                ht = MinHeight
            Else
                ' Uses the same edge-based scaling as the width, applied with vSpace, Top and
                ' heightRatio.
                ht = Math.Round((Top + Height + vSpace) * heightRatio, 0) - vSpace - If(Top > UsableTop, Math.Round(Top * heightRatio, 0), Top)
            End If

            With wn
                ' Each window property is written only when it differs from the target value.
                If .Top <> tp Then .Top = tp
                If .Left <> Lft Then .Left = Lft
                If .Width <> wi Then .Width = wi
                If .Height <> ht Then .Height = ht
                ' Sheet selection and display options are restored only for windows numbered above
                ' 1; the first window keeps its own.
                If .WindowNumber > 1 Then
                    If GetSheetName(.ActiveSheet) <> SheetName Then
                        ' The window is activated first, so wn.Application.Sheets resolves
                        ' SheetName in the active window's workbook.
                        .Activate()
                        SheetActivate(wn.Application.Sheets(SheetName))
                    End If
                    Select Case SheetType
                        Case XlSheetType.xlWorksheet
                            If .DisplayGridlines <> DisplayGridlines Then .DisplayGridlines = DisplayGridlines
                            If .DisplayHeadings <> DisplayHeadings Then .DisplayHeadings = DisplayHeadings
                    End Select
                    If .DisplayHorizontalScrollBar <> DisplayHorizontalScrollBar Then .DisplayHorizontalScrollBar = DisplayHorizontalScrollBar
                    If .DisplayVerticalScrollBar <> DisplayVerticalScrollBar Then .DisplayVerticalScrollBar = DisplayVerticalScrollBar
                    If .DisplayWorkbookTabs <> DisplayWorkbookTabs Then .DisplayWorkbookTabs = DisplayWorkbookTabs
                End If
            End With
            ' Returns True when either ratio differs from 1, meaning the geometry was scaled
            ' rather than copied.
            Return Not (widthRatio = 1 AndAlso heightRatio = 1)
        End With
    End Function
End Class
End Namespace
