Imports System.Text

Namespace Galtario.Data

    ''' <summary>
    ''' A database or data object: schema, name, type and code, the procedures that save its
    ''' changes, and its translated texts.
    ''' </summary>
    Friend Class DbObjectInfo
        Implements IDbObjectInfo

#Region "Object"
        Public Property ObjectSchema As String Implements IDbObjectInfo.ObjectSchema
        Public Property ObjectName As String Implements IDbObjectInfo.ObjectName
        Public ReadOnly Property ObjectType As New DbObjectType Implements IDbObjectInfo.ObjectType
        Private _ObjectCode As String
        ''' <summary>
        ''' SQL code, URL or file text of code, web and text objects; a change calls QueryObjectChanged.
        ''' </summary>
        Public Property ObjectCode As String Implements IDbObjectInfo.ObjectCode
            Get
                Return _ObjectCode
            End Get
            Set(ByVal value As String)
                If String.Equals(value, _ObjectCode, StringComparison.Ordinal) Then Return
                _ObjectCode = value
                QueryObjectChanged()
            End Set
        End Property
        Public Property InsertProcedure As String Implements IDbObjectInfo.InsertProcedure
        Public Property UpdateProcedure As String Implements IDbObjectInfo.UpdateProcedure
        Public Property DeleteProcedure As String Implements IDbObjectInfo.DeleteProcedure
        ''' <summary>
        ''' Text such as TRIGGERED VIEW or UPDATABLE VIEW.
        ''' </summary>
        Public Property EditProcedureType As String Implements IDbObjectInfo.EditProcedureType
#End Region

#Region "Translation"
        Private _TranslatedName As String
        ''' <summary>
        ''' Reads as the object name while no translation is set.
        ''' </summary>
        Public Property TranslatedName As String Implements IDbObjectInfo.TranslatedName
            Get
                Return If(String.IsNullOrEmpty(_TranslatedName), ObjectName, _TranslatedName)
            End Get
            Set(ByVal value As String)
                _TranslatedName = value
            End Set
        End Property
        Public Property TranslatedDescription As String Implements IDbObjectInfo.TranslatedDescription
        Public Property TranslatedComment As String Implements IDbObjectInfo.TranslatedComment
        ''' <summary>
        ''' The type name for display, e.g. View for VIEW.
        ''' </summary>
        Public ReadOnly Property TranslatedType As String
            Get
                If ObjectType.IsEmpty Then Return Nothing
                Return StrConv(ObjectType.TypeName, VbStrConv.ProperCase)
            End Get
        End Property
#End Region

#Region "Query object"
        ''' <summary>
        ''' schema.name, or the name alone without a schema.
        ''' </summary>
        Public ReadOnly Property QueryObject As String
            Get
                If String.IsNullOrEmpty(ObjectSchema) Then Return ObjectName
                Return ObjectSchema & "." & ObjectName
            End Get
        End Property

        ''' <summary>
        ''' Splits a query object such as [dbo].[t], "s"."t", `s`.`t` or s.t into schema and name
        ''' (the last part is the name) and calls QueryObjectChanged when either changes.
        ''' </summary>
        Friend Sub SetQueryObject(ByVal value As String)
            Dim parts = SplitQueryObject(value)
            Dim name As String = Nothing
            Dim schema As String = Nothing
            If parts.Count > 0 Then
                name = parts(parts.Count - 1)
                parts.RemoveAt(parts.Count - 1)
                If parts.Count > 0 Then schema = String.Join(".", parts)
            End If
            If String.Equals(schema, ObjectSchema, StringComparison.Ordinal) AndAlso
                String.Equals(name, ObjectName, StringComparison.Ordinal) Then Return
            ObjectSchema = schema
            ObjectName = name
            QueryObjectChanged()
        End Sub

        ''' <summary>
        ''' Called after SetQueryObject changes the schema or name, or after ObjectCode changes.
        ''' </summary>
        Protected Overridable Sub QueryObjectChanged()
        End Sub

        Private Shared Function SplitQueryObject(ByVal value As String) As List(Of String)
            Dim parts As New List(Of String)
            If String.IsNullOrEmpty(value) Then Return parts
            value = value.Trim()
            Dim part As New StringBuilder
            Dim closing As Char = Nothing
            Dim i As Integer = 0
            While i < value.Length
                Dim c = value(i)
                If closing <> Nothing Then
                    If c = closing Then
                        ' A doubled closing quote stands for itself.
                        If i + 1 < value.Length AndAlso value(i + 1) = closing Then
                            part.Append(c)
                            i += 1
                        Else
                            closing = Nothing
                        End If
                    Else
                        part.Append(c)
                    End If
                ElseIf c = "["c Then
                    closing = "]"c
                ElseIf c = """"c OrElse c = "`"c Then
                    closing = c
                ElseIf c = "."c Then
                    parts.Add(part.ToString())
                    part.Clear()
                Else
                    part.Append(c)
                End If
                i += 1
            End While
            parts.Add(part.ToString())
            Return parts
        End Function
#End Region

#Region "Copy and compare"
        Friend Sub CopyFromObjectInfo(ByVal source As DbObjectInfo)
            With source
                ObjectSchema = .ObjectSchema
                ObjectName = .ObjectName
                ObjectType.TypeName = .ObjectType.TypeName
                ObjectCode = .ObjectCode
                InsertProcedure = .InsertProcedure
                UpdateProcedure = .UpdateProcedure
                DeleteProcedure = .DeleteProcedure
                EditProcedureType = .EditProcedureType
                _TranslatedName = ._TranslatedName
                TranslatedDescription = .TranslatedDescription
                TranslatedComment = .TranslatedComment
            End With
        End Sub

        ''' <summary>
        ''' Schema, name and type match without regard to case; two Nothing objects are equal.
        ''' </summary>
        Friend Shared Function EqualSchemaNameType(ByVal a As DbObjectInfo, ByVal b As DbObjectInfo) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return String.Equals(a.ObjectSchema, b.ObjectSchema, StringComparison.OrdinalIgnoreCase) AndAlso
                String.Equals(a.ObjectName, b.ObjectName, StringComparison.OrdinalIgnoreCase) AndAlso
                String.Equals(a.ObjectType.TypeName, b.ObjectType.TypeName, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' As EqualSchemaNameType, and the code matches exactly.
        ''' </summary>
        Friend Shared Function EqualSchemaNameTypeCode(ByVal a As DbObjectInfo, ByVal b As DbObjectInfo) As Boolean
            Return EqualSchemaNameType(a, b) AndAlso
                (a Is Nothing OrElse String.Equals(a.ObjectCode, b.ObjectCode, StringComparison.Ordinal))
        End Function
#End Region

    End Class

End Namespace
