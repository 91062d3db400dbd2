' Sets up the ribbon controls of an Excel add-in. The class derives from MyRibbonBase, and its
' constructor passes a ribbon XML resource name to the base, then gets one MyRibbonControl per
' control id from CreateRibbonControl. Apart from the four groups, each control kind comes in four
' copies: an unnumbered one plus copies numbered 1 to 3. Each numbered copy is created with the
' unnumbered id as a second argument. All 56 control fields are WithEvents, so any Handles clause
' on them takes effect once the constructor assigns the field; the Excel Application, the culture
' and the last list object are left unset here.
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel


Namespace TableViews.DvExcelEvents
Partial Friend Class RibbonTableViews
    Inherits Galtario.ExcelRibbon.MyRibbonBase

    ''' <summary>
    ''' Holds a culture for the add-in; the constructor never sets it, so it is Nothing until
    ''' something assigns it.
    ''' </summary>
    Friend Property AddInCultureInfo As System.Globalization.CultureInfo

    ''' <summary>
    ''' Always answers True in this class; because it is Overridable, a derived ribbon class can
    ''' override it to answer False.
    ''' </summary>
    Friend Overridable Function IsTableViews() As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Declared WithEvents, so methods with Handles clauses on this field receive Excel Application
    ''' events only once it holds an object. Assigning another Application moves those handlers to
    ''' it, and setting it to Nothing detaches them. The constructor does not assign it.
    ''' </summary>
    Friend WithEvents Application As Microsoft.Office.Interop.Excel.Application

    ''' <summary>
    ''' Keeps a reference to a DvListObject; it starts as Nothing because the constructor leaves it
    ''' alone, so code that reads it must allow for that.
    ''' </summary>
    Friend Property LastListObject As DvListObject

    ''' <summary>
    ''' The four group controls have no numbered copies. Like every MyRibbonControl field below,
    ''' each stays Nothing until the constructor assigns it, and its Handles clauses are inactive
    ''' until then.
    ''' </summary>
    Friend WithEvents GroupData As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents GroupView As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents GroupDesign As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents GroupSaveToDB As Galtario.ExcelRibbon.MyRibbonControl
    ''' <summary>
    ''' From here on, fields come in sets of four: the unnumbered control and copies 1, 2 and 3. The
    ''' numbered copies differ only in the arguments the constructor uses to create them.
    ''' </summary>
    Friend WithEvents LabelTableView As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents LabelTableView1 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents LabelTableView2 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents LabelTableView3 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents DropDownTableView As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents DropDownTableView1 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents DropDownTableView2 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents DropDownTableView3 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonShowAll As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonShowAll1 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonShowAll2 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonShowAll3 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonSave As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonSave1 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonSave2 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonSave3 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonCopyAndInsertRows As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonCopyAndInsertRows1 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonCopyAndInsertRows2 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonCopyAndInsertRows3 As Galtario.ExcelRibbon.MyRibbonControl
    ''' <summary>
    ''' The menu set is declared like the button sets; nothing in this class links it to the
    ''' direction buttons that follow.
    ''' </summary>
    Friend WithEvents MenuAddWindow As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents MenuAddWindow1 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents MenuAddWindow2 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents MenuAddWindow3 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonTableViewsDialog As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonTableViewsDialog1 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonTableViewsDialog2 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonTableViewsDialog3 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonOrganizeTableViews As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonOrganizeTableViews1 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonOrganizeTableViews2 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonOrganizeTableViews3 As Galtario.ExcelRibbon.MyRibbonControl
    ''' <summary>
    ''' Right, left, top and bottom each get their own set of four fields rather than one shared
    ''' control.
    ''' </summary>
    Friend WithEvents ButtonAddWindowRight As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowRight1 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowRight2 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowRight3 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowLeft As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowLeft1 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowLeft2 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowLeft3 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowTop As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowTop1 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowTop2 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowTop3 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowBottom As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowBottom1 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowBottom2 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonAddWindowBottom3 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonArrangeWindows As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonArrangeWindows1 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonArrangeWindows2 As Galtario.ExcelRibbon.MyRibbonControl
    Friend WithEvents ButtonArrangeWindows3 As Galtario.ExcelRibbon.MyRibbonControl

    ''' <summary>
    ''' Receives the ribbon XML resource name and only forwards it to MyRibbonBase; this constructor
    ''' does not read it.
    ''' </summary>
    Friend Sub New(ribbonXmlResourceName As String)
        ' VB requires this call to be the first statement, so the base ribbon is set up before any
        ' control is created below.
        MyBase.New(ribbonXmlResourceName)

        ' Groups are created with their id alone, with no second argument, since they have no
        ' numbered copies.
        GroupData = CreateRibbonControl("GroupData")
        GroupView = CreateRibbonControl("GroupView")
        GroupDesign = CreateRibbonControl("GroupDesign")
        GroupSaveToDB = CreateRibbonControl("GroupSaveToDB")
        ' Each set follows the same order: the unnumbered id first, then ids 1, 2 and 3. The id
        ' strings are literals, so renaming a field does not change the id it is created with.
        LabelTableView = CreateRibbonControl("LabelTableView")
        ' Worked example of the pattern: LabelTableView1 is created with id "LabelTableView1" and
        ' second argument "LabelTableView". Copies 2 and 3 pass the same second argument with
        ' their own ids. To add a fifth copy, declare another WithEvents field and add a matching
        ' call here in the same form.
        LabelTableView1 = CreateRibbonControl("LabelTableView1", "LabelTableView")
        LabelTableView2 = CreateRibbonControl("LabelTableView2", "LabelTableView")
        LabelTableView3 = CreateRibbonControl("LabelTableView3", "LabelTableView")
        DropDownTableView = CreateRibbonControl("DropDownTableView")
        DropDownTableView1 = CreateRibbonControl("DropDownTableView1", "DropDownTableView")
        DropDownTableView2 = CreateRibbonControl("DropDownTableView2", "DropDownTableView")
        DropDownTableView3 = CreateRibbonControl("DropDownTableView3", "DropDownTableView")
        ButtonShowAll = CreateRibbonControl("ButtonShowAll")
        ButtonShowAll1 = CreateRibbonControl("ButtonShowAll1", "ButtonShowAll")
        ButtonShowAll2 = CreateRibbonControl("ButtonShowAll2", "ButtonShowAll")
        ButtonShowAll3 = CreateRibbonControl("ButtonShowAll3", "ButtonShowAll")
        ' The save set uses the same unnumbered-then-1-to-3 order and second argument as every
        ' other set.
        ButtonSave = CreateRibbonControl("ButtonSave")
        ButtonSave1 = CreateRibbonControl("ButtonSave1", "ButtonSave")
        ButtonSave2 = CreateRibbonControl("ButtonSave2", "ButtonSave")
        ButtonSave3 = CreateRibbonControl("ButtonSave3", "ButtonSave")
        ButtonCopyAndInsertRows = CreateRibbonControl("ButtonCopyAndInsertRows")
        ButtonCopyAndInsertRows1 = CreateRibbonControl("ButtonCopyAndInsertRows1", "ButtonCopyAndInsertRows")
        ButtonCopyAndInsertRows2 = CreateRibbonControl("ButtonCopyAndInsertRows2", "ButtonCopyAndInsertRows")
        ButtonCopyAndInsertRows3 = CreateRibbonControl("ButtonCopyAndInsertRows3", "ButtonCopyAndInsertRows")
        ' The menu is created in the same way as the buttons, with its unnumbered id shared by
        ' copies 1 to 3.
        MenuAddWindow = CreateRibbonControl("MenuAddWindow")
        MenuAddWindow1 = CreateRibbonControl("MenuAddWindow1", "MenuAddWindow")
        MenuAddWindow2 = CreateRibbonControl("MenuAddWindow2", "MenuAddWindow")
        MenuAddWindow3 = CreateRibbonControl("MenuAddWindow3", "MenuAddWindow")
        ButtonTableViewsDialog = CreateRibbonControl("ButtonTableViewsDialog")
        ButtonTableViewsDialog1 = CreateRibbonControl("ButtonTableViewsDialog1", "ButtonTableViewsDialog")
        ButtonTableViewsDialog2 = CreateRibbonControl("ButtonTableViewsDialog2", "ButtonTableViewsDialog")
        ButtonTableViewsDialog3 = CreateRibbonControl("ButtonTableViewsDialog3", "ButtonTableViewsDialog")
        ButtonOrganizeTableViews = CreateRibbonControl("ButtonOrganizeTableViews")
        ButtonOrganizeTableViews1 = CreateRibbonControl("ButtonOrganizeTableViews1", "ButtonOrganizeTableViews")
        ButtonOrganizeTableViews2 = CreateRibbonControl("ButtonOrganizeTableViews2", "ButtonOrganizeTableViews")
        ButtonOrganizeTableViews3 = CreateRibbonControl("ButtonOrganizeTableViews3", "ButtonOrganizeTableViews")
        ' The direction buttons are created in the order right, left, top, bottom, matching the
        ' order of their field declarations.
        ButtonAddWindowRight = CreateRibbonControl("ButtonAddWindowRight")
        ButtonAddWindowRight1 = CreateRibbonControl("ButtonAddWindowRight1", "ButtonAddWindowRight")
        ButtonAddWindowRight2 = CreateRibbonControl("ButtonAddWindowRight2", "ButtonAddWindowRight")
        ButtonAddWindowRight3 = CreateRibbonControl("ButtonAddWindowRight3", "ButtonAddWindowRight")
        ButtonAddWindowLeft = CreateRibbonControl("ButtonAddWindowLeft")
        ButtonAddWindowLeft1 = CreateRibbonControl("ButtonAddWindowLeft1", "ButtonAddWindowLeft")
        ButtonAddWindowLeft2 = CreateRibbonControl("ButtonAddWindowLeft2", "ButtonAddWindowLeft")
        ButtonAddWindowLeft3 = CreateRibbonControl("ButtonAddWindowLeft3", "ButtonAddWindowLeft")
        ButtonAddWindowTop = CreateRibbonControl("ButtonAddWindowTop")
        ButtonAddWindowTop1 = CreateRibbonControl("ButtonAddWindowTop1", "ButtonAddWindowTop")
        ButtonAddWindowTop2 = CreateRibbonControl("ButtonAddWindowTop2", "ButtonAddWindowTop")
        ButtonAddWindowTop3 = CreateRibbonControl("ButtonAddWindowTop3", "ButtonAddWindowTop")
        ButtonAddWindowBottom = CreateRibbonControl("ButtonAddWindowBottom")
        ButtonAddWindowBottom1 = CreateRibbonControl("ButtonAddWindowBottom1", "ButtonAddWindowBottom")
        ButtonAddWindowBottom2 = CreateRibbonControl("ButtonAddWindowBottom2", "ButtonAddWindowBottom")
        ButtonAddWindowBottom3 = CreateRibbonControl("ButtonAddWindowBottom3", "ButtonAddWindowBottom")
        ' The last set. After copy 3 is assigned, all 56 control fields declared above hold a
        ' MyRibbonControl, and every Handles clause on them is active.
        ButtonArrangeWindows = CreateRibbonControl("ButtonArrangeWindows")
        ButtonArrangeWindows1 = CreateRibbonControl("ButtonArrangeWindows1", "ButtonArrangeWindows")
        ButtonArrangeWindows2 = CreateRibbonControl("ButtonArrangeWindows2", "ButtonArrangeWindows")
        ' Nothing follows this assignment, so any later setup of the controls has to go after this
        ' line and after the base constructor has finished.
        ButtonArrangeWindows3 = CreateRibbonControl("ButtonArrangeWindows3", "ButtonArrangeWindows")

    End Sub


End Class
End Namespace
