' Keeps the state of Office ribbon controls in memory and turns it into what the ribbon callbacks
' need. Each MyRibbonControl stores its label, tips, flags, text, selection and items in a
' MyRibbonControlValues object. A control built with a host ID shares its host's object and
' forwards user actions to the host, so events are raised there. Setters mark the control Changed,
' which raises StateChanged once until InvalidateControl asks the ribbon to refresh and clears the
' flag. MyRibbonItemList keeps the selected index on the same item as entries come and go, and
' Content renders the items as dynamic menu XML whose ids carry each item's position.
Option Explicit On

Imports System.Globalization
Imports System.Text

Namespace Galtario.ExcelRibbon
  ''' <summary>
  ''' Event data carrying the control that raised the event; for a hosted control the Do methods
  ''' forward to the host first, so this is the host.
  ''' </summary>
  Friend Class MyRibbonControlEventArgs
    Inherits EventArgs
    Friend ReadOnly Property Control As MyRibbonControl
    <DebuggerStepThrough()> _
    Friend Sub New(ByVal control As MyRibbonControl)
      Me.Control = control
    End Sub
  End Class
  ''' <summary>
  ''' One entry rendered by Content: a button by default, or a separator, submenu opening or submenu
  ''' closing when a flag is set; Content tests the flags in that order, so only the first true one
  ''' counts.
  ''' </summary>
  Friend Class MyRibbonItem
    Friend Property Label() As String
    Friend Property ScreenTip() As String
    Friend Property SuperTip() As String
    Friend Property ImageMso() As String
    ''' <summary>
    ''' Overwritten with the owning control's ID each time Content runs.
    ''' </summary>
    Friend Property Tag() As String
    Friend Property MyTag() As Object
    Friend Property IsMenuSeparator() As Boolean
    Friend Property IsMenuStart() As Boolean
    Friend Property IsMenuEnd() As Boolean
    <DebuggerStepThrough()> _
    Friend Sub New()
      ' Do nothing
    End Sub
    <DebuggerStepThrough()> _
    Friend Sub New(ByVal label As String)
      Me.Label = label
    End Sub
  End Class
  ''' <summary>
  ''' Item list that keeps the owning control's SelectedItemIndex and Changed flag in step with its
  ''' edits. These methods shadow rather than override List(Of T), so code holding the list as a
  ''' plain List(Of MyRibbonItem) reaches the base methods and skips this bookkeeping.
  ''' </summary>
  Friend Class MyRibbonItemList
    Inherits List(Of MyRibbonItem)
    Private ReadOnly _Control As MyRibbonControl
    <DebuggerStepThrough()> _
    Friend Sub New(ByVal control As MyRibbonControl)
      _Control = control
    End Sub
    <DebuggerStepThrough()> _
    Friend Shadows Sub Clear()
      ' An empty list is left alone, so clearing it again neither resets the selection nor marks
      ' the control changed.
      If Me.Count > 0 Then
        MyBase.Clear()
        _Control.SelectedItemIndex = 0
        _Control.Changed = True
      End If
    End Sub
    <DebuggerStepThrough()> _
    Friend Shadows Sub Insert(ByVal index As Integer, ByVal item As MyRibbonItem)
      MyBase.Insert(index, item)
      ' Inserting at or before the selected item shifts the selection one place to keep the same
      ' item; selection 2 and an insert at 1 give selection 3. If the list was empty before, the
      ' selection is not moved.
      If Me.Count > 1 AndAlso _Control.SelectedItemIndex >= index Then _Control.SelectedItemIndex = _Control.SelectedItemIndex + 1
      _Control.Changed = True
    End Sub
    <DebuggerStepThrough()> _
    Friend Shadows Sub Add(ByVal item As MyRibbonItem)
      ' Appending moves no existing item, so the selection is left as it is.
      MyBase.Add(item)
      _Control.Changed = True
    End Sub
    <DebuggerStepThrough()> _
    Friend Shadows Function Remove(ByVal item As MyRibbonItem) As Boolean
      ' Goes through the shadowed RemoveAt so the selection is adjusted; returns False with
      ' nothing changed when the item is not in the list.
      Dim index As Integer = IndexOf(item)
      If index >= 0 Then
        RemoveAt(index)
        Return True
      Else
        Return False
      End If
    End Function
    <DebuggerStepThrough()> _
    Friend Shadows Sub RemoveAt(ByVal index As Integer)
      MyBase.RemoveAt(index)
      ' Removing the selected item falls back to the first entry; removing an earlier item pulls
      ' the selection back by one, so selection 4 and a removal at 1 give selection 3.
      If _Control.SelectedItemIndex = index Then
        _Control.SelectedItemIndex = 0
      ElseIf _Control.SelectedItemIndex > index Then
        _Control.SelectedItemIndex = _Control.SelectedItemIndex - 1
      End If
      _Control.Changed = True
    End Sub
  End Class
  Friend Class MyRibbonControl

    ''' <summary>
    ''' Everything the ribbon reads about a control; a hosted control holds the same instance as its
    ''' host, so a change made through either is seen by both.
    ''' </summary>
    Protected Class MyRibbonControlValues
      Friend Property Changed As Boolean = False
      Friend Property Label As String
      Friend Property ScreenTip As String
      Friend Property SuperTip As String
      Friend Property Visible As Boolean = True
      Friend Property Enabled As Boolean = True
      Friend Property Pressed As Boolean
      Friend Property Text As String
      Friend Property SelectedItemIndex As Integer
      Friend Property Tag As String
      Friend Property MyTag As Object
      Friend Property Image As Object
      Friend ReadOnly Property Items As MyRibbonItemList
      Friend Sub New(ByVal control As MyRibbonControl)
        _Items = New MyRibbonItemList(control)
      End Sub
    End Class

    Protected Property Values As MyRibbonControlValues

    Private _Ribbon As MyRibbonBase
    ''' <summary>
    ''' Nothing for a standalone control; when set, clicks, selection, text and the Changed flag are
    ''' passed on to this control.
    ''' </summary>
    Private _HostControl As MyRibbonControl

    Friend Event Click As EventHandler(Of MyRibbonControlEventArgs)
    Friend Event MenuItemClick As EventHandler(Of MyRibbonControlEventArgs)
    Friend Event SelectionChanged As EventHandler(Of MyRibbonControlEventArgs)
    Friend Event TextChanged As EventHandler(Of MyRibbonControlEventArgs)
    Friend Event StateChanged As EventHandler(Of MyRibbonControlEventArgs)

    <DebuggerStepThrough()> _
    Friend Sub New(ByVal ribbon As MyRibbonBase, ByVal id As String)
      _Ribbon = ribbon
      _ID = id
      ' A standalone control gets its own Values, whose item list reports back to this control.
      Values = New MyRibbonControlValues(Me)
    End Sub
    <DebuggerStepThrough()> _
    Friend Sub New(ByVal ribbon As MyRibbonBase, ByVal id As String, ByVal hostID As String)
      _Ribbon = ribbon
      _ID = id
      _HostID = hostID
      ' The host must already be in the ribbon's Controls under hostID; its Values object is
      ' shared, and the handler marks this control changed whenever the host raises StateChanged.
      _HostControl = _Ribbon.Controls(_HostID)
      Me.Values = _HostControl.Values
      AddHandler _HostControl.StateChanged, AddressOf HostControl_StateChanged
    End Sub
    Private _ID As String
    Friend ReadOnly Property ID As String
      Get
        Return _ID
      End Get
    End Property
    Private _HostID As String
    Friend ReadOnly Property HostID As String
      Get
        Return _HostID
      End Get
    End Property
    Friend Property Label() As String
      Get
        Return Me.Values.Label
      End Get
      Set(ByVal value As String)
        ' VB string comparison treats Nothing and an empty string as equal, so switching between
        ' them does not mark the control changed; the other string setters behave the same way.
        If Me.Values.Label <> value Then
          Me.Values.Label = value
          Me.Changed = True
        End If
      End Set
    End Property
    Friend Property ScreenTip() As String
      Get
        Return Me.Values.ScreenTip
      End Get
      Set(ByVal value As String)
        If Me.Values.ScreenTip <> value Then
          Me.Values.ScreenTip = value
          Me.Changed = True
        End If
      End Set
    End Property
    Friend Property SuperTip() As String
      Get
        Return Me.Values.SuperTip
      End Get
      Set(ByVal value As String)
        If Me.Values.SuperTip <> value Then
          Me.Values.SuperTip = value
          Me.Changed = True
        End If
      End Set
    End Property
    Friend Property Visible() As Boolean
      Get
        Return Me.Values.Visible
      End Get
      Set(ByVal value As Boolean)
        If Me.Values.Visible <> value Then
          Me.Values.Visible = value
          Me.Changed = True
        End If
      End Set
    End Property
    Friend Property Enabled() As Boolean
      Get
        Return Me.Values.Enabled
      End Get
      Set(ByVal value As Boolean)
        If Me.Values.Enabled <> value Then
          Me.Values.Enabled = value
          Me.Changed = True
        End If
      End Set
    End Property
    Friend Property Pressed() As Boolean
      Get
        Return Me.Values.Pressed
      End Get
      Set(ByVal value As Boolean)
        If Me.Values.Pressed <> value Then
          Me.Values.Pressed = value
          Me.Changed = True
        End If
      End Set
    End Property

    ''' <summary>
    ''' Escapes the XML attribute characters, replacing &amp; first so the entities added by the
    ''' later replacements are not escaped again; null or empty input is returned as is.
    ''' </summary>
    Private Shared Function QuoteString(s As String) As String
      If String.IsNullOrEmpty(s) Then
        Return s
      Else
        Return s.Replace("&", "&amp;").Replace("""", "&quot;").Replace("<", "&lt;").Replace(">", "&gt;")
      End If
    End Function
    ''' <summary>
    ''' Builds the dynamic menu XML from Items. Each element id is the control ID, then Item, then
    ''' the list position counted over all entries including separators and submenu ends, so
    ''' DoDynamicMenuItemClick can map a click back to an index. IsMenuStart and IsMenuEnd entries
    ''' must come in matching pairs for the output to be well formed.
    ''' </summary>
    Friend Function Content() As String
      Dim sb As New StringBuilder("<menu xmlns=""http://schemas.microsoft.com/office/2006/01/customui"" >")
      For i As Integer = 0 To Values.Items.Count - 1
        With Me.Values.Items(i)
          ' Side effect: each item's Tag becomes this control's ID.
          .Tag = Me._ID
          If .IsMenuSeparator Then
            sb.AppendFormat("<menuSeparator id=""{0}Item{1}"" />", _
                            Me._ID, i)
          ElseIf .IsMenuStart Then
            ' Ampersands in the label are doubled before escaping so Office shows them literally;
            ' A&B becomes A&&B, then A&amp;&amp;B in the attribute.
            sb.AppendFormat("<menu id=""{0}Item{1}"" tag=""{0}"" label=""{2}"" ", _
                            Me._ID, i, MyRibbonControl.QuoteString(.Label.Replace("&", "&&")))
            If Not String.IsNullOrEmpty(.ImageMso) Then sb.AppendFormat("imageMso=""{0}"" ", .ImageMso)
            If Not String.IsNullOrEmpty(.ScreenTip) Then sb.AppendFormat("screentip=""{0}"" ", MyRibbonControl.QuoteString(.ScreenTip))
            If Not String.IsNullOrEmpty(.SuperTip) Then sb.AppendFormat("supertip=""{0}"" ", MyRibbonControl.QuoteString(.SuperTip))
            sb.Append(">")
          ElseIf .IsMenuEnd Then
            sb.Append("</menu>")
          Else
            ' Only plain buttons get the DynamicMenuItemClick onAction callback; submenu headings
            ' and separators get none.
            sb.AppendFormat("<button id=""{0}Item{1}"" tag=""{0}"" label=""{2}"" onAction=""DynamicMenuItemClick"" ", _
                            Me._ID, i, MyRibbonControl.QuoteString(.Label.Replace("&", "&&")))
            If Not String.IsNullOrEmpty(.ImageMso) Then sb.AppendFormat("imageMso=""{0}"" ", .ImageMso)
            If Not String.IsNullOrEmpty(.ScreenTip) Then sb.AppendFormat("screentip=""{0}"" ", MyRibbonControl.QuoteString(.ScreenTip))
            If Not String.IsNullOrEmpty(.SuperTip) Then sb.AppendFormat("supertip=""{0}"" ", MyRibbonControl.QuoteString(.SuperTip))
            sb.Append("/>")
          End If
        End With
      Next i
      sb.Append("</menu>")
      Return sb.ToString
    End Function

    Friend Property Text() As String
      Get
        Return Me.Values.Text
      End Get
      Set(ByVal value As String)
        If Me.Values.Text <> value Then
          Me.Values.Text = value
          Me.Changed = True
        End If
      End Set
    End Property

    Friend Property SelectedItemIndex() As Integer
      Get
        Return Me.Values.SelectedItemIndex
      End Get
      Set(ByVal value As Integer)
        If Me.Values.SelectedItemIndex <> value Then
          Me.Values.SelectedItemIndex = value
          Me.Changed = True
        End If
      End Set
    End Property

    Friend ReadOnly Property SelectedItem As MyRibbonItem
      Get
        ' Nothing for an empty list; otherwise SelectedItemIndex has to lie within the list bounds
        ' or the list indexer throws.
        If Values.Items.Count = 0 Then
          Return Nothing
        Else
          Return Values.Items(Values.SelectedItemIndex)
        End If
      End Get
    End Property

    Friend ReadOnly Property Items() As MyRibbonItemList
      Get
        Return Me.Values.Items
      End Get
    End Property
    
    Friend Property Tag() As String
      Get
        Return Me.Values.Tag
      End Get
      Set(ByVal value As String)
        If Me.Values.Tag <> value Then
          Me.Values.Tag = value
          Me.Changed = True
        End If
      End Set
    End Property
    ''' <summary>
    ''' Setting it never marks the control changed.
    ''' </summary>
    Friend Property MyTag() As Object
      Get
        Return Me.Values.MyTag
      End Get
      Set(ByVal value As Object)
        Me.Values.MyTag = value
      End Set
    End Property
    ''' <summary>
    ''' Unlike the other setters, this marks the control changed on every assignment, even of the
    ''' same object.
    ''' </summary>
    Friend Property Image() As Object
      Get
        Return Me.Values.Image
      End Get
      Set(ByVal value As Object)
        Me.Values.Image = value
        Me.Changed = True
      End Set
    End Property

    Private _Changed As Boolean = False
    ''' <summary>
    ''' Only a false-to-true transition acts: a standalone control raises StateChanged, a hosted one
    ''' passes the flag to its host. Further edits while already changed raise nothing, so listeners
    ''' hear once per batch until InvalidateControl resets the flag.
    ''' </summary>
    Friend Property Changed() As Boolean
      Get
        Return _Changed
      End Get
      Set(ByVal value As Boolean)
        If _Changed <> value Then
          _Changed = value
          If value Then
            If _HostControl Is Nothing Then
              RaiseEvent StateChanged(Me, New MyRibbonControlEventArgs(Me))
            Else
              _HostControl.Changed = value
            End If
          End If
        End If
      End Set
    End Property
    ''' <summary>
    ''' Runs for every control sharing the host, so a change through any of them leaves all marked;
    ''' writing the field directly neither passes the flag back to the host nor raises an event.
    ''' </summary>
    <DebuggerStepThrough()> _
    Private Sub HostControl_StateChanged(sender As Object, e As MyRibbonControlEventArgs)
      _Changed = True
    End Sub
    <DebuggerStepThrough()> _
    Friend Sub InvalidateControl()
      ' Before the ribbon has loaded, RibbonUI is Nothing and the flag stays set, so the pending
      ' change waits for a later call; only this control's flag is cleared.
      If _Ribbon.RibbonUI IsNot Nothing Then
        _Ribbon.RibbonUI.InvalidateControl(Me.ID)
        _Changed = False
      End If
    End Sub

    <DebuggerStepThrough()> _
    Protected Friend Sub DoClick()
      ' Hosted controls hand the click to their host, so Click is raised on the control that owns
      ' the Values.
      If _HostControl Is Nothing Then
        RaiseEvent Click(Me, New MyRibbonControlEventArgs(Me))
      Else
        _HostControl.DoClick()
      End If
    End Sub
    <DebuggerStepThrough()> _
    Protected Friend Sub DoClick(selectedIndex As Integer)
      If _HostControl Is Nothing Then
        ' The index is written to Values directly, which does not mark the control changed.
        Me.Values.SelectedItemIndex = selectedIndex
        RaiseEvent Click(Me, New MyRibbonControlEventArgs(Me))
      Else
        _HostControl.DoClick(selectedIndex)
      End If
    End Sub
    <DebuggerStepThrough()> _
    Protected Friend Sub DoDynamicMenuItemClick(itemId As String)
      If _HostControl Is Nothing Then
        ' Strips every occurrence of the control ID and keeps what follows Item; for ID Report and
        ' item id ReportItem3 this leaves Item3, then 3. Integer.Parse throws if the remainder is
        ' not a plain number.
        Dim index As String = itemId.Replace(Me.ID, "").Substring(itemId.Replace(Me.ID, "").IndexOf("Item", StringComparison.Ordinal) + 4)
        Me.Values.SelectedItemIndex = Integer.Parse(index, CultureInfo.InvariantCulture)
        RaiseEvent MenuItemClick(Me, New MyRibbonControlEventArgs(Me))
      Else
        _HostControl.DoDynamicMenuItemClick(itemId)
      End If
    End Sub
    <DebuggerStepThrough()> _
    Protected Friend Sub DoCheckBoxClick(pressed As Boolean)
      If _HostControl Is Nothing Then
        ' Goes through the Pressed property, so unlike the selection and text handlers this marks
        ' the control changed when the state differs.
        Me.Pressed = pressed
        RaiseEvent Click(Me, New MyRibbonControlEventArgs(Me))
      Else
        _HostControl.DoCheckBoxClick(pressed)
      End If
    End Sub
    <DebuggerStepThrough()> _
    Protected Friend Sub DoSelectionChanged(selectedIndex As Integer)
      If _HostControl Is Nothing Then
        Me.Values.SelectedItemIndex = selectedIndex
        RaiseEvent SelectionChanged(Me, New MyRibbonControlEventArgs(Me))
      Else
        _HostControl.DoSelectionChanged(selectedIndex)
      End If
    End Sub
    <DebuggerStepThrough()> _
    Protected Friend Sub DoTextChanged(text As String)
      If _HostControl Is Nothing Then
        Me.Values.Text = text
        RaiseEvent TextChanged(Me, New MyRibbonControlEventArgs(Me))
      Else
        _HostControl.DoTextChanged(text)
      End If
    End Sub
  End Class
End Namespace
