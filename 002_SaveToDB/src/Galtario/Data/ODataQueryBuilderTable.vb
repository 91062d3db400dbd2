Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports SaveToDB

Namespace Galtario.Data
''' <summary>
''' The base of the v3 and v4 table builders: the requests that save the changed rows of an OData
''' entity set: POST to the entity set, an update or DELETE to each row's edit link (the _EditLink
''' column), sent one by one or as one $batch change set.
''' </summary>
Friend MustInherit Class ODataQueryBuilderTable
    Implements IDbQueryBuilder

    Private Const EditLinkColumn As String = "_EditLink"

    ''' <summary>One request of a save.</summary>
    Private NotInheritable Class ODataRequest
        Friend Method As String
        Friend Url As String
        Friend Body As String
    End Class

    Private ReadOnly _ServiceUrl As String
    Private ReadOnly _EntitySetName As String
    Private ReadOnly _Fields As IList(Of DbFieldInfo)
    Private ReadOnly _FieldColumns As IDictionary(Of String, Integer)
    Private ReadOnly _LoadedFieldColumns As IDictionary(Of String, Integer)
    Private ReadOnly _BatchMode As Boolean
    Private ReadOnly _Requests As New List(Of ODataRequest)
    ''' <summary>Why a value does not convert to its Edm type; Execute reports it.</summary>
    Private _ValueError As String

    ''' <summary>The Edm type names of the entity's properties.</summary>
    Private ReadOnly PropertyTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The entity's key properties.</summary>
    Private ReadOnly KeyNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Protected Sub New(ByVal serviceUrl As String, ByVal name As String, ByVal fields As IList(Of DbFieldInfo),
                      ByVal fieldColumns As IDictionary(Of String, Integer),
                      ByVal loadedFieldColumns As IDictionary(Of String, Integer), ByVal batchMode As Boolean)
        _ServiceUrl = serviceUrl.TrimEnd("/"c)
        _EntitySetName = name
        _Fields = fields
        _FieldColumns = fieldColumns
        _LoadedFieldColumns = loadedFieldColumns
        _BatchMode = batchMode
    End Sub

    ''' <summary>
    ''' Takes the entity type from the derived builder's model: the Edm type name of each property,
    ''' and the key.
    ''' </summary>
    Protected Sub SetEntityType(ByVal properties As IDictionary(Of String, String), ByVal keys As IEnumerable(Of String))
        For Each pair In properties
            PropertyTypes(pair.Key) = pair.Value
        Next
        KeyNames.UnionWith(keys)
    End Sub

    ''' <summary>The method that changes an entity: MERGE in v3, PATCH in v4.</summary>
    Protected MustOverride ReadOnly Property UpdateMethod As String

    Protected Function EntitySetNotFound() As WebException
        Return New WebException(String.Format(CultureInfo.InvariantCulture, "The service {0} has no entity set {1}.", _ServiceUrl, _EntitySetName))
    End Function

#Region "IDbQueryBuilder"

    Friend Sub InsertQuery(ByVal data(,) As Object, ByVal row As Integer) Implements IDbQueryBuilder.InsertQuery
        Add("POST", _ServiceUrl & "/" & _EntitySetName, GetEntity(data, row, True))
    End Sub

    Friend Sub UpdateQuery(ByVal data(,) As Object, ByVal row As Integer,
                           ByVal loadedData(,) As Object, ByVal loadedRow As Integer) Implements IDbQueryBuilder.UpdateQuery
        Add(UpdateMethod, GetEditLink(loadedData, loadedRow), GetEntity(data, row, False))
    End Sub

    Friend Sub DeleteQuery(ByVal loadedData(,) As Object, ByVal loadedRow As Integer) Implements IDbQueryBuilder.DeleteQuery
        Add("DELETE", GetEditLink(loadedData, loadedRow), Nothing)
    End Sub

    Friend ReadOnly Property HasData As Boolean Implements IDbQueryBuilder.HasData
        Get
            Return _Requests.Count > 0
        End Get
    End Property

    ''' <summary>The requests as text, one block each: the method and address, then the body.</summary>
    Friend Function Query() As String Implements IDbQueryBuilder.Query
        Return String.Join(vbCrLf & vbCrLf, _Requests.Select(Function(r) r.Method & " " & r.Url & If(r.Body Is Nothing, "", vbCrLf & r.Body)))
    End Function

    ''' <summary>Always Nothing: the requests are sent by Execute.</summary>
    Friend ReadOnly Property BatchCommands As IList(Of String) Implements IDbQueryBuilder.BatchCommands
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>The data arrays are indexed (column, row) instead of (row, column).</summary>
    Friend Property InverseArray As Boolean Implements IDbQueryBuilder.InverseArray

#End Region

#Region "Requests"

    Private Sub Add(ByVal method As String, ByVal url As String, ByVal entity As IDictionary(Of String, Object))
        _Requests.Add(New ODataRequest With {.Method = method, .Url = url,
                      .Body = If(entity Is Nothing, Nothing, New JavaScriptSerializer().Serialize(entity))})
    End Sub

    Private Function GetCell(ByVal data(,) As Object, ByVal row As Integer, ByVal column As Integer) As Object
        Return If(InverseArray, data(column, row), data(row, column))
    End Function

    Private Function GetEditLink(ByVal loadedData(,) As Object, ByVal loadedRow As Integer) As String
        Dim link = CStr(GetCell(loadedData, loadedRow, _LoadedFieldColumns(EditLinkColumn)))
        Return New Uri(New Uri(_ServiceUrl & "/"), link).AbsoluteUri
    End Function

    ''' <summary>
    ''' The saveable properties of the row. Keys are left out of updates, and out of inserts when
    ''' empty (the service makes them); DoNotSave and computed fields are left out.
    ''' </summary>
    Private Function GetEntity(ByVal data(,) As Object, ByVal row As Integer, ByVal isInsert As Boolean) As IDictionary(Of String, Object)
        Dim skipped As New HashSet(Of String)(_Fields.Where(Function(f) f.DoNotSave OrElse f.IsComputed).Select(Function(f) f.Name),
                                              StringComparer.OrdinalIgnoreCase)
        Dim entity As New Dictionary(Of String, Object)
        For Each pair In PropertyTypes
            Dim column As Integer
            If skipped.Contains(pair.Key) OrElse Not _FieldColumns.TryGetValue(pair.Key, column) Then Continue For
            Dim value As Object
            Try
                value = FormatValue(pair.Value, GetCell(data, row, column))
            Catch e As Exception When TypeOf e Is FormatException OrElse TypeOf e Is OverflowException
                _ValueError = pair.Key & ": " & e.Message
                Continue For
            End Try
            If KeyNames.Contains(pair.Key) AndAlso (Not isInsert OrElse value Is Nothing) Then Continue For
            entity(pair.Key) = value
        Next
        Return entity
    End Function

    ''' <summary>
    ''' The JSON value of an Excel value for an Edm type; an empty cell is null. Excel gives dates
    ''' as DateTime or as serial numbers.
    ''' </summary>
    Protected Overridable Function FormatValue(ByVal typeName As String, ByVal value As Object) As Object
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
        If TypeOf value Is String AndAlso CStr(value).Length = 0 AndAlso typeName <> "Edm.String" Then Return Nothing
        Select Case typeName
            Case "Edm.Boolean"
                Return Convert.ToBoolean(value, CultureInfo.InvariantCulture)
            Case "Edm.Byte", "Edm.SByte", "Edm.Int16", "Edm.Int32"
                Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
            Case "Edm.Int64"
                Return Convert.ToInt64(value, CultureInfo.InvariantCulture)
            Case "Edm.Decimal"
                Return Convert.ToDecimal(value, CultureInfo.InvariantCulture)
            Case "Edm.Double", "Edm.Single"
                Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
            Case "Edm.DateTimeOffset"
                Return ToDate(value).ToString("yyyy-MM-dd\THH:mm:ss\Z", CultureInfo.InvariantCulture)
            Case "Edm.Date"
                Return ToDate(value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Case Else
                Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Select
    End Function

    Protected Shared Function ToDate(ByVal value As Object) As DateTime
        If TypeOf value Is Double Then Return DateTime.FromOADate(CDbl(value))
        Return Convert.ToDateTime(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Sends the requests: as one $batch change set in batch mode, else one by one up to the first
    ''' failure. Returns True when the service took every change; otherwise (or when a value does
    ''' not convert to its type) DbLoader.LastMessage tells why.
    ''' </summary>
    Friend Function Execute() As Boolean
        If _ValueError IsNot Nothing Then Return Failed(_ServiceUrl & "/" & _EntitySetName, _ValueError)
        Dim status As Integer
        Try
            If _BatchMode Then
                Dim boundary = "batch_" & Guid.NewGuid().ToString("N")
                Dim answer = ODataLoader.Send(_ServiceUrl, "POST", _ServiceUrl & "/$batch",
                                              "multipart/mixed; boundary=" & boundary, GetBatchBody(boundary), status)
                Dim statuses = Regex.Matches(answer, "^HTTP/1\.1 (\d{3})", RegexOptions.Multiline).Cast(Of Match)().Select(Function(m) Integer.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture)).ToList()
                If status >= 400 OrElse statuses.Count = 0 OrElse statuses.Any(Function(s) s >= 400) Then
                    Return Failed(_ServiceUrl & "/$batch", answer)
                End If
                Return True
            End If
            For Each request In _Requests
                Dim answer = ODataLoader.Send(_ServiceUrl, request.Method, request.Url, "application/json", request.Body, status)
                If status >= 400 Then Return Failed(request.Method & " " & request.Url, answer)
            Next
            Return True
        Catch e As WebException
            Return Failed(_ServiceUrl, e.Message)
        End Try
    End Function

    ''' <summary>
    ''' One change set that holds every request, each with its Content-ID.
    ''' </summary>
    Private Function GetBatchBody(ByVal boundary As String) As String
        Dim changeSet = "changeset_" & Guid.NewGuid().ToString("N")
        Dim body As New StringBuilder()
        body.Append("--").Append(boundary).Append(vbCrLf)
        body.Append("Content-Type: multipart/mixed; boundary=").Append(changeSet).Append(vbCrLf).Append(vbCrLf)
        For i = 0 To _Requests.Count - 1
            Dim request = _Requests(i)
            body.Append("--").Append(changeSet).Append(vbCrLf)
            body.Append("Content-Type: application/http").Append(vbCrLf)
            body.Append("Content-Transfer-Encoding: binary").Append(vbCrLf)
            body.Append("Content-ID: ").Append(i + 1).Append(vbCrLf).Append(vbCrLf)
            body.Append(request.Method).Append(" ").Append(request.Url).Append(" HTTP/1.1").Append(vbCrLf)
            If request.Body IsNot Nothing Then
                body.Append("Content-Type: application/json").Append(vbCrLf).Append(vbCrLf).Append(request.Body)
            End If
            body.Append(vbCrLf)
        Next
        body.Append("--").Append(changeSet).Append("--").Append(vbCrLf)
        body.Append("--").Append(boundary).Append("--").Append(vbCrLf)
        Return body.ToString()
    End Function

    Private Shared Function Failed(ByVal request As String, ByVal answer As String) As Boolean
        Return DbLoader.Fail(request & vbCrLf & vbCrLf & answer)
    End Function

#End Region

End Class
End Namespace
