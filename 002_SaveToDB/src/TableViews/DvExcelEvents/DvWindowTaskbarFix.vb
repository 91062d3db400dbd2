Imports Galtario.ExcelEvents
Imports Galtario.WinAPI.NativeMethods
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Namespace TableViews.DvExcelEvents
Friend NotInheritable Class DvWindowTaskBarFix
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Shared and never reset: once set, both methods return at once for the rest of the session.
    ''' </summary>
    Private Shared ShowWindowsInTaskbarFixed As Boolean = False

    ''' <summary>
    ''' Voert de fix uit bij de activatie van een werkboek.
    ''' </summary>
    ''' <remarks>Fix: <see cref="Application.ShowWindowsInTaskbar"/>.</remarks>
    Friend Shared Sub FixShowWindowsInTaskbar(wb As Workbook)
        ' Bugfix voor Excel 2007 en Excel 2010:
        ' In Excel 2013 is de aanroep ShowWindowsInTaskbar = False een no-op.
        ' bron: http://bettersolutions.com/excel/VBA-EVENTS/onwindowactivate-macro.htm

        If (Not ShowWindowsInTaskbarFixed) AndAlso (wb.Application.Version < "15.0") Then
            ' Na de idle-event wordt afgekeken of de aangeroepen Application-method 
            ' nu wel goed gewerkt heeft.
            ExcelHook.IdleSubcription("FixShowWindows") = True
        End If
    End Sub

    ''' <summary>
    ''' Voert de fix uit indien deze nodig is op het Idle-event.
    ''' </summary>
    ''' <remarks>Pas uitvoeren na WorkbookActivate; tijdens de event wordt de oproep naar
    ''' Application.ShowWindowsInTaskbar niet uitgevoerd.
    ''' Fix: <see cref="Application.ShowWindowsInTaskbar"/>.
    ''' </remarks>
    Friend Shared Sub FixShowWindowsInTaskbarOnIdle(wb As Workbook)
        If ShowWindowsInTaskbarFixed Then
            Return
        End If

        ' A workbook without a window is left alone; the fix is tried with one or more
        ' windows.
        If wb.Windows.Count < 1 Then
            Return
        End If

        Dim app As Application = wb.Application

        ' Idem als vorige fix: ShowWindowsInTaskbar = False is hier ook een no-op.
        ' Handmatig de taakvenster verwijderen kon zonder deze aanroepen wel. 
        ' Dat betekent blijbaar dat Excel 2007/2010 haar eigen windows hierna wel
        ' aanziet en open laat. We simuleren hiermee hetzelfde.
        If app.ShowWindowsInTaskbar Then
            ' Checks first, so that a taskbar entry that already exists ends the fix without
            ' toggling the setting.
            If Not WorkbookWindowFoundInTaskbar(wb) Then
                ' Valideren als het resultaat van '= False' en dan '= True' heeft
                ' tot fout geleid; ontkoppelen van COM-interopclass: indien de oproep
                ' naar ShowWindowsInTaskbar apart offline werd uitgevoerd, werden
                ' ExternalExceptions geworpen.
                Try
                    ' The result is judged by the second search below, not by whether this toggle
                    ' throws.
                    app.ShowWindowsInTaskbar = False
                    app.ShowWindowsInTaskbar = True
                Catch e As ExternalException
                End Try
            Else
                ' Fix is niet nodig
                ShowWindowsInTaskbarFixed = True
                Return
            End If

            ' Still missing: the subscription is set again, so the attempt repeats on the next
            ' idle call while the flag stays False.
            If Not WorkbookWindowFoundInTaskbar(wb) Then
                ' Fix is niet succesvol geweest. Verdere pogingen bij de
                ' volgende idle-call
                ExcelHook.IdleSubcription("FixShowWindows") = True
                Return
            End If

            ' Fix is geslaagd
            ShowWindowsInTaskbarFixed = True
        End If
    End Sub

    ''' <summary>
    ''' Searches top-level windows by caption. For "Book1.xlsx" with two windows it looks for
    ''' "Book1.xlsx:1", then "Microsoft Excel - Book1.xlsx".
    ''' </summary>
    Private Shared Function WorkbookWindowFoundInTaskbar(wb As Workbook) As Boolean
        Dim wbName As String = wb.Name
        ' Bij één venster heeft de caption geen suffix
        Dim Caption As String = wbName + If(wb.Windows.Count = 1, "", ":1")

        ' Als er geen (1e) window staat voor een werkboek, dan is de taskbar-fix nog nodig.
        Return Not FindWindowByCaption(IntPtr.Zero, Caption).Equals(IntPtr.Zero) OrElse
                Not FindWindowByCaption(IntPtr.Zero, "Microsoft Excel - " + wbName).Equals(IntPtr.Zero)

    End Function

End Class
End Namespace
