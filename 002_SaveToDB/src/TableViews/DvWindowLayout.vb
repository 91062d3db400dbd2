' Holds a list of saved window snapshots and an IsLoaded flag; callers fill and read the list.
Option Strict On

Namespace TableViews
Friend Class DvWindowLayout
    Friend IsLoaded As Boolean
    Private _Windows As New List(Of DvWindowInfo)

    Friend ReadOnly Property Windows() As IList(Of DvWindowInfo)
        Get
            Return _Windows
        End Get
    End Property
End Class
End Namespace
