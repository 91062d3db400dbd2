Imports System.Text

Namespace Galtario.Data

    ''' <summary>
    ''' Reads and writes the values of connection strings, with or without an Excel prefix
    ''' (OLEDB;, ODBC;) or an ADO.NET provider name in front.
    ''' </summary>
    Friend NotInheritable Class DbConnectionStrings
        Private Sub New()
        End Sub

#Region "Keys"
        ''' <summary>
        ''' IndexOfKey returns the first pair in the string that matches any name in a list,
        ''' ignoring case, so the order of names within a list does not rank them.
        ''' </summary>
        Friend Shared ReadOnly ServerKeys As String() = {"Data Source", "Server", "Servername", "Address", "Addr", "Network Address", "Host"}
        Friend Shared ReadOnly DatabaseKeys As String() = {"Initial Catalog", "Database", "DB", "DBQ"}
        Friend Shared ReadOnly UserNameKeys As String() = {"User ID", "UID", "User", "UserName", "User Name"}
        Friend Shared ReadOnly PasswordKeys As String() = {"Password", "PWD"}
        Friend Shared ReadOnly IntegratedSecurityKeys As String() = {"Integrated Security", "Trusted_Connection"}
#End Region

#Region "Values"
        ''' <summary>
        ''' Each value function parses the whole string again and returns Nothing when none of its
        ''' keys is present.
        ''' </summary>
        Friend Shared Function Server(ByVal connectionString As String) As String
            Return GetValue(Parse(connectionString), ServerKeys)
        End Function

        ''' <summary>
        ''' The database, or the file of a file database (SQLite, Access).
        ''' </summary>
        Friend Shared Function Database(ByVal connectionString As String) As String
            Return GetValue(Parse(connectionString), DatabaseKeys)
        End Function

        Friend Shared Function UserName(ByVal connectionString As String) As String
            Return GetValue(Parse(connectionString), UserNameKeys)
        End Function

        Friend Shared Function Password(ByVal connectionString As String) As String
            Return GetValue(Parse(connectionString), PasswordKeys)
        End Function

        ''' <summary>
        ''' Rewrites the password value in place, keeping the prefix and the other values; adds it
        ''' when missing; Nothing removes it.
        ''' </summary>
        Friend Shared Function ChangePassword(ByVal connectionString As String, ByVal password As String) As String
            ' Nothing or empty input comes back unchanged, so no password key is ever added to an
            ' empty string.
            If String.IsNullOrEmpty(connectionString) Then Return connectionString
            Dim prefix As String = Nothing
            Dim pairs = Parse(connectionString, prefix)
            ' A present key keeps its own spelling and position; only a new key is named PWD
            ' (after the exact prefix "ODBC;") or Password.
            SetValue(pairs, PasswordKeys, If(prefix = "ODBC;", "PWD", "Password"), password)
            ' Build ends every pair with a semicolon, so the result always ends with one, even if
            ' the input did not.
            Return prefix & Build(pairs, prefix = "ODBC;")
        End Function
#End Region

#Region "Parsing"
        Friend Shared Function Parse(ByVal connectionString As String) As List(Of KeyValuePair(Of String, String))
            Return Parse(connectionString, Nothing)
        End Function

        ''' <summary>
        ''' Splits key=value pairs at semicolons; values in quotes, apostrophes or braces may hold
        ''' semicolons. A leading part without "=" (OLEDB;, ODBC;, System.Data.Odbc;) is returned
        ''' as the prefix, with its semicolon.
        ''' </summary>
        Friend Shared Function Parse(ByVal connectionString As String, ByRef prefix As String) As List(Of KeyValuePair(Of String, String))
            Dim pairs As New List(Of KeyValuePair(Of String, String))
            prefix = String.Empty
            ' Empty input gives no pairs and an empty prefix.
            If String.IsNullOrEmpty(connectionString) Then Return pairs
            Dim text = connectionString
            Dim firstSemicolon = text.IndexOf(";"c)
            Dim firstEquals = text.IndexOf("="c)
            ' A prefix is taken only when a semicolon comes before the first "=". For
            ' "ODBC;DSN=x;PWD=y" the semicolon is at 4 and "=" at 8, so the prefix is "ODBC;" and
            ' parsing goes on with "DSN=x;PWD=y". "Provider=...;" has "=" first and gets no
            ' prefix.
            If firstSemicolon >= 0 AndAlso (firstEquals < 0 OrElse firstSemicolon < firstEquals) Then
                prefix = text.Substring(0, firstSemicolon + 1)
                text = text.Substring(firstSemicolon + 1)
            End If
            Dim i As Integer = 0
            While i < text.Length
                Dim equals = text.IndexOf("="c, i)
                ' Trailing text without "=" is dropped.
                If equals < 0 Then Exit While
                ' Trimming semicolons absorbs empty parts: in "A=1;;B=2" the second key is read as
                ' ";B" and trimmed to "B".
                Dim key = text.Substring(i, equals - i).Trim(" "c, ";"c)
                i = equals + 1
                While i < text.Length AndAlso text(i) = " "c
                    i += 1
                End While
                Dim value As New StringBuilder
                ' Quotes and apostrophes are stripped from the value, but braces are kept so Build
                ' and GetValue can still recognise a braced value.
                If i < text.Length AndAlso (text(i) = """"c OrElse text(i) = "'"c OrElse text(i) = "{"c) Then
                    Dim closing = If(text(i) = "{"c, "}"c, text(i))
                    Dim braces = text(i) = "{"c
                    If braces Then value.Append("{"c)
                    i += 1
                    While i < text.Length
                        If text(i) = closing Then
                            ' A doubled closing character is one literal character:
                            ' Password="a""b" yields a"b.
                            If i + 1 < text.Length AndAlso text(i + 1) = closing Then
                                value.Append(closing)
                                i += 2
                                Continue While
                            End If
                            i += 1
                            Exit While
                        End If
                        value.Append(text(i))
                        i += 1
                    End While
                    ' The closing brace is appended even when the input ends before it.
                    If braces Then value.Append("}"c)
                    ' Anything between the closing character and the next semicolon is skipped.
                    Dim semicolon = text.IndexOf(";"c, i)
                    i = If(semicolon < 0, text.Length, semicolon + 1)
                Else
                    Dim semicolon = text.IndexOf(";"c, i)
                    If semicolon < 0 Then semicolon = text.Length
                    ' At the end of the string semicolon equals the length, so i becomes length +
                    ' 1 and the loop ends.
                    value.Append(text.Substring(i, semicolon - i).TrimEnd())
                    i = semicolon + 1
                End If
                ' Pairs with an empty key, such as "=x", are dropped.
                If key.Length > 0 Then pairs.Add(New KeyValuePair(Of String, String)(key, value.ToString()))
            End While
            Return pairs
        End Function

        ''' <summary>
        ''' Joins the pairs; values that need it are quoted (in braces under ODBC rules).
        ''' </summary>
        Friend Shared Function Build(ByVal pairs As IEnumerable(Of KeyValuePair(Of String, String)), ByVal odbcRules As Boolean) As String
            Dim result As New StringBuilder
            For Each pair In pairs
                Dim value = If(pair.Value, String.Empty)
                ' A value already wrapped in braces is written as it is under both rules.
                Dim braced = value.StartsWith("{", StringComparison.Ordinal) AndAlso value.EndsWith("}", StringComparison.Ordinal)
                ' Quoting is needed for a semicolon, leading or trailing spaces, a leading quote
                ' or apostrophe, or under ODBC a leading brace; under other rules "{x" stays bare.
                If Not braced AndAlso (value.Contains(";") OrElse value <> value.Trim() OrElse
                    value.StartsWith("""", StringComparison.Ordinal) OrElse value.StartsWith("'", StringComparison.Ordinal) OrElse
                    (odbcRules AndAlso value.StartsWith("{", StringComparison.Ordinal))) Then
                    ' For the value a;b this writes {a;b} under ODBC rules and "a;b" otherwise,
                    ' doubling the closing character inside.
                    value = If(odbcRules, "{" & value.Replace("}", "}}") & "}", """" & value.Replace("""", """""") & """")
                End If
                result.Append(pair.Key).Append("="c).Append(value).Append(";"c)
            Next
            Return result.ToString()
        End Function

        ''' <summary>
        ''' The value of the first of the keys present, without braces.
        ''' </summary>
        Friend Shared Function GetValue(ByVal pairs As IList(Of KeyValuePair(Of String, String)), ByVal keys As String()) As String
            Dim index = IndexOfKey(pairs, keys)
            ' Nothing means no key present, as opposed to an empty value.
            If index < 0 Then Return Nothing
            Dim value = pairs(index).Value
            ' Only the outer pair of braces is removed; doubled braces inside stay as they are.
            If value.StartsWith("{", StringComparison.Ordinal) AndAlso value.EndsWith("}", StringComparison.Ordinal) Then
                value = value.Substring(1, value.Length - 2)
            End If
            Return value
        End Function

        ''' <summary>
        ''' Sets the value under the key already present, or adds newKey; Nothing or empty removes
        ''' the key.
        ''' </summary>
        Friend Shared Sub SetValue(ByVal pairs As IList(Of KeyValuePair(Of String, String)), ByVal keys As String(),
                                   ByVal newKey As String, ByVal value As String)
            ' Only the first matching pair is changed or removed; later duplicates stay.
            Dim index = IndexOfKey(pairs, keys)
            If String.IsNullOrEmpty(value) Then
                If index >= 0 Then pairs.RemoveAt(index)
            ElseIf index >= 0 Then
                ' The existing key name and position are kept; only the value is replaced.
                pairs(index) = New KeyValuePair(Of String, String)(pairs(index).Key, value)
            Else
                ' A new key is appended at the end of the list.
                pairs.Add(New KeyValuePair(Of String, String)(newKey, value))
            End If
        End Sub

        Friend Shared Function IndexOfKey(ByVal pairs As IList(Of KeyValuePair(Of String, String)), ByVal keys As String()) As Integer
            For i = 0 To pairs.Count - 1
                For Each key In keys
                    ' For "PWD=a;Password=b" and PasswordKeys this returns 0, because the pairs
                    ' are checked in order before the names.
                    If String.Equals(pairs(i).Key, key, StringComparison.OrdinalIgnoreCase) Then Return i
                Next
            Next
            Return -1
        End Function
#End Region

    End Class

End Namespace
