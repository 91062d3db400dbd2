' Wraps one DbListObject for display in a list of tables, reading sheet, table name, connection
' details and a localized name live from the wrapped object. The constructor remembers the table's
' top-left cell and worksheet so that UpdateListObject can later re-resolve the wrapper from
' whatever list object now covers that cell. Toggling Apply keeps the shared AppliedCount in step
' across all instances.
Imports Excel = Microsoft.Office.Interop.Excel
Imports Galtario.Core
Imports Galtario.Data

Namespace SaveToDB
Friend Class DbListObjectInfo
    Friend Property DbListObject As DbListObject
    Private Worksheet As Excel.Worksheet
    Private TopLeftCell As Excel.Range

    Friend Sub UpdateListObject()
        ' If no list object covers the remembered cell now, the old DbListObject is kept rather
        ' than cleared.
        Dim lo = TopLeftCell.ListObject
        If Not lo Is Nothing Then Me.DbListObject = DbListObjects.GetDbListObject(lo)
    End Sub

    Public ReadOnly Property Sheet() As String
        Get
            Return Worksheet.Name
        End Get
    End Property
    Public ReadOnly Property TableName() As String
        Get
            Return Me.DbListObject.Name
        End Get
    End Property
    Public ReadOnly Property Database() As String
        Get
            Return Me.DbListObject.Connection.DatabaseOrFileName
        End Get
    End Property
    Public ReadOnly Property Server() As String
        Get
            Return Me.DbListObject.Connection.ServerDisplayName
        End Get
    End Property
    Public ReadOnly Property UserName() As String
        Get
            Return Me.DbListObject.Connection.UserName
        End Get
    End Property

    Public ReadOnly Property TranslatedName() As String
        Get
            ' Complex selects get a fixed localized label instead of the object's own translated
            ' name.
            If Me.DbListObject.ObjectType.IsDbComplexSelect Then
                Return LocalizationManager.GetString("Complex Select")
            Else
                Return Me.DbListObject.TranslatedName
            End If
        End Get
    End Property
    Friend Property SaveBeforeReload As Boolean
    Public Property Status As String
    ''' <summary>
    ''' Shared across all instances, so it counts checked items over every DbListObjectInfo ever
    ''' created; nothing in this class resets it.
    ''' </summary>
    Friend Shared Property AppliedCount As Integer

    Public Property Apply() As Boolean
        Get
            Return _Apply
        End Get
        Set(ByVal value As Boolean)
            ' Only real changes move the counter: False to True gives +1, True to False gives -1,
            ' and True to True gives 0.
            If _Apply <> value Then
                _Apply = value
                AppliedCount += If(value, 1, -1)
            End If
        End Set
    End Property
    Private _Apply As Boolean

    Public Sub New(ByVal sd As DbListObject)
        DbListObject = sd
        ' Cells(1, 1) of the table range is its top-left cell, captured once here for
        ' UpdateListObject.
        TopLeftCell = sd.Range.Cells(1, 1)
        Worksheet = sd.Worksheet
    End Sub

End Class
End Namespace
