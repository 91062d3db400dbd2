Namespace TableViews.DvExcelEvents
Partial Friend Class RibbonTableViews

    ''' <summary>
    ''' The TableViews option check boxes and the help and about buttons.
    ''' </summary>
    Friend WithEvents CheckBoxShowTableViewsAtDataTab As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("CheckBoxShowTableViewsAtDataTab")
    Friend WithEvents CheckBoxShowTableViewsAtViewTab As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("CheckBoxShowTableViewsAtViewTab")
    Friend WithEvents CheckBoxShowTableViewsAtDesignTab As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("CheckBoxShowTableViewsAtDesignTab")
    Friend WithEvents CheckBoxShowTableViewsUrlMenu As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("CheckBoxShowTableViewsUrlMenu")
    Friend WithEvents CheckBoxShowTableViewsContextMenu As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("CheckBoxShowTableViewsContextMenu")
    Friend WithEvents CheckBoxAutoActivateTableRelatedWindows As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("CheckBoxAutoActivateTableRelatedWindows")
    Friend WithEvents CheckBoxAutoArrangeWindows As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("CheckBoxAutoArrangeWindows")
    Friend WithEvents CheckBoxAutoHideTaskbarMdiWindows As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("CheckBoxAutoHideTaskbarMdiWindows")
    Friend WithEvents CheckBoxDoubleClickCalendar As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("CheckBoxDoubleClickCalendar")
    Friend WithEvents CheckBoxAutoFilterRow As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("CheckBoxAutoFilterRow")
    Friend WithEvents CheckBoxAutoOpenLastFile As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("CheckBoxAutoOpenLastFile")
    Friend WithEvents ButtonTableViewsRateProduct As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("ButtonTableViewsRateProduct")
    Friend WithEvents ButtonTableViewsRecommend As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("ButtonTableViewsRecommend")
    Friend WithEvents ButtonTableViewsAbout As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("ButtonTableViewsAbout")
    Friend WithEvents ButtonTableViewsOnlineHelp As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("ButtonTableViewsOnlineHelp")
    Friend WithEvents ButtonTableViewsSupport As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("ButtonTableViewsSupport")
    Friend WithEvents ButtonTableViewsVisitWebsite As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("ButtonTableViewsVisitWebsite")
    Friend WithEvents ButtonTableViewsRateAtPinpoint As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("ButtonTableViewsRateAtPinpoint")
    Friend WithEvents ButtonTableViewsCheckUpdates As Galtario.ExcelRibbon.MyRibbonControl = CreateRibbonControl("ButtonTableViewsCheckUpdates")

End Class
End Namespace
