' Holds one custom ribbon definition and the state behind it for an Office add-in. Ribbon XML is
' read from an embedded assembly resource, and an optional delegate can rewrite it before Office
' receives it. Controls are kept in a dictionary keyed by control id. They are filled either
' explicitly through CreateRibbonControl or lazily by the extensibility object created in the
' constructor. RibbonUI stays Nothing until the ribbon load callback assigns it, and until then
' Invalidate does nothing.
Namespace Galtario.ExcelRibbon
    Friend Class MyRibbonBase


        ''' <summary>
        ''' Manifest resource name of the ribbon XML, compared without regard to case when the XML
        ''' is loaded.
        ''' </summary>
        Private _RibbonXmlResourceName As String
        ''' <summary>
        ''' Set from the load callback; Invalidate depends on it being non-Nothing.
        ''' </summary>
        Private _RibbonUI As Microsoft.Office.Core.IRibbonUI
        Friend Property RibbonUI() As Microsoft.Office.Core.IRibbonUI
            Get
                Return Me._RibbonUI
            End Get
            Set(ByVal value As Microsoft.Office.Core.IRibbonUI)
                Me._RibbonUI = value
            End Set
        End Property
        ''' <summary>
        ''' Optional hook given the raw resource XML; whatever it returns replaces the XML handed to
        ''' Office.
        ''' </summary>
        Private _MyGetCustomUI As MyGetCustomUI
        Friend Property MyGetCustomUI() As MyGetCustomUI
            Get
                Return Me._MyGetCustomUI
            End Get
            Set(ByVal value As MyGetCustomUI)
                Me._MyGetCustomUI = value
            End Set
        End Property
        ''' <summary>
        ''' Keyed by ribbon control id with the default case-sensitive string comparison; both
        ''' CreateRibbonControl and the extensibility lookups add to it.
        ''' </summary>
        Private _Controls As New Dictionary(Of String, MyRibbonControl)

        Friend ReadOnly Property Controls() As System.Collections.Generic.IDictionary(Of String, MyRibbonControl)
            Get
                Return Me._Controls
            End Get
        End Property

        <System.Diagnostics.DebuggerStepThrough()> _
        Friend Function GetCloneIDList() As System.Collections.Generic.IDictionary(Of String, String)
            ' Only controls with a non-empty HostID are included, e.g. controls {"a" with HostID
            ' "x", "b" with HostID ""} yield {"a" → "x"}.
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each kv As KeyValuePair(Of String, MyRibbonControl) In Me.Controls
                If Not String.IsNullOrEmpty(kv.Value.HostID) Then
                    result.Add(kv.Key, kv.Value.HostID)
                End If
            Next
            Return result
        End Function
        <System.Diagnostics.DebuggerStepThrough()> _
        Friend Sub New(ByVal ribbonXmlResourceName As String)
            Me._RibbonXmlResourceName = ribbonXmlResourceName
            ' Created once here so RibbonExtensibilityObject always returns the same instance,
            ' which shares this object's Controls dictionary.
            Me._RibbonExtensibilityObject = New MyRibbonExtensibility(Me)

        End Sub

        'Returns an object that can be returned to Fluent UI when it requests an object that implements the ribbon extensibility (RibbonX) interface
        Private _RibbonExtensibilityObject As MyRibbonExtensibility
        Public ReadOnly Property RibbonExtensibilityObject() As MyRibbonExtensibility

            Get
                Return Me._RibbonExtensibilityObject
            End Get

        End Property


        'Create custom objects when requested
        <System.Diagnostics.DebuggerStepThrough()> _
        Friend Function CreateRibbonControl(ByVal id As String) As MyRibbonControl
            Try
                Dim result As New MyRibbonControl(Me, id)
                ' Dictionary.Add throws ArgumentException when the id is already registered, so
                ' each id can be created only once.
                Me.Controls.Add(id, result)
                Return result
            Catch ex As ArgumentException
                ' A duplicate id ends in a message box and a Nothing result, which callers must
                ' check for.
                MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation, "SaveToDB CreateRibbonControl")
                Return Nothing
            End Try
        End Function
        <System.Diagnostics.DebuggerStepThrough()> _
        Friend Function CreateRibbonControl(ByVal id As String, hostID As String) As MyRibbonControl
            Try
                ' Same as the single-argument overload but also records a host id, which later
                ' shows up in GetCloneIDList.
                Dim result As New MyRibbonControl(Me, id, hostID)
                Me.Controls.Add(id, result)
                Return result
            Catch ex As ArgumentException
                MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation, "SaveToDB CreateRibbonControl")
                Return Nothing
            End Try
        End Function


        <System.Diagnostics.DebuggerStepThrough()> _
        Friend Sub Invalidate()
            ' Before the load callback has supplied RibbonUI there is nothing to invalidate, so
            ' the loop is skipped.
            If Me.RibbonUI IsNot Nothing Then
                For Each kv As KeyValuePair(Of String, MyRibbonControl) In Me.Controls
                    ' Only controls flagged as changed are refreshed, which limits how many Office
                    ' callbacks follow.
                    If kv.Value.Changed Then kv.Value.InvalidateControl()
                Next
            End If
        End Sub

        'Handles ribbon callback to retrieve the custom XML for this ribbon.
        '   Note: you could return a string for this method after loading
        '   the XML from a different resource or the section from a registry
        '   or a database.
        <System.Diagnostics.DebuggerStepThrough()> _
        Friend Function GetCustomUI(ByVal ribbonID As String) As String
            ' Gives Nothing when no resource matches the stored name; the hook still receives that
            ' Nothing.
            Dim result As String = GetResourceText(Me._RibbonXmlResourceName)
            If Me.MyGetCustomUI IsNot Nothing Then
                ' The ribbonID argument is not used, so every ribbon id receives the same XML.
                result = Me.MyGetCustomUI.Invoke(result)
            End If
            Return result
        End Function
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Shared Function GetResourceText(ByVal resourceName As String) As String
            Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim resourceNames() As String = asm.GetManifestResourceNames()
            Dim i As Integer
            For i = 0 To resourceNames.Length - 1
                ' A linear scan with case-insensitive comparison, so the stored name need not
                ' match the resource name's exact casing.
                If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                    Using resourceReader As System.IO.StreamReader = New System.IO.StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                        If resourceReader IsNot Nothing Then
                            Return resourceReader.ReadToEnd()
                        End If
                    End Using
                End If
            Next

            'resource not found
            Return Nothing
        End Function

    End Class
End Namespace
