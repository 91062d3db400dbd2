Imports Microsoft.Office.Core

Namespace SaveToDB
''' <summary>
''' Saved state of one task part: the table and part it belongs to, and its pane's place and size.
''' </summary>
Friend Class TaskPartInfo
    Friend Property ListObjectName As String
    Friend Property Name As String
    ''' <summary>Keys the part among a workbook's parts, as DataGridViewColumnInfo.ID does.</summary>
    Friend ReadOnly Property ID As String
        Get
            Return ListObjectName & ChrW(0) & Name
        End Get
    End Property
    Friend Property Caption As String
    Friend Property Closed As Boolean
    Friend Property Order As Integer
    Friend Property DockPosition As MsoCTPDockPosition = MsoCTPDockPosition.msoCTPDockPositionRight
    Friend Property Left As Integer
    Friend Property Top As Integer
    Friend Property Width As Integer
    Friend Property Height As Integer
    Friend Property ControlWidth As Integer
    Friend Property ControlHeight As Integer
    Friend Property Loaded As Boolean
    Friend Property HasChanges As Boolean
    Friend Property Resized As Boolean
    Friend ReadOnly Property Columns As IList(Of DataGridViewColumnInfo) = New List(Of DataGridViewColumnInfo)

    Private _DockedWidth As Integer
    Private _DockedHeight As Integer

    ''' <summary>A negative size is refused with ArgumentException.</summary>
    Friend Property DockedWidth As Integer
        Get
            Return _DockedWidth
        End Get
        Set(value As Integer)
            If value < 0 Then Throw New ArgumentException("The docked width cannot be negative.", NameOf(value))
            _DockedWidth = value
        End Set
    End Property

    ''' <summary>A negative size is refused with ArgumentException.</summary>
    Friend Property DockedHeight As Integer
        Get
            Return _DockedHeight
        End Get
        Set(value As Integer)
            If value < 0 Then Throw New ArgumentException("The docked height cannot be negative.", NameOf(value))
            _DockedHeight = value
        End Set
    End Property
End Class
End Namespace
