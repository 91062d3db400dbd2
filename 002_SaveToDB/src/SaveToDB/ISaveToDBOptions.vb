Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

Namespace SaveToDB
    ''' <summary>
    ''' Opciones de Configuración del addIn
    ''' </summary>
    <ComVisible(True)> <Guid("CF0170F1-310E-421F-87DF-C177753EEDD9")> _
    Public Interface ISaveToDBOptions

        ' Configuración General
        Property DisplayLanguage() As String

        ' Lenguaje por defecto
        Property DefaultDataLanguage() As String

        ' Límite de registros a memorizar en historial de los parámetros
        Property ParameterHistoryLimit() As Integer
        ' Timeout de conexión (en segundos)
        Property ConnectionTimeout() As Integer
        ' Timeout de comando (en segundos)
        Property CommandTimeout() As Integer

        ' Modo en que se genera el SQL
        Property GenerateSingleLineSQL() As Boolean

        ' Cifrar Passwords por defecto
        Property EncryptPasswordsByDefault() As Boolean
        ' Cifrado de contraseñas del libro
        Property EncryptWorkbookPasswords(Optional ByVal Workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing) As Nullable(Of Boolean)

        ' Ruta de plantillas SQL
        Property TemplatePath() As String

        ' Mostrar/ocultar los elementos del menú avanzados
        Property HideAdvancedMenuItems() As Boolean

        ' Mostrar Grupo en la pestaña de Datos  
        Property ShowGroupAtDataTab() As Boolean
        ' Mostrar Grupo en la pestaña de Vista
        Property ShowGroupAtViewTab() As Boolean
        ' Mostrar Grupo en la pestaña de Diseño  
        Property ShowGroupAtDesignTab() As Boolean

        ' Mostrar menú contextual
        Property ShowContextMenu() As Boolean
        ' Mostrar menú de url
        Property ShowUrlMenu() As Boolean
        ' Mostrar calendario con doble click
        Property ShowDoubleClickCalendar() As Boolean
        ''' <summary>
        ''' As with the other interfaces here, the fixed Guid makes member order part of the
        ''' contract, so new options go at the end and not between existing ones.
        ''' </summary>
        Property ShowDoubleClickPivot() As Boolean
        ' Mostrar el editor de celdas al editar una celda
        Property ShowCellEditor() As Boolean
        ' Mostrar automáticamente el editor de listas en columnas con catálogos
        Property ShowListEditor() As Boolean

        ' Aplicar autofiltro automáticamente al crear una planilla nueva
        Property AutoFilterRow() As Boolean
        ' Abrir de forma automática el libro usado anterior, al iniciarse el addIn
        Property AutoOpenLastFile() As Boolean
        ' Activar automáticamente los libros de pares
        Property AutoActivateTableRelatedWindows() As Boolean
        ' Reubicar de forma automática las ventanas de un libro
        Property AutoArrangeWindows() As Boolean
        ' Ocultar automáticamente de la barra de tareas las ventanas MDI
        Property AutoHideTaskbarMdiWindows() As Boolean

        ' Posición del panel de tareas
        Property TaskPaneDockPosition() As Integer

        ' Datos de los constrols asociados al editor de celdas
        Property CellEditorTop() As Integer
        ''' <summary>
        ''' The contract sets no unit or range for Top, Left, Height and Width; they are plain
        ''' Integers, so the type itself does not exclude negative values.
        ''' </summary>
        Property CellEditorLeft() As Integer
        Property CellEditorHeight() As Integer
        Property CellEditorWidth() As Integer
        ''' <summary>
        ''' Single allows fractional font sizes such as 9.5, unlike the Integer geometry around it.
        ''' </summary>
        Property CellEditorFontSize() As Single
        Property CellEditorFontName() As String

        ' Datos de los constrols asociados al editor de listas
        Property ListEditorTop() As Integer
        ''' <summary>
        ''' This group mirrors the cell editor group member for member, with the same types.
        ''' </summary>
        Property ListEditorLeft() As Integer
        Property ListEditorHeight() As Integer
        Property ListEditorWidth() As Integer
        Property ListEditorFontSize() As Single
        Property ListEditorFontName() As String

    End Interface

End Namespace
