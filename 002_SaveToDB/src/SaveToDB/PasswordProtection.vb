' Encrypts and decrypts the password inside connection strings with the Windows Data Protection
' API in current-user scope. Only the same Windows account can read such a password back. A
' protected password is stored as EncryptedPasswordPrefix followed by the Base64 text of the
' protected bytes. Every method uses that prefix to tell encrypted passwords from plain ones,
' which makes encryption idempotent. Connection-string methods extract the password through
' DbConnectionStrings, convert it, and write it back with ChangePassword. Decryption failures come
' back as False rather than as exceptions.
Imports System.Security.Cryptography
Imports System.Text
Imports Galtario.Data

Namespace SaveToDB
''' <summary>
''' Provides a function to protect and unprotect a string of text
''' using the Windows Data Protection API. You
''' can use this functionality to protect sensitive strings, such
''' as passwords, that need to be stored and retrieved.
''' </summary>
Friend NotInheritable Class PasswordProtection
    ''' <summary>
    ''' The private constructor stops callers from creating instances; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Additional entropy used to make the encrypted data harder to decrypt</summary>
    Private Shared ReadOnly Entropy As Byte() = {0, 0, 0, 0, 0, 0, 0, 0}

    ''' <summary>Prefix used for encrypted passwords. Usually used
    ''' as <c>encryptedPassword = PasswordProtection.EncryptedPasswordPrefix + PasswordProtection.ProtectString(password)</c></summary>
    Friend Shared EncryptedPasswordPrefix As String = "savetodb@"

    ''' <summary>
    ''' Lets callers pass an encryption setting directly; when it is False, the connection string is
    ''' returned untouched.
    ''' </summary>
    Friend Shared Function ProtectConnectionString(ByVal connectionString As String, ByVal encryptPasswords As Boolean) As String
        If encryptPasswords Then
            Return ProtectConnectionString(connectionString)
        Else
            Return connectionString
        End If
    End Function

    Friend Shared Function ProtectConnectionString(ByVal connectionString As String) As String
        If String.IsNullOrEmpty(connectionString) Then Return connectionString
        Dim password As String = DbConnectionStrings.Password(connectionString)
        ' An empty password has nothing to protect. An already-prefixed password is left alone, so
        ' calling this twice never encrypts twice.
        If String.IsNullOrEmpty(password) OrElse password.StartsWith(EncryptedPasswordPrefix, StringComparison.Ordinal) Then Return connectionString
        Dim encryptedPassword As String = PasswordProtection.EncryptedPasswordPrefix + _
            PasswordProtection.ProtectString(password)
        Return DbConnectionStrings.ChangePassword(connectionString, encryptedPassword)
    End Function

    ''' <summary>
    ''' If decryption fails, the original string is returned with its password still encrypted, so
    ''' callers that ignore failure still get a value.
    ''' </summary>
    Friend Shared Function UnprotectConnectionString(ByVal connectionString As String) As String
        Dim result As String = connectionString
        If Not PasswordProtection.TryUnprotectConnectionString(connectionString, result) Then Return connectionString
        Return result
    End Function

    Friend Shared Function TryUnprotectConnectionString(ByVal connectionString As String, _
        ByRef decryptedConnectionString As String) As Boolean
        ' The output starts as a copy of the input, so each early True return means nothing needed
        ' decrypting.
        decryptedConnectionString = connectionString
        If String.IsNullOrEmpty(connectionString) Then Return True
        Dim password As String = DbConnectionStrings.Password(connectionString)
        If String.IsNullOrEmpty(password) OrElse _
            Not password.StartsWith(EncryptedPasswordPrefix, StringComparison.Ordinal) Then Return True
        Dim decrypted As String = Nothing
        ' Only a prefixed password that fails to decrypt yields False, for example one protected
        ' under a different Windows user.
        If Not PasswordProtection.TryUnprotectPassword(password, decrypted) Then Return False
        decryptedConnectionString = DbConnectionStrings.ChangePassword(connectionString, decrypted)
        Return True
    End Function


    ''' <summary>Creates a protected string from a string. Returns a String in BASE64 format.</summary>
    ''' <param name="value">The string to be protected.</param>
    <DebuggerStepThrough()> _
    Friend Shared Function ProtectString(ByVal value As String) As String
        ' handle nulls
        If value Is Nothing OrElse value.Length = 0 Then
            ' Null or empty input returns Nothing rather than an empty string.
            Return Nothing
        End If

        ' For example, "abc" becomes three UTF-8 bytes, which DPAPI protects before they are
        ' returned as Base64 text. Any of the caught exceptions yields Nothing instead.
        Try
            Dim naked As Byte() = Encoding.UTF8.GetBytes(value)
            Dim encrypted As Byte() = ProtectedData.Protect(naked, _
                PasswordProtection.Entropy, DataProtectionScope.CurrentUser)
            Return Convert.ToBase64String(encrypted)
        Catch ex As FormatException
            Return Nothing
        Catch ex As CryptographicException
            Return Nothing
        Catch ex As ArgumentException
            Return Nothing
        Catch ex As NotSupportedException
            Return Nothing
        Catch ex As OutOfMemoryException
            Return Nothing
        End Try
    End Function

    ''' <summary>Unprotects an encrypted string. Accepts only a string in BASE64 format.</summary>
    ''' <param name="edata">The string to be unprotected.</param>
    ''' <param name="data">The unencrypted string.</param>
    <DebuggerStepThrough()> _
    Private Shared Function TryUnprotectString(ByVal edata As String, ByRef data As String) As Boolean
        ' Empty input counts as success and leaves data as the caller set it.
        If String.IsNullOrEmpty(edata) Then Return True

        Try
            ' Base64 decoding sits inside the Try, so malformed text is reported as False through
            ' FormatException instead of throwing.
            Dim temp As Byte() = ProtectedData.Unprotect( _
                Convert.FromBase64String(edata), _
                PasswordProtection.Entropy, DataProtectionScope.CurrentUser)
            data = Encoding.UTF8.GetString(temp)
            Return True
        Catch ex As FormatException
            Return False
        Catch ex As CryptographicException
            Return False
        Catch ex As ArgumentException
            Return False
        Catch ex As NotSupportedException
            Return False
        Catch ex As OutOfMemoryException
            Return False
        End Try
    End Function

    <DebuggerStepThrough()> _
    Friend Shared Function TryUnprotectPassword(ByVal encryptedPassword As String, ByRef decryptedPassword As String) As Boolean
        ' A password without the prefix is treated as plain text. The method returns True without
        ' assigning decryptedPassword, so callers must set it beforehand.
        If String.IsNullOrEmpty(encryptedPassword) OrElse Not encryptedPassword.StartsWith(EncryptedPasswordPrefix, _
            StringComparison.Ordinal) Then Return True
        ' Removes the prefix, so "savetodb@" followed by Base64 text leaves only the Base64 part
        ' for TryUnprotectString.
        Return TryUnprotectString(encryptedPassword.Substring(EncryptedPasswordPrefix.Length), decryptedPassword)
    End Function

    ''' <summary>
    ''' Checks the prefix only, not whether decryption would succeed under the current user.
    ''' </summary>
    Friend Shared Function IsPasswordProtected(ByVal password As String) As Boolean
        Return Not String.IsNullOrEmpty(password) AndAlso password.StartsWith(EncryptedPasswordPrefix, StringComparison.Ordinal)
    End Function
End Class
End Namespace
