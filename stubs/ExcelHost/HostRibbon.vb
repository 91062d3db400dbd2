' Stand-in for the Excel program's ribbon (part of stubs/ExcelHost): it reads the add-in's customUI XML,
' calls the callbacks it names as Office does, and shows what the getters return.

Imports System.IO
Imports System.Text
Imports System.Xml.Linq
Imports Microsoft.Office.Core

Namespace ExcelHost

    ''' <summary>The add-in's ribbon: controls from the customUI XML, their state from the getter callbacks.</summary>
    Friend NotInheritable Class HostRibbon
        Implements IRibbonUI

        Private ReadOnly _Extensibility As Object
        Private ReadOnly _Output As TextWriter
        Private ReadOnly _Root As XElement
        Private ReadOnly _Controls As New Dictionary(Of String, IRibbonControl)
        ''' <summary>Controls the add-in asked to re-read since the ribbon was last printed.</summary>
        Private ReadOnly _Invalidated As New HashSet(Of String)

        ''' <summary>Reads the XML from the extensibility object, or from the add-in assembly's resource
        ''' when there is none; reports callbacks the XML names that are missing; calls onLoad.</summary>
        Friend Sub New(extensibility As Object, output As TextWriter)
            _Extensibility = extensibility
            _Output = output
            If extensibility Is Nothing Then
                Using reader As New StreamReader(GetType(SaveToDB.XLFunctions).Assembly.GetManifestResourceStream("RibbonSaveToDB.xml"))
                    _Root = XElement.Parse(reader.ReadToEnd())
                End Using
            Else
                _Root = XElement.Parse(CType(extensibility, IRibbonExtensibility).GetCustomUI("Microsoft.Excel.Workbook"))
            End If
            Dim callbacks As Type = If(extensibility?.GetType(), GetType(Galtario.ExcelRibbon.MyRibbonExtensibility))
            For Each name As String In _Root.DescendantsAndSelf().Attributes().Where(Function(a) a.Name.LocalName.StartsWith("on") OrElse a.Name.LocalName.StartsWith("get")).Select(Function(a) a.Value).Distinct()
                If Not callbacks.GetMethods().Any(Function(m) m.Name = name) Then _Output.WriteLine("ribbon: callback " & name & " is not a public method of " & callbacks.FullName)
            Next
            If extensibility IsNot Nothing AndAlso _Root.@onLoad IsNot Nothing Then Invoke(_Root.@onLoad, Me)
        End Sub

#Region "Commands"
        ''' <summary>One line a control, indented by depth: type, id, label, hidden/disabled, pressed, text,
        ''' selected item; '*' marks those the add-in invalidated.</summary>
        Friend Sub Print()
            For Each element As XElement In _Root.Descendants().Where(Function(e) e.@id IsNot Nothing OrElse e.@idMso IsNot Nothing)
                Dim line As New StringBuilder(New String(" "c, 2 * (element.Ancestors().Count() - 3)) & element.Name.LocalName & " " & If(element.@id, element.@idMso))
                If element.@id IsNot Nothing Then
                    line.Append(" """ & CStr(Read(element, "Label")) & """")
                    If Not Flag(Read(element, "Visible")) Then line.Append(" hidden")
                    If Not Flag(Read(element, "Enabled")) Then line.Append(" disabled")
                    If element.@getPressed IsNot Nothing Then line.Append(If(Flag(Read(element, "Pressed"), False), " [x]", " [ ]"))
                    If element.@getText IsNot Nothing AndAlso _Extensibility IsNot Nothing Then line.Append(" text=""" & CStr(Read(element, "Text")) & """")
                    If element.@getSelectedItemIndex IsNot Nothing AndAlso _Extensibility IsNot Nothing Then line.Append(" selected=" & CStr(Read(element, "SelectedItemIndex")))
                    If _Invalidated.Contains(element.@id) Then line.Append(" *")
                End If
                _Output.WriteLine(line)
            Next
            _Invalidated.Clear()
        End Sub

        ''' <summary>Presses a button or toggles a check box.</summary>
        Friend Sub Click(id As String)
            Dim element As XElement = Usable(id)
            Select Case element.Name.LocalName
                Case "button" : Invoke(Callback(element, "onAction"), Control(element))
                Case "checkBox", "toggleButton" : Invoke(Callback(element, "onAction"), Control(element), Not Flag(Read(element, "Pressed"), False))
                Case Else : Throw New ArgumentException(id & " is a " & element.Name.LocalName & ": click a button or check box, choose an item")
            End Select
        End Sub

        ''' <summary>Lists the items of a drop-down, combo box or dynamic menu, or chooses one by label
        ''' (or id for a dynamic menu, or index).</summary>
        Friend Sub Choose(id As String, item As String)
            Dim element As XElement = Usable(id)
            If element.Name.LocalName = "dynamicMenu" Then
                Dim buttons As List(Of XElement) = XElement.Parse(CStr(Invoke(Callback(element, "getContent"), Control(element)))).Descendants().Where(Function(e) e.Name.LocalName = "button").ToList()
                If item = "" Then
                    buttons.ForEach(Sub(b) _Output.WriteLine("  " & b.@id & " " & MenuLabel(b)))
                    Return
                End If
                Dim chosen As XElement = buttons.FirstOrDefault(Function(b) b.@id = item OrElse String.Equals(MenuLabel(b), item, StringComparison.OrdinalIgnoreCase))
                If chosen Is Nothing Then Throw New ArgumentException(id & " has no item '" & item & "'")
                Invoke(Callback(chosen, "onAction"), Control(chosen.@id, chosen.@tag))
                Return
            End If
            Dim labels As List(Of String) = Enumerable.Range(0, CInt(Invoke(Callback(element, "getItemCount"), Control(element)))).Select(Function(i) CStr(Invoke(Callback(element, "getItemLabel"), Control(element), i))).ToList()
            If item = "" Then
                For i As Integer = 0 To labels.Count - 1
                    _Output.WriteLine("  " & i & " " & labels(i))
                Next
                Return
            End If
            Dim index As Integer = labels.FindIndex(Function(l) String.Equals(l, item, StringComparison.OrdinalIgnoreCase))
            If index < 0 AndAlso Not (Integer.TryParse(item, index) AndAlso index >= 0 AndAlso index < labels.Count) Then Throw New ArgumentException(id & " has no item '" & item & "'")
            If element.Name.LocalName = "comboBox" Then
                Invoke(Callback(element, "onChange"), Control(element), labels(index))
            Else
                Invoke(Callback(element, "onAction"), Control(element), "", index)
            End If
        End Sub

        ''' <summary>Types text into a combo box or edit box.</summary>
        Friend Sub TypeText(id As String, text As String)
            Dim element As XElement = Usable(id)
            Invoke(Callback(element, "onChange"), Control(element), text)
        End Sub
#End Region

#Region "Callbacks"
        ''' <summary>The control with the id; fails when it, or a control around it, is hidden or disabled.</summary>
        Private Function Usable(id As String) As XElement
            Dim element As XElement = _Root.Descendants().FirstOrDefault(Function(e) e.@id = id)
            If element Is Nothing Then Throw New ArgumentException("the ribbon has no control '" & id & "'")
            For Each outer As XElement In element.AncestorsAndSelf().Where(Function(e) e.@id IsNot Nothing)
                If Not Flag(Read(outer, "Visible")) OrElse Not Flag(Read(outer, "Enabled")) Then Throw New InvalidOperationException(outer.@id & " is hidden or disabled")
            Next
            Return element
        End Function

        Private Shared Function Callback(element As XElement, attribute As String) As String
            Dim result As String = element.Attribute(attribute)?.Value
            If result Is Nothing Then Throw New ArgumentException(element.@id & " has no " & attribute)
            Return result
        End Function

        ''' <summary>A getter's value, else the attribute of that name (label, visible, enabled).</summary>
        Private Function Read(element As XElement, name As String) As Object
            Dim getter As String = element.Attribute("get" & name)?.Value
            If getter IsNot Nothing AndAlso _Extensibility IsNot Nothing Then Return Invoke(getter, Control(element))
            Return element.Attribute(Char.ToLowerInvariant(name(0)) & name.Substring(1))?.Value
        End Function

        Private Shared Function Flag(value As Object, Optional missing As Boolean = True) As Boolean
            Return If(value Is Nothing, missing, CBool(value))
        End Function

        Private Shared Function MenuLabel(button As XElement) As String
            Return String.Join(" > ", button.AncestorsAndSelf().Reverse().Where(Function(e) e.@label IsNot Nothing).Select(Function(e) e.@label.Replace("&&", "&")))
        End Function

        ''' <summary>Calls the callback by name on the extensibility object, as Office does.</summary>
        Private Function Invoke(name As String, ParamArray args As Object()) As Object
            If _Extensibility Is Nothing Then Throw New InvalidOperationException("the add-in is not loaded: the ribbon has no callbacks")
            Return _Extensibility.GetType().GetMethod(name).Invoke(_Extensibility, args)
        End Function

        Private Function Control(element As XElement) As IRibbonControl
            Return Control(element.@id, element.@tag)
        End Function

        ''' <summary>The one control object handed out for an id.</summary>
        Private Function Control(id As String, tag As String) As IRibbonControl
            Dim result As IRibbonControl = Nothing
            If Not _Controls.TryGetValue(id, result) Then
                result = New RibbonControl(id, If(tag, ""))
                _Controls.Add(id, result)
            End If
            Return result
        End Function

        Private Sub InvalidateControl(ControlID As String) Implements IRibbonUI.InvalidateControl
            _Invalidated.Add(ControlID)
        End Sub

        Private Sub ActivateTabQ(ControlID As String, [Namespace] As String) Implements IRibbonUI.ActivateTabQ
            _Output.WriteLine("ribbon: tab " & ControlID & " activated")
        End Sub

        ''' <summary>What a callback gets: the control's id and tag from the XML.</summary>
        Private NotInheritable Class RibbonControl
            Implements IRibbonControl

            Friend Sub New(id As String, tag As String)
                _Id = id
                _Tag = tag
            End Sub

            Public ReadOnly Property Id As String Implements IRibbonControl.Id
            Public ReadOnly Property Tag As String Implements IRibbonControl.Tag
        End Class
#End Region

    End Class

End Namespace
