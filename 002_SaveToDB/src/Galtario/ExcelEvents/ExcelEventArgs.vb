Imports Microsoft.Office


Namespace Galtario.ExcelEvents


  ''' <summary>Contains the arguments of events which are called by Excel
  ''' </summary>
  Public Class ExcelEventArgs
    Inherits EventArgs
  End Class


  ''' <summary>Contains the arguments of events which are related to a sheet and called by Excel
  ''' </summary>
  Public Class SheetEventArgs
    Inherits ExcelEventArgs
    ''' <summary>
    ''' Held as Object, so callers must cast before using any sheet members. The subclasses with a
    ''' Worksheet property do this cast for themselves.
    ''' </summary>
    Private _Sh As Object


    ''' <summary>Gets the sheet of the event.
    ''' </summary>
    Public ReadOnly Property Sh As Object
      Get
        Return _Sh
      End Get
    End Property


    ''' <summary>Initializes a new instance of the SheetEventArgs class.
    ''' </summary>
    ''' <param name="sh">The sheet to be stored as event argument.</param>
    Public Sub New(ByVal sh As Object)
      ' The value is stored without checks; Nothing is accepted and later returned by Sh.
      _Sh = sh
    End Sub
  End Class


  ''' <summary>Contains the arguments of the SheetActivate events raised by Excel.
  ''' </summary>
  Public Class SheetActivateEventArgs
    Inherits SheetEventArgs


    ''' <summary>Initializes a new instance of the SheetActivateEventArgs class.
    ''' </summary>
    ''' <param name="sh">The activated sheet.</param>
    Public Sub New(ByVal sh As Object)
      MyBase.New(sh)
    End Sub
  End Class


  ''' <summary>Contains the arguments of the SheetDeactivate events raised by Excel.
  ''' </summary>
  Public Class SheetDeactivateEventArgs
    Inherits SheetEventArgs


    ''' <summary>Initializes a new instance of the SheetDeactivateEventArgs class.
    ''' </summary>
    ''' <param name="sh">The deactivated sheet.</param>
    Public Sub New(ByVal sh As Object)
      MyBase.New(sh)
    End Sub
  End Class


  ''' <summary>Contains the arguments of the SheetSelectionChange events raised by Excel.
  ''' </summary>
  Public Class SheetSelectionChangeEventArgs
    Inherits SheetEventArgs
    Private _Target As Interop.Excel.Range


    ''' <summary>Gets the new selected range.
    ''' </summary>
    Public ReadOnly Property Target As Interop.Excel.Range
      Get
        Return _Target
      End Get
    End Property


    ''' <summary>Gets the sheet of the event as worksheet.
    ''' </summary>
    Public ReadOnly Property Worksheet As Interop.Excel.Worksheet
      Get
        ' DirectCast does not convert. It throws InvalidCastException when Sh holds anything other
        ' than a Worksheet, and it returns Nothing when Sh is Nothing.
        Return DirectCast(Sh, Interop.Excel.Worksheet)
      End Get
    End Property


    ''' <summary>Initializes a new instance of the SheetSelectionChangeEventArgs class.
    ''' </summary>
    ''' <param name="sh">The sheet on which the selection changed.</param>
    ''' <param name="target">The new selected range.</param>
    Public Sub New(ByVal sh As Object, ByVal target As Interop.Excel.Range)
      MyBase.New(sh)
      ' The range is stored without checks; Nothing is kept as is.
      _Target = target
    End Sub
  End Class


  ''' <summary>Contains the arguments of the SheetChange events raised by Excel.
  ''' </summary>
  Public Class SheetChangeEventArgs
    Inherits SheetEventArgs
    Private _Target As Interop.Excel.Range


    ''' <summary>Gets the changed range.
    ''' </summary>
    Public ReadOnly Property Target As Interop.Excel.Range
      Get
        Return _Target
      End Get
    End Property


    ''' <summary>Gets the sheet of the event as worksheet.
    ''' </summary>
    Public ReadOnly Property Worksheet As Interop.Excel.Worksheet
      Get
        ' Same rule as the Worksheet property of SheetSelectionChangeEventArgs: any non-Worksheet
        ' in Sh throws InvalidCastException, and Nothing gives Nothing.
        Return DirectCast(Sh, Interop.Excel.Worksheet)
      End Get
    End Property


    ''' <summary>Initializes a new instance of the SheetChangeEventArgs class.
    ''' </summary>
    ''' <param name="sh">The sheet on which the change occurred.</param>
    ''' <param name="target">The changed range.</param>
    Public Sub New(ByVal sh As Object, ByVal target As Interop.Excel.Range)
      MyBase.New(sh)
      ' The range is stored without checks; Nothing is kept as is.
      _Target = target
    End Sub
  End Class


  ''' <summary>Contains the arguments of events which are related to a window and called by Excel
  ''' </summary>
  Public Class WindowEventArgs
    Inherits ExcelEventArgs
    ''' <summary>
    ''' Both references are stored independently; nothing here checks that Wn belongs to Wb.
    ''' </summary>
    Private _Wb As Interop.Excel.Workbook
    Private _Wn As Interop.Excel.Window


    ''' <summary>Gets the workbook in which the event occurs.
    ''' </summary>
    Public ReadOnly Property Wb As Interop.Excel.Workbook
      Get
        Return _Wb
      End Get
    End Property


    ''' <summary>Gets the window of the event occuring.
    ''' </summary>
    Public ReadOnly Property Wn As Interop.Excel.Window
      Get
        Return _Wn
      End Get
    End Property


    ''' <summary>
    ''' This constructor serves the three window event classes, which only forward both values to
    ''' it.
    ''' </summary>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, ByVal wn As Interop.Excel.Window)
      _Wb = wb
      _Wn = wn
    End Sub
  End Class

  ''' <summary>Contains the arguments of the WindowActivate events raised by Excel.
  ''' </summary>
  Public Class WindowActivateEventArgs
    Inherits WindowEventArgs


    ''' <summary>Initializes a new instance of the WindowActivateEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook in which the event occurs.</param>
    ''' <param name="wn">The window of the event occuring.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, ByVal wn As Interop.Excel.Window)
      MyBase.New(wb, wn)
    End Sub
  End Class


  ''' <summary>Contains the arguments of the WindowDeactivate events raised by Excel.
  ''' </summary>
  Public Class WindowDeactivateEventArgs
    Inherits WindowEventArgs


    ''' <summary>Initializes a new instance of the WindowDeactivateEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook in which the event occurs.</param>
    ''' <param name="wn">The window of the event occuring.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, ByVal wn As Interop.Excel.Window)
      MyBase.New(wb, wn)
    End Sub
  End Class


  ''' <summary>Contains the arguments of the WindowResize events raised by Excel.
  ''' </summary>
  Public Class WindowResizeEventArgs
    Inherits WindowEventArgs


    ''' <summary>Initializes a new instance of the WindowResizeEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook in which the event occurs.</param>
    ''' <param name="wn">The window of the event occuring.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, ByVal wn As Interop.Excel.Window)
      MyBase.New(wb, wn)
    End Sub
  End Class


  ''' <summary>Contains the arguments of events which are raised by Excel and have only a workbook as argument.
  ''' </summary>
  Public Class ActiveWorkbookEventArgs
    Inherits ExcelEventArgs
    ''' <summary>
    ''' Shared by every event whose only payload is one workbook; the subclasses add no state except
    ''' where they declare their own fields.
    ''' </summary>
    Private _Wb As Interop.Excel.Workbook


    ''' <summary>Gets the Workbook of the event.
    ''' </summary>
    Public ReadOnly Property Wb As Interop.Excel.Workbook
      Get
        Return _Wb
      End Get
    End Property


    ''' <summary>Initializes a new instance of the ActiveWorkbookEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook to be stored as event argument.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook)
      _Wb = wb
    End Sub
  End Class


  ''' <summary>Contains the arguments of the WorkbookActivate events raised by Excel.
  ''' </summary>
  Public Class WorkbookActivateEventArgs
    Inherits ActiveWorkbookEventArgs


    ''' <summary>Initializes a new instance of the WorkbookActivateEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook to be stored as event argument.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook)
      MyBase.New(wb)
    End Sub
  End Class


  ''' <summary>Contains the argument of the WorkbookDeactivate events raised by Excel.
  ''' </summary>
  Public Class WorkbookDeactivateEventArgs
    Inherits ActiveWorkbookEventArgs


    ''' <summary>Initializes a new instance of the WorkbookDeactivateEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook to be stored as event argument.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook)
      MyBase.New(wb)
    End Sub
  End Class


  ''' <summary>Contains the argument of the WorkbookOpen events raised by Excel.
  ''' </summary>
  Public Class WorkbookOpenEventArgs
    Inherits ActiveWorkbookEventArgs


    ''' <summary>Initializes a new instance of the WorkbookOpenEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook to be stored as event argument.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook)
      MyBase.New(wb)
    End Sub
  End Class


  ''' <summary>Contains the argument of the WorkbookBeforeSave events raised by Excel.
  ''' </summary>
  Public Class WorkbookBeforeSaveEventArgs
    Inherits ActiveWorkbookEventArgs
    ''' <summary>
    ''' SaveAsUI is set only by the constructor. Unlike Cancel, handlers cannot change it.
    ''' </summary>
    Private _SaveAsUI As Boolean

    Private _Cancel As Boolean


    ''' <summary>Gets a value indicating whether Excel shows the Save As dialog box.
    ''' </summary>
    ''' <returns>True if Excel displays the Save As dialog; false if the event occurs for some other reason.</returns>
    Public ReadOnly Property SaveAsUI As Boolean
      Get
        Return _SaveAsUI
      End Get
    End Property


    ''' <summary>Gets or sets a value that determines whether Excel saves the book.
    ''' </summary>
    ''' <returns>Sets cancel to True to stop Excel from saving the file. The default value is false. Optional.</returns>
    Public Property Cancel As Boolean
      Get
        Return _Cancel
      End Get
      Set(ByVal value As Boolean)
        ' Cancel returns the last value assigned, so assigning False after True withdraws the
        ' request to stop the save.
        _Cancel = value
      End Set
    End Property


    ''' <summary>Initializes a new instance of the WorkbookBeforeSaveEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook to be stored as event argument.</param>
    ''' <param name="saveAsUI">True if Excel displays the Save As dialog; false if the event occurs for some other reason.</param>
    ''' <param name="cancel">Sets cancel to True to stop Excel from saving the file. The default value is false. Optional.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, _
                   ByVal saveAsUI As Boolean, _
                   ByVal cancel As Boolean)
      MyBase.New(wb)
      _SaveAsUI = saveAsUI
      ' This goes through the property setter. The setter only stores the value, so the effect
      ' equals assigning _Cancel directly.
      Me.Cancel = cancel
    End Sub
  End Class


  ''' <summary>Contains the argument of the WorkbookAfterSave events raised by Excel.
  ''' </summary>
  Public Class WorkbookAfterSaveEventArgs
    Inherits ActiveWorkbookEventArgs
    Private _Success As Boolean


    ''' <summary>Gets a value which indicates the success of the save.
    ''' </summary>
    ''' <returns>True if the save was successful; false if the save failed or was canceled.</returns>
    Public ReadOnly Property Success As Boolean
      Get
        Return _Success
      End Get
    End Property


    ''' <summary>Initializes a new instance of the WorkbookAfterSaveEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook to be stored as event argument.</param>
    ''' <param name="success">True if the save was successful; false if the save failed or was canceled.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, ByVal success As Boolean)
      MyBase.New(wb)
      _Success = success
    End Sub
  End Class


  ''' <summary>Contains the argument of the WorkbookBeforeClose events raised by Excel.
  ''' </summary>
  Public Class WorkbookBeforeCloseEventArgs
    Inherits ActiveWorkbookEventArgs
    Private _Cancel As Boolean


    ''' <summary>Gets or sets a value that determines whether Excel closes the book.
    ''' </summary>
    ''' <returns>Sets cancel to True to stop Excel from closing the file. The default value is false. Optional.</returns>
    Public Property Cancel As Boolean
      Get
        Return _Cancel
      End Get
      Set(ByVal value As Boolean)
        ' Cancel returns the last value assigned; assigning False after True withdraws the request
        ' to stop closing.
        _Cancel = value
      End Set
    End Property


    ''' <summary>Initializes a new instance of the WorkbookBeforeCloseEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook to be stored as event argument.</param>
    ''' <param name="cancel">Sets cancel to True to stop Excel from closing the file. The default value is false. Optional.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, ByVal cancel As Boolean)
      MyBase.New(wb)
      ' Goes through the setter, which only stores the value; same effect as assigning _Cancel.
      Me.Cancel = cancel
    End Sub
  End Class


  ''' <summary>Contains the argument of the WorkbookNewSheet events raised by Excel.
  ''' </summary>
  Public Class WorkbookNewSheetEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' This class inherits EventArgs directly rather than ExcelEventArgs, so code that tests for
    ''' ExcelEventArgs does not match it. Wb is held as Object even though the constructor accepts
    ''' only a Workbook.
    ''' </summary>
    Private _Wb As Object
    Private _Sh As Object


    ''' <summary>Gets the workbook or add-in in which the event occured.
    ''' </summary>
    Public ReadOnly Property Wb As Object
      Get
        Return _Wb
      End Get
    End Property


    ''' <summary>Gets the new sheet.
    ''' </summary>
    Public ReadOnly Property Sh As Object
      Get
        Return _Sh
      End Get
    End Property


    ''' <summary>Initializes a new instance of the WorkbookNewSheetEventArgs class.
    ''' </summary>
    ''' <param name="wb">Workbook Or add-in in which the event occured</param>
    ''' <param name="sh">The new sheet.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, ByVal sh As Object)
      ' The Workbook is widened to Object here, so callers reading Wb must cast it back, for
      ' example DirectCast(e.Wb, Interop.Excel.Workbook).
      _Wb = wb
      _Sh = sh
    End Sub
  End Class


  ''' <summary>Contains the arguments of the SheetPivotTableUpdate events raised by Excel.
  ''' </summary>
  Public Class SheetPivotTableUpdateEventArgs
    Inherits SheetEventArgs
    Private _Target As Interop.Excel.PivotTable


    ''' <summary>Gets the PivotTable object in which the event was called. Read-only.
    ''' </summary>
    Public ReadOnly Property Target As Interop.Excel.PivotTable
      Get
        Return _Target
      End Get
    End Property


    ''' <summary>Initializes a new instance of the SheetPivotTableUpdateEventArgs class.
    ''' </summary>
    ''' <param name="sh">The worksheet on which the update occurred.</param>
    ''' <param name="target">The PivotTable object in which the event was called (read-only).</param>
    Public Sub New(ByVal sh As Object, ByVal target As Interop.Excel.PivotTable)
      MyBase.New(sh)
      _Target = target
    End Sub
  End Class


  ''' <summary>Contains the arguments of the WorkbookPivotTableOpenConnection events raised by Excel.
  ''' </summary>
  Public Class WorkbookPivotTableOpenConnectionEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Like WorkbookNewSheetEventArgs, this class derives from EventArgs, not ExcelEventArgs, and
    ''' keeps the Workbook as Object.
    ''' </summary>
    Private _Wb As Object
    Private _Target As Interop.Excel.PivotTable


    ''' <summary>Gets the workbook or add-in in which the event occured.
    ''' </summary>
    Public ReadOnly Property Wb As Object
      Get
        Return _Wb
      End Get
    End Property


    ''' <summary>Gets the PivotTable object in which the event was called. Read-only.
    ''' </summary>
    Public ReadOnly Property Target As Interop.Excel.PivotTable
      Get
        Return _Target
      End Get
    End Property


    ''' <summary>Initializes a new instance of the WorkbookPivotTableOpenConnectionEventArgs instance
    ''' </summary>
    ''' <param name="wb">The workbook or add-in in which the event occured.</param>
    ''' <param name="target">The PivotTable object in which the event was called (read-only).</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, ByVal target As Interop.Excel.PivotTable)
      _Wb = wb
      _Target = target
    End Sub
  End Class


  ''' <summary>Contains the arguments of the WorkbookPivotTableCloseConnection events raised by Excel.
  ''' </summary>
  Public Class WorkbookPivotTableCloseConnectionEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Same layout as WorkbookPivotTableOpenConnectionEventArgs: it derives from EventArgs, and Wb
    ''' is an Object that holds a Workbook.
    ''' </summary>
    Private _Wb As Object
    Private _Target As Interop.Excel.PivotTable


    ''' <summary>Gets the workbook or add-in in which the event occured.
    ''' </summary>
    Public ReadOnly Property Wb As Object
      Get
        Return _Wb
      End Get
    End Property


    ''' <summary>Gets the PivotTable object in which the event was called. Read-only.
    ''' </summary>
    Public ReadOnly Property Target As Interop.Excel.PivotTable
      Get
        Return _Target
      End Get
    End Property


    ''' <summary>Initializes a new instance of the WorkbookPivotTableCloseConnectionEventArgs instance.
    ''' </summary>
    ''' <param name="wb">The workbook or add-in in which the event occured.</param>
    ''' <param name="target">The PivotTable object in which the event was called. Read-only.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, ByVal target As Interop.Excel.PivotTable)
      _Wb = wb
      _Target = target
    End Sub
  End Class


  ''' <summary>Contains the argument of the WorkbookNew events raised by Excel.
  ''' </summary>
  Public Class WorkbookNewEventArgs
    Inherits ActiveWorkbookEventArgs


    ''' <summary>Initializes a new instance of the WorkbookNewEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook to be stored as event argument.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook)
      MyBase.New(wb)
    End Sub
  End Class


  ''' <summary>Contains the argument of the WorkbookClose events.
  ''' </summary>
  Public Class WorkbookCloseEventArgs
    Inherits ExcelEventArgs
    ''' <summary>
    ''' Only the name is kept; this class holds no Workbook reference.
    ''' </summary>
    Private _Name As String


    ''' <summary>The name of the workbook which was closed.
    ''' </summary>
    Public ReadOnly Property Name As String
      Get
        Return _Name
      End Get
    End Property


    ''' <summary>Initializes a new instance of the WorkbookCloseEventArgs class.
    ''' </summary>
    ''' <param name="name">Name of the workbook which was closed</param>
    Public Sub New(ByVal name As String)
      _Name = name
    End Sub
  End Class


  ''' <summary>Contains the arguments of the WorkbookRename events raised by Excel.
  ''' </summary>
  Public Class WorkbookRenameEventArgs
    Inherits ActiveWorkbookEventArgs
    ''' <summary>
    ''' Only the earlier name is stored. The name at the time of reading comes from Wb.
    ''' </summary>
    Private _OldName As String


    ''' <summary>Gets the name of the workbook before renaming.
    ''' </summary>
    Public ReadOnly Property OldName As String
      Get
        Return _OldName
      End Get
    End Property


    ''' <summary>Initializes a new instance of the WorkbookRenameEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook to be stored as event argument.</param>
    ''' <param name="oldName">The name of the workbook before renaming.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, ByVal oldName As String)
      MyBase.New(wb)
      _OldName = oldName
    End Sub
  End Class


  ''' <summary>Contains the arguments of events which are related to a workbook and called by Excel
  ''' </summary>
  Public Class ExtendedWorkbookEventArgs
    Inherits ExcelEventArgs
    ''' <summary>
    ''' Exposed as Workbook, whereas the other argument classes call the same value Wb.
    ''' </summary>
    Private _Workbook As Interop.Excel.Workbook


    ''' <summary>Gets the workbook or add-in in which the event occured.
    ''' </summary>
    Public ReadOnly Property Workbook As Interop.Excel.Workbook
      Get
        Return _Workbook
      End Get
    End Property


    ''' <summary>Initializes a new instance of the ExtendedWorkbookEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook to be stored as event argument.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook)
      _Workbook = wb
    End Sub
  End Class


  ''' <summary>Contains the argument of the SheetDelete events raised by Excel.
  ''' </summary>
  Public Class SheetDeleteEventArgs
    Inherits ExtendedWorkbookEventArgs
    Private _DeletedSheetNames As String()


    ''' <summary>Gets the names of the deleted worksheets.
    ''' </summary>
    Public Function DeletedSheetNames() As String()
      ' Clone makes a shallow copy, so a caller can change the returned array without changing the
      ' stored one. The strings are immutable, so copying only the array is enough. Clone returns
      ' Object, and the narrowing to String() on return compiles only with Option Strict Off. If
      ' the constructor received Nothing, this call throws NullReferenceException.
      Return _DeletedSheetNames.Clone()
    End Function


    ''' <summary>Initializes a new instance of the SheetDeleteEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook to be stored as event argument.</param>
    ''' <param name="deletedSheetNames">The names of the deleted worksheets.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, ByVal deletedSheetNames As String())
      MyBase.New(wb)
      ' The array is stored as passed, not copied. Later changes the creator makes to that same
      ' array show up in later calls of DeletedSheetNames.
      _DeletedSheetNames = deletedSheetNames
    End Sub
  End Class


  ''' <summary>Contains the arguments of the SheetRename events raised by Excel.
  ''' </summary>
  Public Class SheetRenameEventArgs
    Inherits ExtendedWorkbookEventArgs
    ''' <summary>
    ''' Holds the name before the rename; NewSheetName holds the name after it.
    ''' </summary>
    Private _SourceSheetName As String

    Private _NewSheetName As String


    ''' <summary>Gets the name of the worksheets, where called from.
    ''' </summary>
    Public ReadOnly Property SourceSheetName As String
      Get
        Return _SourceSheetName
      End Get
    End Property


    ''' <summary>Gets the name of the worksheets, where renamed to.
    ''' </summary>
    Public ReadOnly Property NewSheetName As String
      Get
        Return _NewSheetName
      End Get
    End Property


    ''' <summary>Initializes a new instance of the SheetRenameEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook to be used as event argument.</param>
    ''' <param name="sourceSheetName">The name of the worksheet, where called from.</param>
    ''' <param name="newSheetName">The name of the worksheet, where renamed to.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, ByVal sourceSheetName As String, ByVal newSheetName As String)
      MyBase.New(wb)
      _SourceSheetName = sourceSheetName
      _NewSheetName = newSheetName
    End Sub
  End Class


  ''' <summary>Contains the arguments of the SheetCopy events raised by Excel.
  ''' </summary>
  Public Class SheetCopyEventArgs
    Inherits ExtendedWorkbookEventArgs
    ''' <summary>
    ''' Stored as passed, not copied. NewSheetNames hands out a shallow copy, and it throws
    ''' NullReferenceException if Nothing was passed in.
    ''' </summary>
    Private _NewSheetNames As String()


    ''' <summary>Gets the name of the new created worksheet.
    ''' </summary>
    Public Function NewSheetNames() As String()
      ' Returns a copy, so changes to the result do not reach the stored array; see
      ' DeletedSheetNames for the same rule.
      Return _NewSheetNames.Clone()
    End Function


    ''' <summary>Initializes a new instance of the SheetCopyEventArgs class.
    ''' </summary>
    ''' <param name="wb">The workbook to be used as event argument.</param>
    ''' <param name="newSheetNames">The name of the new created worksheet.</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, ByVal newSheetNames As String())
      MyBase.New(wb)
      _NewSheetNames = newSheetNames
    End Sub
  End Class


  ''' <summary>Contains the arguments of the SheetCrossCopy events raised by Excel.
  ''' </summary>
  Public Class SheetCrossCopyEventArgs
    Inherits ExtendedWorkbookEventArgs
    ''' <summary>
    ''' This class keeps the source Workbook object; SheetCrossMoveEventArgs keeps only the source
    ''' workbook's name.
    ''' </summary>
    Private _SourceWorkbook As Interop.Excel.Workbook
    Private _NewSheetNames As String()


    ''' <summary>Gets the source Workbook of the SheetCrossCopy event</summary>
    ''' <returns>The source Workbook of the SheetCrossCopy event</returns>
    Public ReadOnly Property SourceWorkbook As Interop.Excel.Workbook
      Get
        Return _SourceWorkbook
      End Get
    End Property

    ''' <summary>Gets the names of the new copied sheets.
    ''' </summary>
    ''' <returns>The new copied sheets</returns>
    Public Function NewSheetNames() As String()
      ' Returns a shallow copy. It throws NullReferenceException if the constructor received
      ' Nothing.
      Return _NewSheetNames.Clone()
    End Function


    ''' <summary>Initializes a new instance of the SheetCrossCopyEventArgs class.
    ''' </summary>
    ''' <param name="wb">The target workbook</param>
    ''' <param name="sourceWorkbook">The source workbook</param>
    ''' <param name="newSheetNames">The newly created worksheets</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, _
                   ByVal sourceWorkbook As Interop.Excel.Workbook, _
                   ByVal newSheetNames As String())
      MyBase.New(wb)
      _SourceWorkbook = sourceWorkbook
      _NewSheetNames = newSheetNames
    End Sub
  End Class


  ''' <summary>Contains the arguments of the SheetCrossMove events raised by Excel.
  ''' </summary>
  Public Class SheetCrossMoveEventArgs
    Inherits ExtendedWorkbookEventArgs
    ''' <summary>
    ''' Only the name of the source workbook is kept, not a Workbook reference.
    ''' </summary>
    Private _SourceWorkbookName As String

    Private _SourceSheetNames As String()
    Private _NewSheetNames As String()


    ''' <summary>Gets the name of the source Workbook.
    ''' </summary>
    Public ReadOnly Property SourceWorkbookName As String
      Get
        Return _SourceWorkbookName
      End Get
    End Property


    ''' <summary>Gets the name of the source worksheets.
    ''' </summary>
    Public Function SourceSheetNames() As String()
      ' Returns a shallow copy, independent of the one returned by NewSheetNames.
      Return _SourceSheetNames.Clone()
    End Function


    ''' <summary>Gets the name of the target worksheets.
    ''' </summary>
    Public Function NewSheetNames() As String()
      ' Returns a shallow copy. It throws NullReferenceException if the constructor received
      ' Nothing.
      Return _NewSheetNames.Clone()
    End Function


    ''' <summary>Initializes a new instance of the SheetCrossMoveEventArgs class.
    ''' </summary>
    ''' <param name="wb">Workbook on which this event was called</param>
    ''' <param name="sourceWorkbookName">Name of the source Workbook</param>
    ''' <param name="sourceSheetNames">Name of the source worksheets</param>
    ''' <param name="newSheetNames">Name of the target worksheets</param>
    Public Sub New(ByVal wb As Interop.Excel.Workbook, _
                   ByVal sourceWorkbookName As String, _
                   ByVal sourceSheetNames As String(), _
                   ByVal newSheetNames As String())
      MyBase.New(wb)
      _SourceWorkbookName = sourceWorkbookName
      _SourceSheetNames = sourceSheetNames
      ' Both arrays are stored as passed; later changes by the creator show up in later copies.
      _NewSheetNames = newSheetNames
    End Sub
  End Class


  ''' <summary>Contains the argument of hook events.
  ''' </summary>
  Friend Class ExcelHookEventArgs
    Inherits EventArgs
  End Class


  ''' <summary>Contains the argument of the window resize events raised by a hook.
  ''' </summary>
  Friend Class ExcelHookWindowResizeEventArgs
    Inherits ExcelEventArgs
    ''' <summary>
    ''' A plain window handle rather than an Excel object; IntPtr.Zero is accepted and returned
    ''' unchanged.
    ''' </summary>
    Private _WindowHandle As IntPtr


    ''' <summary>Gets the handle of the window on which this event occured.
    ''' </summary>
    Friend ReadOnly Property WindowHandle As IntPtr
      Get
        Return _WindowHandle
      End Get
    End Property


    ''' <summary>Initializes a new instance of the ExcelHookWindowResizeEventArgs class.
    ''' </summary>
    ''' <param name="windowHandle">The handle of the window, where this event occured</param>
    Public Sub New(ByVal windowHandle As IntPtr)
      _WindowHandle = windowHandle
    End Sub
  End Class
End Namespace
