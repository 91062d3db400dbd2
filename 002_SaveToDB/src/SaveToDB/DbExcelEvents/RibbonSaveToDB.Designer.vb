Option Strict On

Imports Galtario.ExcelRibbon
Imports Galtario.WebAuth
Imports TableViews.DvExcelEvents

Namespace SaveToDB.DbExcelEvents
Friend Class RibbonSaveToDB : Inherits RibbonTableViews
#Region " CONSTRUCTORS "

    Friend Sub New ( _
            ribbonXmlResourceName As String _
        )
        MyBase.New(ribbonXmlResourceName)

        WebAuthSecurity.Salt.AppendChar("X"c)
        WebAuthSecurity.IV.AppendChar("X"c)
        WebAuthSecurity.Password.AppendChar("X"c)
        ComboBoxParameters = {ComboBoxParameter1, ComboBoxParameter2, ComboBoxParameter3, ComboBoxParameter4, ComboBoxParameter5, ComboBoxParameter6}
        DropDownParameters = {DropDownParameter1, DropDownParameter2, DropDownParameter3, DropDownParameter4, DropDownParameter5, DropDownParameter6}
    End Sub

#End Region

#Region " RIBBON VARIABLES DECLARATION "

    ' ======================================================================
    '   RIBBON VARIABLES DECLARATION
    ' ======================================================================
    Friend IsDbRibbonActive As Boolean = False
    Friend ComboBoxParameters(5) As MyRibbonControl
    Friend DropDownParameters(5) As MyRibbonControl

    Friend Overrides Function IsTableViews() As Boolean
        Return False
    End Function

    ' ======================================================================
    '   RIBBON CONTROLS DECLARATION
    ' ======================================================================

#Region " DB PUBLISHING CONTROLS "

    Friend WithEvents GroupTableData As MyRibbonControl = CreateRibbonControl("GroupTableData")
    Friend WithEvents SplitButtonDbSave As MyRibbonControl = CreateRibbonControl("SplitButtonDbSave")
    Friend WithEvents ButtonDbSave As MyRibbonControl = CreateRibbonControl("ButtonDbSave")
    Friend WithEvents ButtonDbSaveSQL As MyRibbonControl = CreateRibbonControl("ButtonDbSaveSQL")
    Friend WithEvents ButtonDbSaveByMerge As MyRibbonControl = CreateRibbonControl("ButtonDbSaveByMerge")
    Friend WithEvents ButtonDbSaveByMergeSQL As MyRibbonControl = CreateRibbonControl("ButtonDbSaveByMergeSQL")
    Friend WithEvents ButtonDbSaveTable As MyRibbonControl = CreateRibbonControl("ButtonDbSaveTable")
    Friend WithEvents ButtonDbSaveSheet As MyRibbonControl = CreateRibbonControl("ButtonDbSaveSheet")
    Friend WithEvents ButtonDbSaveWorkbook As MyRibbonControl = CreateRibbonControl("ButtonDbSaveWorkbook")
    Friend WithEvents ButtonDbSaveTableDataAs As MyRibbonControl = CreateRibbonControl("ButtonDbSaveTableDataAs")
    Friend WithEvents ButtonDbSaveQueryDataAs As MyRibbonControl = CreateRibbonControl("ButtonDbSaveQueryDataAs")
    Friend WithEvents MenuFilterChanges As MyRibbonControl = CreateRibbonControl("MenuFilterChanges")
    Friend WithEvents ButtonFilterNewAndChangedRows As MyRibbonControl = CreateRibbonControl("ButtonFilterNewAndChangedRows")
    Friend WithEvents ButtonFilterNewRows As MyRibbonControl = CreateRibbonControl("ButtonFilterNewRows")
    Friend WithEvents ButtonFilterChangedRows As MyRibbonControl = CreateRibbonControl("ButtonFilterChangedRows")
    Friend WithEvents ButtonFilterClear As MyRibbonControl = CreateRibbonControl("ButtonFilterClear")
    Friend WithEvents ButtonDbLoad As MyRibbonControl = CreateRibbonControl("ButtonDbLoad")
    Friend WithEvents ButtonDbLoadTable As MyRibbonControl = CreateRibbonControl("ButtonDbLoadTable")
    Friend WithEvents ButtonDbLoadTableFull As MyRibbonControl = CreateRibbonControl("ButtonDbLoadTableFull")
    Friend WithEvents ButtonDbLoadSheet As MyRibbonControl = CreateRibbonControl("ButtonDbLoadSheet")
    Friend WithEvents ButtonDbLoadWorkbook As MyRibbonControl = CreateRibbonControl("ButtonDbLoadWorkbook")
    Friend WithEvents ButtonConfigureQuery As MyRibbonControl = CreateRibbonControl("ButtonConfigureQuery")
    Friend WithEvents ButtonConfigureParameters As MyRibbonControl = CreateRibbonControl("ButtonConfigureParameters")
    Friend WithEvents ButtonConfigureParameters2 As MyRibbonControl = CreateRibbonControl("ButtonConfigureParameters2", "ButtonConfigureParameters")
    Friend WithEvents MenuActions As MyRibbonControl = CreateRibbonControl("MenuActions")
    Friend WithEvents GroupQueryList As MyRibbonControl = CreateRibbonControl("GroupQueryList")
    Friend WithEvents LabelQueryList As MyRibbonControl = CreateRibbonControl("LabelQueryList")
    Friend WithEvents ButtonReloadQueryList As MyRibbonControl = CreateRibbonControl("ButtonReloadQueryList")
    Friend WithEvents DropDownQueryList As MyRibbonControl = CreateRibbonControl("DropDownQueryList")
    Friend WithEvents ButtonConfigureQueryList As MyRibbonControl = CreateRibbonControl("ButtonConfigureQueryList")
    Friend WithEvents GroupQueryParameters As MyRibbonControl = CreateRibbonControl("GroupQueryParameters")

    Friend WithEvents ComboBoxParameter1 As MyRibbonControl = CreateRibbonControl("ComboBoxParameter1")

    Friend WithEvents ComboBoxParameter2 As MyRibbonControl = CreateRibbonControl("ComboBoxParameter2")
    Friend WithEvents ComboBoxParameter3 As MyRibbonControl = CreateRibbonControl("ComboBoxParameter3")
    Friend WithEvents ComboBoxParameter4 As MyRibbonControl = CreateRibbonControl("ComboBoxParameter4")
    Friend WithEvents ComboBoxParameter5 As MyRibbonControl = CreateRibbonControl("ComboBoxParameter5")
    Friend WithEvents ComboBoxParameter6 As MyRibbonControl = CreateRibbonControl("ComboBoxParameter6")

    Friend WithEvents DropDownParameter1 As MyRibbonControl = CreateRibbonControl("DropDownParameter1")
    Friend WithEvents DropDownParameter2 As MyRibbonControl = CreateRibbonControl("DropDownParameter2")
    Friend WithEvents DropDownParameter3 As MyRibbonControl = CreateRibbonControl("DropDownParameter3")
    Friend WithEvents DropDownParameter4 As MyRibbonControl = CreateRibbonControl("DropDownParameter4")
    Friend WithEvents DropDownParameter5 As MyRibbonControl = CreateRibbonControl("DropDownParameter5")
    Friend WithEvents DropDownParameter6 As MyRibbonControl = CreateRibbonControl("DropDownParameter6")

    Friend WithEvents ButtonParameterDialog As MyRibbonControl = CreateRibbonControl("ButtonParameterDialog")
    Friend WithEvents MenuWizards As MyRibbonControl = CreateRibbonControl("MenuWizards")
    Friend WithEvents ButtonConnectToDB As MyRibbonControl = CreateRibbonControl("ButtonConnectToDB")
    Friend WithEvents ButtonConnectToDB2 As MyRibbonControl = CreateRibbonControl("ButtonConnectToDB2", "ButtonConnectToDB")
    Friend WithEvents ButtonConnectPivotToDB As MyRibbonControl = CreateRibbonControl("ButtonConnectPivotToDB")
    Friend WithEvents ButtonPublishToDB As MyRibbonControl = CreateRibbonControl("ButtonPublishToDB")
    Friend WithEvents ButtonMergeToDB As MyRibbonControl = CreateRibbonControl("ButtonMergeToDB")
    Friend WithEvents ButtonChangeConnection As MyRibbonControl = CreateRibbonControl("ButtonChangeConnection")
    Friend WithEvents ButtonManageFramework As MyRibbonControl = CreateRibbonControl("ButtonManageFramework")
    Friend WithEvents ButtonMakeFrameworkWorkbook As MyRibbonControl = CreateRibbonControl("ButtonMakeFrameworkWorkbook")
    Friend WithEvents ButtonManageFormats As MyRibbonControl = CreateRibbonControl("ButtonManageFormats")
    Friend WithEvents MenuExternalTools As MyRibbonControl = CreateRibbonControl("MenuExternalTools")
    Friend WithEvents MenuWorkbookTemplates As MyRibbonControl = CreateRibbonControl("MenuWorkbookTemplates")
    Friend WithEvents MenuFormWizard As MyRibbonControl = CreateRibbonControl("MenuFormWizard")
    Friend WithEvents ButtonAddTableCursor As MyRibbonControl = CreateRibbonControl("ButtonAddTableCursor")
    Friend WithEvents ButtonRemoveTableCursor As MyRibbonControl = CreateRibbonControl("ButtonRemoveTableCursor")
    Friend WithEvents ButtonAddFormFields As MyRibbonControl = CreateRibbonControl("ButtonAddFormFields")
    Friend WithEvents ButtonRemoveFormFields As MyRibbonControl = CreateRibbonControl("ButtonRemoveFormFields")
    Friend WithEvents ButtonCleanNamedCells As MyRibbonControl = CreateRibbonControl("ButtonCleanNamedCells")
    Friend WithEvents MenuWindowWizard As MyRibbonControl = CreateRibbonControl("MenuWindowWizard")
    Friend WithEvents ButtonWizardArrangeWindows As MyRibbonControl = CreateRibbonControl("ButtonWizardArrangeWindows", "ButtonArrangeWindows")
    Friend WithEvents ButtonWizardAddWindowRight As MyRibbonControl = CreateRibbonControl("ButtonWizardAddWindowRight", "ButtonAddWindowRight")
    Friend WithEvents ButtonWizardAddWindowLeft As MyRibbonControl = CreateRibbonControl("ButtonWizardAddWindowLeft", "ButtonAddWindowLeft")
    Friend WithEvents ButtonWizardAddWindowTop As MyRibbonControl = CreateRibbonControl("ButtonWizardAddWindowTop", "ButtonAddWindowTop")
    Friend WithEvents ButtonWizardAddWindowBottom As MyRibbonControl = CreateRibbonControl("ButtonWizardAddWindowBottom", "ButtonAddWindowBottom")
    Friend WithEvents MenuPivotWizard As MyRibbonControl = CreateRibbonControl("MenuPivotWizard")
    Friend WithEvents ButtonCleanPivotItems As MyRibbonControl = CreateRibbonControl("ButtonCleanPivotItems")
    Friend WithEvents MenuRealTimeToDB As MyRibbonControl = CreateRibbonControl("MenuRealTimeToDB")
    Friend WithEvents ButtonRealTimeToDBConfigWorkbook As MyRibbonControl = CreateRibbonControl("ButtonRealTimeToDBConfigWorkbook")
    Friend WithEvents ButtonRealTimeToDBDataWorkbook As MyRibbonControl = CreateRibbonControl("ButtonRealTimeToDBDataWorkbook")
    Friend WithEvents ButtonRealTimeToDBStart As MyRibbonControl = CreateRibbonControl("ButtonRealTimeToDBStart")
    Friend WithEvents ButtonRealTimeToDB32Start As MyRibbonControl = CreateRibbonControl("ButtonRealTimeToDB32Start")
    Friend WithEvents ButtonRealTimeToDBHelp As MyRibbonControl = CreateRibbonControl("ButtonRealTimeToDBHelp")
    Friend WithEvents ButtonRealTimeToDBRegister As MyRibbonControl = CreateRibbonControl("ButtonRealTimeToDBRegister")
    Friend WithEvents MenuRealTimeToExcel As MyRibbonControl = CreateRibbonControl("MenuRealTimeToExcel")
    Friend WithEvents ButtonProviderManagerStart As MyRibbonControl = CreateRibbonControl("ButtonProviderManagerStart")
    Friend WithEvents ButtonRealTimeToExcelHelp As MyRibbonControl = CreateRibbonControl("ButtonRealTimeToExcelHelp")
    Friend WithEvents ButtonRealTimeToExcelRegister As MyRibbonControl = CreateRibbonControl("ButtonRealTimeToExcelRegister")
    Friend WithEvents MenuConnectionManager As MyRibbonControl = CreateRibbonControl("MenuConnectionManager")
    Friend WithEvents ButtonConnectionManagerStart As MyRibbonControl = CreateRibbonControl("ButtonConnectionManagerStart")
    Friend WithEvents ButtonConnectionManager32Start As MyRibbonControl = CreateRibbonControl("ButtonConnectionManager32Start")
    Friend WithEvents ButtonConnectionManagerHelp As MyRibbonControl = CreateRibbonControl("ButtonConnectionManagerHelp")
    Friend WithEvents MenuSqlCmd As MyRibbonControl = CreateRibbonControl("MenuSqlCmd")
    Friend WithEvents ButtonSqlCmdStart As MyRibbonControl = CreateRibbonControl("ButtonSqlCmdStart")
    Friend WithEvents ButtonSqlCmd32Start As MyRibbonControl = CreateRibbonControl("ButtonSqlCmdStart32")
    Friend WithEvents ButtonSqlCmdHelp As MyRibbonControl = CreateRibbonControl("ButtonSqlCmdHelp")
    Friend WithEvents ButtonSqlCmdRegister As MyRibbonControl = CreateRibbonControl("ButtonSqlCmdRegister")
    Friend WithEvents MenuWebCmd As MyRibbonControl = CreateRibbonControl("MenuWebCmd")
    Friend WithEvents ButtonWebCmdStart As MyRibbonControl = CreateRibbonControl("ButtonWebCmdStart")
    Friend WithEvents ButtonWebCmdHelp As MyRibbonControl = CreateRibbonControl("ButtonWebCmdHelp")
    Friend WithEvents ButtonWebCmdRegister As MyRibbonControl = CreateRibbonControl("ButtonWebCmdRegister")
    Friend WithEvents ButtonOptions As MyRibbonControl = CreateRibbonControl("ButtonOptions")
    Friend WithEvents ButtonOptions2 As MyRibbonControl = CreateRibbonControl("ButtonOptions2", "ButtonOptions")
    Friend WithEvents ButtonExcelOptions As MyRibbonControl = CreateRibbonControl("ButtonExcelOptions")
    Friend WithEvents CheckBoxHideAdvancedMenuItems As MyRibbonControl = CreateRibbonControl("CheckBoxHideAdvancedMenuItems")
    Friend WithEvents CheckBoxShowTaskPanes As MyRibbonControl = CreateRibbonControl("CheckBoxShowTaskPanes")
    Friend WithEvents CheckBoxShowCellEditor As MyRibbonControl = CreateRibbonControl("CheckBoxShowCellEditor")
    Friend WithEvents CheckBoxShowListEditor As MyRibbonControl = CreateRibbonControl("CheckBoxShowListEditor")
    Friend WithEvents GroupHelp As MyRibbonControl = CreateRibbonControl("GroupHelp")
    Friend WithEvents ButtonHelp As MyRibbonControl = CreateRibbonControl("ButtonHelp")
    Friend WithEvents ButtonViewHelp As MyRibbonControl = CreateRibbonControl("ButtonViewHelp")
    Friend WithEvents ButtonOnlineHelp As MyRibbonControl = CreateRibbonControl("ButtonOnlineHelp")
    Friend WithEvents ButtonSupport As MyRibbonControl = CreateRibbonControl("ButtonSupport")
    Friend WithEvents ButtonVisitWebsite As MyRibbonControl = CreateRibbonControl("ButtonVisitWebsite")
    Friend WithEvents ButtonWorkbookInfo As MyRibbonControl = CreateRibbonControl("ButtonWorkbookInfo")
    Friend WithEvents ButtonRegisterProduct As MyRibbonControl = CreateRibbonControl("ButtonRegisterProduct")
    Friend WithEvents ButtonPurchase As MyRibbonControl = CreateRibbonControl("ButtonPurchase")
    Friend WithEvents ButtonCheckUpdates As MyRibbonControl = CreateRibbonControl("ButtonCheckUpdates")
    Friend WithEvents ButtonAbout As MyRibbonControl = CreateRibbonControl("ButtonAbout")
    Friend WithEvents GroupInfo As MyRibbonControl = CreateRibbonControl("GroupInfo")
    Friend WithEvents LabelCopyrightInfo3 As MyRibbonControl = CreateRibbonControl("LabelCopyrightInfo3")

#End Region

#End Region

End Class
End Namespace
