' Stand-in for Excel's primary interop assembly (Microsoft.Office.Interop.Excel): the Window object, with the members the add-in calls.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A workbook's window: its active sheet, cell and selection; size changes raise WindowResize.</summary>
    Public Class Window
        Friend _Workbook As Workbook
        Private _WindowState As XlWindowState = XlWindowState.xlMaximized
        Private _Height As Double = 600
        Private _Width As Double = 1000
        Private _ScrollRow As Integer = 1
        Private _Caption As Object

        Public Function Activate() As Object
            _Workbook.Activate()
            Return True
        End Function

        Public Property Application As Application
            Get
                Return _Workbook.Application
            End Get
            Set(value As Application)
            End Set
        End Property

        Public Property ActiveSheet As Object
            Get
                Return _Workbook._ActiveSheet
            End Get
            Set(value As Object)
            End Set
        End Property

        ''' <summary>The active sheet's active cell (A1 until something is selected).</summary>
        Public Property ActiveCell As Range
            Get
                Dim sheet As Worksheet = _Workbook._ActiveSheet
                If sheet Is Nothing Then Return Nothing
                Return If(sheet._ActiveCell, New Range(sheet, 1, 1, 1, 1))
            End Get
            Set(value As Range)
            End Set
        End Property

        Public Property Selection As Object
            Get
                Return If(_Workbook._ActiveSheet?._Selection, ActiveCell)
            End Get
            Set(value As Object)
            End Set
        End Property

        Public Property Caption As Object
            Get
                Return If(_Caption, _Workbook.Name)
            End Get
            Set(value As Object)
                _Caption = value
            End Set
        End Property

        Public Function Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing) As Boolean
            If _Workbook._Windows.Count > 1 Then
                _Workbook._Windows.Items.Remove(Me)
            Else
                _Workbook.Close(SaveChanges, Filename)
            End If
            Return True
        End Function

        Public Property WindowState As XlWindowState
            Get
                Return _WindowState
            End Get
            Set(value As XlWindowState)
                _WindowState = value
                Application.OnWindowResize(Me)
            End Set
        End Property

        Public Property Height As Double
            Get
                Return _Height
            End Get
            Set(value As Double)
                _Height = value
                Application.OnWindowResize(Me)
            End Set
        End Property

        Public Property Width As Double
            Get
                Return _Width
            End Get
            Set(value As Double)
                _Width = value
                Application.OnWindowResize(Me)
            End Set
        End Property

        ''' <summary>The rows the window shows from its scroll position (the window's height over 15 points a row).</summary>
        Public Property VisibleRange As Range
            Get
                Dim sheet As Worksheet = _Workbook._ActiveSheet
                ' In this stub the range always spans columns 1 to 20, with a fixed 15 points a
                ' row. Excel derives it from the actual row heights, column widths and horizontal
                ' scroll.
                Return New Range(sheet, _ScrollRow, 1, Math.Min(MaxRow, _ScrollRow + CInt(_Height / 15) - 1), 20)
            End Get
            Set(value As Range)
            End Set
        End Property

        ''' <summary>
        ''' ToRight and ToLeft are ignored here, while Excel scrolls the window by that many
        ''' columns.
        ''' </summary>
        Public Function SmallScroll(Optional Down As Object = Nothing, Optional Up As Object = Nothing, Optional ToRight As Object = Nothing, Optional ToLeft As Object = Nothing) As Object
            _ScrollRow = Math.Max(1, _ScrollRow + If(IsMissing(Down), 0, CInt(Down)) - If(IsMissing(Up), 0, CInt(Up)))
            Return True
        End Function

        Public Property DisplayGridlines As Boolean = True

        Public Property DisplayHeadings As Boolean = True

        Public Property DisplayHorizontalScrollBar As Boolean = True

        Public Property DisplayVerticalScrollBar As Boolean = True

        Public Property DisplayWorkbookTabs As Boolean = True

        Public Property FreezePanes As Boolean

        Public Property Left As Double

        Public Property Split As Boolean

        Public Property SplitColumn As Integer

        Public Property SplitRow As Integer

        Public Property Top As Double

        Public Property Visible As Boolean = True

        Public Property WindowNumber As Integer
            Get
                Return _Workbook._Windows.Items.IndexOf(Me) + 1
            End Get
            Set(value As Integer)
            End Set
        End Property

    End Class

End Namespace
