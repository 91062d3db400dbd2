Imports System.Globalization
Imports Galtario.Core
Imports Galtario.ExcelCore
Imports Galtario.ExcelEvents
Imports SaveToDB.DbExcelEvents
Imports SaveToDB.ExcelApp
Imports TableViews.DvExcelEvents
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SaveToDB
''' <summary>
''' The add-in as the host starts it: it creates the ribbon, starts the add-in's parts in order
''' and hands out the ribbon and the automation object.
''' </summary>
Friend NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    ''' <summary>The manifest name of the embedded ribbon XML.</summary>
    Friend Const RibbonXmlResourceName As String = "RibbonSaveToDB.xml"

    Friend ReadOnly Property Application As Excel.Application

    Private _Ribbon As RibbonSaveToDB
    Private _Utilities As AddInUtilities

    Friend Sub New(ByVal app As Excel.Application)
        Application = app
        If Globals.ThisAddIn Is Nothing Then Globals.ThisAddIn = Me
    End Sub

    Friend ReadOnly Property Ribbon As RibbonSaveToDB
        Get
            If _Ribbon Is Nothing Then _Ribbon = New RibbonSaveToDB(RibbonXmlResourceName)
            Return _Ribbon
        End Get
    End Property

    Protected Overrides Function CreateRibbonExtensibilityObject() As Object
        Return Ribbon.RibbonExtensibilityObject
    End Function

    Protected Overrides Function RequestComAddInAutomationService() As Object
        If _Utilities Is Nothing Then _Utilities = New AddInUtilities()
        Return _Utilities
    End Function

    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Startup
        TaskPaneManager.CustomTaskPanes = CustomTaskPanes
        AddInGlobal.ExcelCultureInfo = CultureInfo.CurrentUICulture
        LoadLanguage()
        DbApp.Startup(Application)
        DbApp.LoadLanguage()

        With Ribbon
            .Application = Application
            .AddInCultureInfo = LocalizationManager.CultureInfo
        End With
        DbRibbonUpdate.Startup(Ribbon)
        DbRibbonEvents.Startup(Ribbon)
        DvRibbonUpdate.Startup(Ribbon)
        DvRibbonEvents.Startup(Ribbon)

        DbExcelEvents.DbExcelEvents.Startup(Ribbon, Application)
        DvExcelEvents.Startup(Ribbon, Application)
        ExcelEvents.Startup(Application)
        ExcelHook.SetupHook()
        Global.TableViews.Windows.DvWindowManager.Startup(Application)
        UndoStack.Application = Application
        ' Undo steps made before the start (or left from an earlier start) are not the add-in's.
        UndoStack.UpdateLastUndoList(False)

        ExcelEvents.LoadWorkbooksAtStartup(Application)
        DbRibbonUpdate.UpdateRibbonStartupInfo()
        DvRibbonUpdate.ReloadOptions()
        ' The licence check turned the workbook features off until it knew the trial's state; the
        ' ribbon now shows the workbook that was open before the start.
        DbRibbonUpdate.UpdateRibbon()
        DvRibbonUpdate.UpdateRibbon()
    End Sub

    Private Sub ThisAddIn_Shutdown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shutdown
        ExcelHook.RemoveHook()
        ExcelEvents.Shutdown()
        DvExcelEvents.Shutdown()
        DbExcelEvents.DbExcelEvents.Shutdown()
        TableViews.DvOptions.SaveOptions()
        UndoStack.Application = Nothing
    End Sub

    ''' <summary>
    ''' Loads the chosen display language, else Excel's, and the help file for it.
    ''' </summary>
    Private Shared Sub LoadLanguage()
        Dim culture As CultureInfo = AddInGlobal.ExcelCultureInfo
        Dim name As String = AppReg.DbRegistry.DisplayLanguage
        If Not String.IsNullOrEmpty(name) Then culture = New CultureInfo(name)
        LocalizationManager.Load("SaveToDB-", culture)

        Dim addInFileName As New Uri(Reflection.Assembly.GetExecutingAssembly.CodeBase)
        AppHelp.Load(IO.Path.Combine(IO.Path.GetDirectoryName(addInFileName.LocalPath), "Help"),
                     IO.Path.GetFileNameWithoutExtension(addInFileName.LocalPath), LocalizationManager.CultureInfo)
    End Sub

End Class

Partial Friend NotInheritable Class Globals
    Private Shared _ThisAddIn As ThisAddIn
    Private Shared _ThisRibbonCollection As ThisRibbonCollection
End Class

''' <summary>The add-in's ribbons as VSTO lists them; the add-in's ribbon is RibbonSaveToDB.</summary>
Friend NotInheritable Class ThisRibbonCollection
    Friend Sub New(ByVal factory As Microsoft.Office.Tools.Ribbon.RibbonFactory)
    End Sub
End Class
End Namespace
