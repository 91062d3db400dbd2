Option Strict On
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32

Namespace Galtario.Helpers
''' <summary>
''' Registers the add-in with Excel: its manifest, the .reg file texts for all users and for the
''' current user, and the all-users registration under HKEY_LOCAL_MACHINE.
''' </summary>
Friend NotInheritable Class OfficeAddInRegisterHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Excel's add-in keys, below HKEY_LOCAL_MACHINE or HKEY_CURRENT_USER; the add-in's key is its name.
    ''' </summary>
    Private Const AddInsKeyName As String = "Software\Microsoft\Office\Excel\Addins\"

    ''' <summary>
    ''' Loaded at every start of Excel.
    ''' </summary>
    Private Const LoadBehavior As Integer = 3

    ''' <summary>
    ''' The deployment manifest beside the add-in assembly (SaveToDB.vsto), as a file URL with the
    ''' "|vstolocal" suffix that makes Office load it from that folder.
    ''' </summary>
    Friend Shared Function GetAddInManifest() As String
        Dim assemblyPath As String = New Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath
        Return New Uri(Path.ChangeExtension(assemblyPath, ".vsto")).AbsoluteUri & "|vstolocal"
    End Function

    Friend Shared Function GetMachineRegFileText(ByVal name As String, ByVal description As String, ByVal manifest As String) As String
        Return GetRegFileText("HKEY_LOCAL_MACHINE", name, description, manifest)
    End Function

    Friend Shared Function GetUserRegFileText(ByVal name As String, ByVal description As String, ByVal manifest As String) As String
        Return GetRegFileText("HKEY_CURRENT_USER", name, description, manifest)
    End Function

    Friend Shared Sub RegisterAllUsersAddIn(ByVal name As String, ByVal description As String, ByVal manifest As String)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(AddInsKeyName & name)
            key.SetValue("FriendlyName", name)
            key.SetValue("Description", description)
            key.SetValue("LoadBehavior", LoadBehavior, RegistryValueKind.DWord)
            key.SetValue("Manifest", manifest)
        End Using
    End Sub

    Friend Shared Sub RemoveAllUsersAddIn(ByVal name As String)
        Registry.LocalMachine.DeleteSubKeyTree(AddInsKeyName & name, False)
    End Sub

    ''' <summary>
    ''' A Registry Editor 5.00 file, CRLF line ends, that writes the add-in's values under root.
    ''' </summary>
    Private Shared Function GetRegFileText(ByVal root As String, ByVal name As String, ByVal description As String, ByVal manifest As String) As String
        Return String.Format(CultureInfo.InvariantCulture,
            "Windows Registry Editor Version 5.00{0}{0}[{1}\{2}{3}]{0}""FriendlyName""=""{4}""{0}""Description""=""{5}""{0}""LoadBehavior""=dword:{6:x8}{0}""Manifest""=""{7}""{0}",
            vbCrLf, root, AddInsKeyName, name, EscapeRegString(name), EscapeRegString(description), LoadBehavior, EscapeRegString(manifest))
    End Function

    ''' <summary>
    ''' Backslashes and quotes are escaped inside a .reg string value.
    ''' </summary>
    Private Shared Function EscapeRegString(ByVal value As String) As String
        Return value.Replace("\", "\\").Replace("""", "\""")
    End Function
End Class
End Namespace
