' Keeps per-user settings as named values under one current-user registry key, which is held in a
' shared field. Every property and helper reads and writes through that key, so SetRegistryRoot
' must run before them for assemblies below major version 6 to use the older key.
Option Strict On
Imports System.Reflection
Imports Microsoft.Win32

Namespace TableViews
Friend NotInheritable Class DvRegistry
    Private Sub New()
    End Sub

    Private Shared KeyName As String = "HKEY_CURRENT_USER\Software\Galtario\SaveToDB\6.0"

    ''' <summary>
    ''' Switches the key only when the running assembly's major version is below 6; otherwise the
    ''' initial key stays.
    ''' </summary>
    Friend Shared Sub SetRegistryRoot()
        If Assembly.GetExecutingAssembly().GetName.Version.Major < 6 Then
            KeyName = "HKEY_CURRENT_USER\Software\Galtario\TableViews\2.0"
        End If
    End Sub

    Friend Shared Property InstallID() As String
        Get
            Return CStr(Registry.GetValue(KeyName, "InstallID", Nothing))
        End Get
        Set(ByVal value As String)
            Registry.SetValue(KeyName, "InstallID", value)
        End Set
    End Property

    Friend Shared Property Vote() As Integer
        Get
            ' CInt of Nothing yields 0, so a missing Vote reads as 0.
            Return CInt(Registry.GetValue(KeyName, "Vote", Nothing))
        End Get
        Set(ByVal value As Integer)
            Registry.SetValue(KeyName, "Vote", value)
        End Set
    End Property

    Friend Shared Property DisplayLanguage() As String
        Get
            Return CStr(Registry.GetValue(KeyName, "DisplayLanguage", Nothing))
        End Get
        Set(ByVal value As String)
            Registry.SetValue(KeyName, "DisplayLanguage", value)
        End Set
    End Property

    Friend Shared Function GetValue(ByVal name As String, ByVal defaultValue As Object) As Object
        ' Registry.GetValue returns defaultValue when the name is missing but Nothing when the key
        ' itself is absent; the next line maps that case back to defaultValue.
        Dim value As Object = Registry.GetValue(KeyName, name, defaultValue)
        If value Is Nothing Then value = defaultValue
        Return value
    End Function

    Friend Shared Sub SetValue(ByVal name As String, ByVal value As Object)
        Registry.SetValue(KeyName, name, value)
    End Sub
End Class
End Namespace
