' Tracks Excel's undo history by reading entry names from an Office command bar control and
' mirroring them in a shared list that flags whether each entry came from the add-in.
' UpdateLastUndoList appends newly appeared names with a flag and trims the mirror to the
' control's length. IsUndoChange compares a fresh read against the mirror to see whether entries
' only disappeared. UndoAddInCommands executes the control repeatedly to step back over
' consecutive flagged entries. All state is shared, so Application must be set before any member
' reads the control.
Imports Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Namespace Galtario.ExcelCore
Friend NotInheritable Class UndoStack

    Shared _Application As Excel.Application

    Private Sub New()
    End Sub

    Friend Shared Property Application() As Excel.Application
        Get
            Return _Application
        End Get
        Set(value As Excel.Application)
            _Application = value
        End Set
    End Property


    Friend Shared ReadOnly Property UndoControl As CommandBarControl
        Get
            ' Looks the control up by ID on every access, so it reflects the current command bars
            ' and may be Nothing.
            Return CType(_Application.CommandBars, Microsoft.Office.Core._CommandBars).FindControl(, &H80)
        End Get
    End Property

    ''' <summary>
    ''' Mirror of the undo names, each tagged with the flag passed when it first appeared.
    ''' </summary>
    Shared _LastUndoList As New List(Of UndoCommand)

    Public Shared ReadOnly Property LastUndoList() As List(Of UndoCommand)
        Get
            Return _LastUndoList
        End Get
    End Property

    Shared _CurrentUndoList As New List(Of String)
    Public Shared ReadOnly Property CurrentUndoList() As List(Of String)
        Get
            Return _CurrentUndoList
        End Get
    End Property

    Friend Shared Sub ReloadCurrentUndoList()
        LoadUndoList(_CurrentUndoList)
    End Sub

    '現在のUndoListを保存
    Friend Shared Sub UpdateLastUndoList(ByVal isMy As Boolean)
        ' Entries at or beyond the old mirror length are new and get this call's flag; e.g. mirror
        ' 3 and control 5 adds indexes 3 and 4, while mirror 5 and control 3 removes indexes 4 and
        ' 3.
        LoadUndoList(_CurrentUndoList)
        Dim sIdx = _LastUndoList.Count
        For i = sIdx To _CurrentUndoList.Count - 1
            _LastUndoList.Add(New UndoCommand With {.Name = _CurrentUndoList(i), .IsMy = isMy})
        Next
        For i = _LastUndoList.Count - 1 To _CurrentUndoList.Count Step -1
            _LastUndoList.RemoveAt(i)
        Next
    End Sub

    ''' <summary>
    ''' Always clears the list first, so a missing or disabled control yields an empty list.
    ''' </summary>
    Private Shared Sub LoadUndoList(ByVal list As List(Of String))
        Dim cbc = UndoControl
        list.Clear()
        If cbc IsNot Nothing AndAlso cbc.Enabled Then
            Try
                ' Reads positions from ListCount down to 1, so list index 0 holds the control's
                ' last position; a COMException keeps whatever was read so far.
                For i = CInt(CallByName(cbc, "ListCount", CallType.Get)) To 1 Step -1
                    list.Add(CStr(CallByName(cbc, "List", CallType.Get, i)))
                Next i
            Catch ex As COMException
                '存在しない場合
            End Try
        End If
    End Sub

    Friend Shared Function GetUndoList() As List(Of String)
        Dim ret As New List(Of String)
        LoadUndoList(ret)
        Return ret
    End Function

    Friend Shared Function IsUndoChange() As Boolean
        ' True when the fresh list is no longer than the mirror and matches it at index 0 and at
        ' its own last index; middle entries are not compared.
        If _CurrentUndoList.Count > _LastUndoList.Count Then
            Return False
        ElseIf _CurrentUndoList.Count = 0 Then
            Return True
        ElseIf _CurrentUndoList(0) <> _LastUndoList(0).Name Then
            Return False
        ElseIf _CurrentUndoList(_CurrentUndoList.Count - 1) <> _LastUndoList(_CurrentUndoList.Count - 1).Name Then
            Return False
        Else
            Return True
        End If
    End Function

    Friend Shared Function UndoAddInCommands() As Boolean
        '後ろから遡って最後の非自分コマンドを探す
        Dim ret As Boolean = False
        ' Counting down, the final assignment is the flag of index CurrentUndoList.Count, the
        ' oldest entry just dropped; if nothing is dropped, ret stays False.
        For i = _LastUndoList.Count - 1 To _CurrentUndoList.Count Step -1
            ret = _LastUndoList(i).IsMy
            _LastUndoList.RemoveAt(i)
        Next
        If Not ret Then Return False
        '自分自身のコマンドだったら、自分自身が見つかるまで全てのコマンドを実行
        Dim cbc = UndoControl
        With Application
            Dim eeOrg = .EnableEvents
            Dim beChanged As Boolean = False
            Try
                ' Executes the control once per trailing flagged entry and stops at the first
                ' unflagged one.
                For i = _LastUndoList.Count - 1 To 0 Step -1
                    If _LastUndoList(i).IsMy Then
                        ' Events are switched off once, only if they were on, and restored in
                        ' Finally.
                        If eeOrg AndAlso Not beChanged Then
                            beChanged = True
                            .EnableEvents = False
                        End If
                        cbc.Execute()
                        _LastUndoList.RemoveAt(i)
                    Else
                        Exit For
                    End If
                Next i
            Finally
                If eeOrg Then
                    If beChanged Then Application.EnableEvents = eeOrg
                End If
            End Try
        End With
        'Undoで戻れるコマンドがなくなってしまった場合
        If _LastUndoList.Count = 0 Then
            Return True
        End If
        ' Runs the control one more time without removing that entry from the mirror.
        cbc.Execute()
        Return True
    End Function

End Class
End Namespace
