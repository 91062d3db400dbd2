Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SaveToDB
    ''' <summary>
    ''' Utilidades del AddIn
    ''' </summary>
    <ComVisible(True)> <Guid("CF0170F1-310E-421F-87DF-C177753EEDD5")> _
    Public Interface IAddInUtilities
        ''' <summary>
        ''' The interface Guid is fixed, so early-bound COM clients depend on the order of the
        ''' members below for their vtable slots. Add new members only at the end, and never
        ''' reorder, rename or retype existing ones under this Guid.
        ''' </summary>
        ReadOnly Property LastResultMessage() As String
        ''' <summary>
        ''' This is read-only, so clients cannot replace the options object. Every ISaveToDBOptions
        ''' property is read-write, so settings are changed through the returned object.
        ''' </summary>
        ReadOnly Property Options() As ISaveToDBOptions

        ''' <summary>
        ''' Inserta una tabla conectada, copiando el formato necesario e instalando los controles asociados al tipo de objeto fuente indicado
        ''' </summary>
        ''' <param name="TargetRange">Rango destino</param>
        ''' <param name="ConnectionString">Cadena de conexión</param>
        ''' <param name="QueryObject">Texto del comando</param>
        ''' <param name="ObjectType">Tipo del origen a utilizar: Table|View|Query|Procedure</param>
        Function InsertConnectedListObject(ByVal TargetRange As Excel.Range, ByVal ConnectionString As String, _
                                           ByVal QueryObject As String, ByVal ObjectType As String) As Boolean

        ''' <summary>
        ''' Actualiza los datos en base a los cambios producidos en la planilla
        ''' </summary>
        ''' <param name="ListObject">Planilla</param>
        Function [Save](Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean
        ''' <summary>
        ''' Graba los datos de la tabla dinámica
        ''' </summary>
        Function SavePivotTable(ByVal PivotTable As Excel.PivotTable) As Boolean
        ''' <summary>
        ''' Actualiza los datos en base a los cambios producidos en la planilla, pero generando las sentencias insert/update/delete en base a los cambios producidos en la planilla
        ''' mediante cursores temporales
        ''' </summary>
        ''' <param name="ListObject">Tabla</param>
        Function SaveByMerge(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean
        ''' <summary>
        ''' Devuelve el lote de sentencias que producen la actualización de datos en base a los cambios producidos en la planilla
        ''' </summary>
        ''' <param name="ListObject">Planilla</param>
        Function GetSaveSQL(Optional ByVal ListObject As Excel.ListObject = Nothing) As String
        ''' <summary>
        ''' Devuelve el lote de sentencias que producen la actualización de datos en base a los cambios producidos en la planilla, pero generando las sentencias
        ''' insert/update/delete en base a los cambios producidos en la planilla mediante cursores temporales
        ''' </summary>
        ''' <param name="ListObject">Planilla</param>
        Function GetSaveByMergeSQL(Optional ByVal ListObject As Excel.ListObject = Nothing) As String
        ''' <summary>
        ''' Actualiza los datos en base a los cambios producidos en la planilla, pero generando las sentencias
        ''' insert/update/delete en base a los cambios producidos en la planilla mediante cursores temporales, sin utilizar los datos de la tabla.
        ''' </summary>
        ''' <param name="ListObject">Planilla</param>
        ''' <param name="ConnectionString">Cadena de conexión</param>
        ''' <param name="QueryObject">Definición del Objeto</param>
        ''' <param name="ObjectType">Tipo del Objeto</param>
        Function SaveByMergeDirect(ByVal ListObject As Excel.ListObject, ByVal ConnectionString As String, _
                                   ByVal QueryObject As String, ByVal ObjectType As String) As Boolean

        ''' <summary>
        ''' Devuelve el constructor de sentencias que actualizan los datos en base a los cambios producidos en la planilla, pero generando las sentencias
        ''' insert/update/delete en base a los cambios producidos en la planilla mediante cursores temporales, sin utilizar los datos de la tabla.
        ''' </summary>
        ''' <param name="ListObject">Planilla</param>
        ''' <param name="ConnectionString">Cadena de conexión</param>
        ''' <param name="QueryObject">Definición del Objeto</param>
        ''' <param name="ObjectType">Tipo del Objeto</param>
        Function GetSaveByMergeDirectSQL(ByVal ListObject As Excel.ListObject, ByVal ConnectionString As String, _
                                         ByVal QueryObject As String, ByVal ObjectType As String) As String
        ''' <summary>
        ''' Actualiza los datos de todas las planillas con conexión que tiene una hoja
        ''' </summary>
        ''' <param name="Worksheet">Hoja</param>
        Function SaveAllSheetTables(Optional ByVal Worksheet As Excel.Worksheet = Nothing) As Boolean
        ''' <summary>
        ''' Actualiza los datos de todas las planillas con conexión que tiene un libro
        ''' </summary>
        ''' <param name="Workbook">Libro</param>
        ''' <param name="UseWizard">Indica si debe utilizarse el asistente para resolver conflictos</param>
        Function SaveAllWorkbookTables(Optional ByVal Workbook As Excel.Workbook = Nothing, Optional ByVal UseWizard As Boolean = True) As Boolean

        ''' <summary>
        ''' Carga los datos en la tabla
        ''' </summary>
        ''' <param name="ReloadMetadata">Indica si se deben recargar también los metadatos de consultas seleccionables y parámetros</param>
        ''' <param name="IgnoreChanges">Indica si debe ignorar los cambios no grabados y mantener o no la ordenación</param>
        Function Load(Optional ByVal ListObject As Excel.ListObject = Nothing, Optional ByVal ReloadMetadata As Boolean = False, Optional ByVal IgnoreChanges As Boolean = False) As Boolean
        ''' <summary>
        ''' Carga los datos en la tabla dinámica
        ''' </summary>
        ''' <param name="ReloadMetadata">Indica si se deben recargar también los metadatos de consultas seleccionables y parámetros</param>
        ''' <param name="IgnoreChanges">Indica si debe ignorar los cambios no grabados y mantener o no la ordenación</param>
        Function LoadPivotTable(ByVal PivotTable As Excel.PivotTable, Optional ByVal ReloadMetadata As Boolean = False, Optional ByVal IgnoreChanges As Boolean = False) As Boolean

        ''' <summary>
        ''' Recarga todas las planillas con conexión de una hoja
        ''' </summary>
        ''' <param name="Worksheet">Hoja</param>
        ''' <param name="ReloadMetadata">Indica si se deben recargar también los metadatos de consultas seleccionables y parámetros</param>
        ''' <param name="IgnoreChanges">Indica si debe ignorar los cambios no grabados y mantener o no la ordenación</param>
        Function LoadAllSheetTables(Optional ByVal Worksheet As Excel.Worksheet = Nothing, Optional ByVal ReloadMetadata As Boolean = False _
                                    , Optional ByVal IgnoreChanges As Boolean = False) As Boolean

        ''' <summary>
        ''' Recarga todas las planillas con conexión de un libro
        ''' </summary>
        ''' <param name="Workbook">Libro</param>
        ''' <param name="ReloadMetadata">Indica si se deben recargar también los metadatos de consultas seleccionables y parámetros</param>
        ''' <param name="IgnoreChanges">Indica si debe ignorar los cambios no grabados y mantener o no la ordenación</param>
        ''' <param name="UseWizard">Indica si debe usar el asistente para resolver conflictos</param>
        Function LoadAllWorkbookTables(Optional ByVal Workbook As Excel.Workbook = Nothing, Optional ByVal ReloadMetadata As Boolean = False _
                                       , Optional ByVal IgnoreChanges As Boolean = False, Optional ByVal UseWizard As Boolean = True) As Boolean

        ''' <summary>
        ''' Regenera las sentencias SQL de las celdas nombradas
        ''' </summary>
        ''' <param name="Worksheet">Hoja</param>
        Function RebuildCommandTextFromNamedCells(Optional ByVal Worksheet As Excel.Worksheet = Nothing) As Boolean
        ''' <summary>
        ''' Vuelve a leer de la base la lista de consultas para el conjunto de parámetros actual
        ''' </summary>
        ''' <param name="ListObject">Planilla</param>
        Function ReloadQueryList(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean

        ' ************************************************
        ' Propiedades Del Sistema
        Property ProviderName(ByVal ListObject As Excel.ListObject) As String
        ''' <summary>
        ''' Like ProviderName, these properties take the table as an index argument: in VBA they are
        ''' read as ConnectionString(lo) and assigned as ConnectionString(lo) = value. Unlike most
        ''' methods here, the ListObject argument is required, not optional.
        ''' </summary>
        Property ConnectionString(ByVal ListObject As Excel.ListObject) As String
        Property CommandText(ByVal ListObject As Excel.ListObject) As String
        Property QueryObject(ByVal ListObject As Excel.ListObject) As String
        Property QueryList(ByVal ListObject As Excel.ListObject) As String
        Property QueryLocked(ByVal ListObject As Excel.ListObject) As Boolean
        ''' <summary>
        ''' This returns an untyped Array, not a typed one, so callers should read its bounds from
        ''' the array itself rather than assume them.
        ''' </summary>
        Function GetQueryListItems(ByVal ListObject As Excel.ListObject) As <MarshalAs(UnmanagedType.BStr)> Array

        ' ************************************************
        ' Campos de la lista
        Function GetFields(ByVal ListObject As Excel.ListObject) As <MarshalAs(UnmanagedType.BStr)> Array
        ''' <summary>
        ''' It has the same Array return form as GetFields, and the same advice on bounds applies.
        ''' </summary>
        Function GetParameters(ByVal ListObject As Excel.ListObject) As <MarshalAs(UnmanagedType.BStr)> Array
        ''' <summary>
        ''' It is indexed by both table and field name, so both arguments are needed for reading and
        ''' for assigning.
        ''' </summary>
        Property IsRibbonField(ByVal ListObject As Excel.ListObject, ByVal FieldName As String) As Boolean

        ' ************************************************
        ' Parámetros del comando
        Function HasParameter(ByVal ListObject As Excel.ListObject, ByVal ParameterName As String) As Boolean
        ''' <summary>
        ''' It is typed Object, so the value travels as a Variant: a number, date, text or empty
        ''' value can be passed as it is.
        ''' </summary>
        Property ParameterValue(ByVal ListObject As Excel.ListObject, ByVal ParameterName As String) As Object
        ''' <summary>
        ''' Unlike ParameterValue, this property is String-typed, so any value assigned through it
        ''' arrives as text.
        ''' </summary>
        Property ParameterRibbonValue(ByVal ListObject As Excel.ListObject, ByVal ParameterName As String) As String

        ''' <summary>
        ''' The cursor methods below all default ListObject to Nothing, so VBA callers may call them
        ''' with no arguments.
        ''' </summary>
        Function AddTableCursor(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean
        Function RemoveTableCursor(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean
        Function MoveNext(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean
        Function MovePrevious(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean
        Function MoveFirst(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean
        Function MoveLast(Optional ByVal ListObject As Excel.ListObject = Nothing) As Boolean

        ' ************************************************
        ' Manejo de referencias internas de excel
        Function InsertAddInSheets(Optional ByVal Workbook As Excel.Workbook = Nothing) As Boolean
        ''' <summary>
        ''' Workbook defaults to Nothing in each of these sheet methods, so they can also be called
        ''' without arguments.
        ''' </summary>
        Function RemoveAddInSheets(Optional ByVal Workbook As Excel.Workbook = Nothing) As Boolean
        Function ShowAddInSheets(Optional ByVal Workbook As Excel.Workbook = Nothing) As Boolean
        Function HideAddInSheets(Optional ByVal Workbook As Excel.Workbook = Nothing) As Boolean
        Function CleanAddInSheets(Optional ByVal Workbook As Excel.Workbook = Nothing) As Boolean
        ''' <summary>
        ''' Command is free text; the contract gives no list of accepted values, and the result is
        ''' only a Boolean.
        ''' </summary>
        Function RunCmd(ByVal Command As String) As Boolean

        ' ************************************************
        ' Menú contextual
        Function CopyAndInsertRows(Optional ByVal Range As Excel.Range = Nothing) As Boolean
        ' Activar pestaña de herramientas
        Function ActivateTab() As Boolean
    End Interface
End Namespace
