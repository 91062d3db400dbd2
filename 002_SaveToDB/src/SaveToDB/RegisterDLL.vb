' Installer hook for the SaveToDB Excel add-in; RunInstaller(True) lets the .NET installer
' infrastructure run it. On commit it writes machine-wide and per-user .reg files next to the
' installed assembly, with text built by OfficeAddInRegisterHelper. When the installer passes
' allusers=1, it also registers the add-in for all users, and uninstall with the same parameter
' removes that registration. Install and Rollback add nothing to the base behaviour.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports System.Reflection
Imports System.Security.Permissions

Imports Galtario.Helpers

Namespace SaveToDB
<RunInstaller(True)>
Public Class RegisterDLL
    Inherits Installer

    <SecurityPermission(SecurityAction.Demand)>
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)
    End Sub

    <SecurityPermission(SecurityAction.Demand)>
    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
        MyBase.Commit(savedState)
        ' CodeBase is a URI; LocalPath turns it into a file path, and its directory is where the
        ' .reg files go.
        Dim loc As String = Path.GetDirectoryName((New Uri(Assembly.GetExecutingAssembly.CodeBase)).LocalPath)
        Dim addinName As String = "SaveToDB"
        Dim description As String = "SaveToDB is an Excel application platform that allows using Excel as a feature-rich configurable database and web client."

        Try
            ' A failure writing either file is swallowed, so Commit still goes on to the all-users
            ' registration.
            File.WriteAllText(
                    Path.Combine(loc, "RegisterSaveToDB_Machine.reg"),
                    OfficeAddInRegisterHelper.GetMachineRegFileText(addinName, description, OfficeAddInRegisterHelper.GetAddInManifest()))
        Catch ex As Exception
        End Try

        Try
            File.WriteAllText(
                    Path.Combine(loc, "RegisterSaveToDB_User.reg"),
                    OfficeAddInRegisterHelper.GetUserRegFileText(addinName, description, OfficeAddInRegisterHelper.GetAddInManifest()))
        Catch ex As Exception
        End Try

        ' Only the exact string "1" triggers this; a missing parameter comes back as Nothing and
        ' compares unequal.
        If Context.Parameters("allusers") = "1" Then
            OfficeAddInRegisterHelper.RegisterAllUsersAddIn(addinName, description, OfficeAddInRegisterHelper.GetAddInManifest())
        End If
    End Sub

    <SecurityPermission(SecurityAction.Demand)>
    Public Overrides Sub Rollback(ByVal savedState As System.Collections.IDictionary)
        MyBase.Rollback(savedState)
    End Sub

    <SecurityPermission(SecurityAction.Demand)>
    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        MyBase.Uninstall(savedState)
        If Context.Parameters("allusers") = "1" Then
            OfficeAddInRegisterHelper.RemoveAllUsersAddIn("SaveToDB")
        End If
    End Sub

End Class
End Namespace
