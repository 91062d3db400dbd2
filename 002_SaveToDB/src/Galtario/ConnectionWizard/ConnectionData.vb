Imports System.ComponentModel
Imports System.Globalization
Imports Galtario.Data
Imports SaveToDB

Namespace Galtario.ConnectionWizard
''' <summary>
''' What the connection wizard starts from and what it chose: the connection, the object, and the
''' lists of the publish, merge and configuration steps.
''' </summary>
Friend Class ConnectionData

#Region " Set by the caller "

    Friend Property Factory As DbObjectFactory
    Friend Property Helper As IConnectionWizardHelper
    Friend Property DataCultureInfo As CultureInfo
    Friend Property EnableAddIn As Boolean
    ''' <summary>
    ''' The workbook folder, against which relative file names resolve. Set it before the first
    ''' read of Connection.
    ''' </summary>
    Friend Property InitialDirectory As String
    Friend Property GenerateSingleLineSQL As Boolean
    Friend Property Url As String

#End Region

#Region " Chosen in the wizard "

    Private _Connection As DbObjectConnection
    Friend ReadOnly Property Connection As DbObjectConnection
        Get
            If _Connection Is Nothing Then _Connection = New DbObjectConnection(InitialDirectory)
            Return _Connection
        End Get
    End Property

    Friend ReadOnly Property ObjectInfo As New DbObjectInfo
    Friend Property QueryList As String
    Friend Property QueryLocked As Boolean

    ''' <summary>
    ''' The objects of the database (or of its query list) loaded by the object step.
    ''' </summary>
    Friend ReadOnly Property ObjectInfoList As New BindingList(Of IDbObjectInfo)

    ''' <summary>
    ''' The columns of the table to publish, filled by PublishTable.Load.
    ''' </summary>
    Friend ReadOnly Property ColumnInfoList As New BindingList(Of DbPublishColumnInfo)

    ''' <summary>
    ''' The configuration sheets chosen for a configuration workbook.
    ''' </summary>
    Friend ReadOnly Property SheetObjectInfoList As IList(Of DbSheetConfig) = New List(Of DbSheetConfig)

    ''' <summary>
    ''' The fields of the merge target that the Excel table fills.
    ''' </summary>
    Friend ReadOnly Property Fields As IList(Of DbFieldInfo) = New List(Of DbFieldInfo)

#End Region

#Region " Data of the Excel table "

    Private _PublishData(,) As Object
    ''' <summary>
    ''' The values of the table to publish or merge, 1-based as Excel returns them.
    ''' </summary>
    Friend ReadOnly Property PublishData As Object(,)
        Get
            Return _PublishData
        End Get
    End Property

    Friend Sub SetPublishData(ByVal data(,) As Object)
        _PublishData = data
    End Sub

    Private _FieldColumns As IDictionary(Of String, Integer)
    ''' <summary>
    ''' Column numbers of the Excel table by header and header translation.
    ''' </summary>
    Friend ReadOnly Property FieldColumns As IDictionary(Of String, Integer)
        Get
            Return _FieldColumns
        End Get
    End Property

    Friend Sub SetFieldColumns(ByVal fieldColumns As IDictionary(Of String, Integer))
        _FieldColumns = fieldColumns
    End Sub

#End Region

End Class
End Namespace
